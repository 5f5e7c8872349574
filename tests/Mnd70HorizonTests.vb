''' <summary>
''' Tests the horizon module through the SharedState fields it reads and writes: each test loads a
''' horizon file or builds a terrain tile, then checks rdiso, the flags, hh7, the crossing table SAU
''' and AnzSAu, and the sunshine functions. xUnit builds a new instance per test, so the constructor
''' resets site, folders, receiving plane and flags that an earlier test may have changed, and gives
''' each test its own temporary folder. Horizon lines are azimuth and elevation in degrees, with
''' azimuth 0 south and negative east.
''' </summary>
Public Class Mnd70HorizonTests

    Const Deg As Double = Math.PI / 180
    Const June21 As Short = 171, Dec21 As Short = 354

    ''' <summary>
    ''' Every file a test writes, the .hor files and terrain tiles, goes here, and datadir and
    ''' outputdir point here too.
    ''' </summary>
    Private ReadOnly dir As String = GridFiles.NewFolder()

    Public Sub New()
        SharedState.latitude = 47.5 : SharedState.longitude = 7.5 : SharedState.altitude = 0
        SharedState.datadir = dir : SharedState.outputdir = dir
        SharedState.flazi = 0 : SharedState.sinflneig = 0 : SharedState.cosflneig = 1
        SharedState.SHFGT5 = False : SharedState.SHF = False
        ' sy all 0 makes every month a common-year month until a test sets it.
        Array.Clear(SharedState.sy)
    End Sub

    Private Function HorFile(lines As String, Optional lineEnd As String = vbLf) As String
        Dim file As String = dir & Guid.NewGuid().ToString("N") & ".hor"
        ' Test strings use ';' for line ends, so the same string can be written with LF or CR LF.
        IO.File.WriteAllText(file, lines.Replace(";", lineEnd) & lineEnd)
        Return file
    End Function

    Private Sub Load(lines As String)
        horizont.HoriChoose(HorFile(lines))
    End Sub

    <Fact>
    Public Sub HoriChoose_SkyViewFactorOfTheHorizontalPlane()
        ' A flat horizon leaves the whole sky in view, so rdiso is 1.
        Load("-180 0;0 0;180 0")
        Assert.Equal(1.0F, SharedState.rdiso, 3)
        Load("-180 10;0 10;180 10")
        ' A uniform 10° horizon gives cos²(10°) = 0.970, rriso takes the rest, 0.030, and
        ' Hor_To_Azi returns 10° in radians at any azimuth.
        Assert.Equal(Math.Cos(10 * Deg) ^ 2, SharedState.rdiso, 3)
        Assert.Equal(1 - SharedState.rdiso, SharedState.rriso, 5)
        Assert.Equal(10 * Deg, horizont.Hor_To_Azi(0.3), 4)
    End Sub

    <Fact>
    Public Sub HoriChoose_LoadsLfAndCrLfFilesAlike()
        Const lines As String = "-180 10;-90 20;0 5;90 20;180 10"
        horizont.HoriChoose(HorFile(lines))
        ' Snapshots of the LF load, compared after reloading the same points with CR LF ends.
        Dim azimuths = SharedState.AzHor.Clone(), heights = SharedState.HHor.Clone(), rdiso As Single = SharedState.rdiso
        horizont.HoriChoose(HorFile(lines, vbCrLf))
        ' HorPt counts more points than the five file lines.
        Assert.True(SharedState.HorPt > 5)
        Assert.Equal(azimuths, SharedState.AzHor)
        Assert.Equal(heights, SharedState.HHor)
        Assert.Equal(rdiso, SharedState.rdiso)
        ' Azimuth −π/2 is east, where the file line −90 20 sets 20°.
        Assert.Equal(20 * Deg, horizont.Hor_To_Azi(-Math.PI / 2), 4)
    End Sub

    <Fact>
    Public Sub HoriChoose_TiltedPlaneKeepsItsAnglesAndGivesTheHorizontalValueInRdiso0()
        Const lines As String = "-180 10;-90 20;0 5;90 20;180 10"
        Load(lines)
        Dim horizontal As Single = SharedState.rdiso
        ' A plane tilted 30° (sine 0.5, cosine 0.866) facing 0.5 rad; HoriChoose must leave these
        ' as set.
        SharedState.flazi = 0.5F : SharedState.sinflneig = 0.5F : SharedState.cosflneig = 0.866F
        Load(lines)
        Assert.Equal({0.5F, 0.5F, 0.866F}, {SharedState.flazi, SharedState.sinflneig, SharedState.cosflneig})
        ' rdiso0 keeps the horizontal-plane value, while rdiso for the tilted plane is smaller.
        Assert.Equal(horizontal, SharedState.rdiso0, 5)
        Assert.True(SharedState.rdiso < horizontal)
    End Sub

    <Fact>
    Public Sub HoriChoose_HighHorizonSetsFlagsAndSectorMeans()
        Load("-180 10;-90 20;0 5;90 20;180 10")
        ' With a highest point of 20° all three flags are set.
        Assert.True(SharedState.SHFGT5 And SharedState.SHF And SharedState.shfgt15)
        'sectors of 45° from the north; the point at -180 is not counted and empty sectors count 2
        Assert.Equal({2.0F, 2, 20, 2, 5, 2, 20, 10, 63 / 8.0F}, SharedState.hh7)
    End Sub

    <Fact>
    Public Sub HoriChoose_LineOutOfRangeClearsTheHorizonWithoutRaising()
        ' Elevation 95 is out of range: loading empties the horizon (HorPt 0, height 0 everywhere)
        ' and clears SHFGT5 instead of raising.
        Load("-180 10;-90 20;0 95;180 10")
        Assert.Equal(0, SharedState.HorPt)
        Assert.Equal(0, horizont.Hor_To_Azi(-Math.PI / 2))
        Assert.False(SharedState.SHFGT5)
    End Sub

    <Fact>
    Public Sub TasasuNum_HorizonInEastAndWestShortensTheDay()
        Load("-180 0;0 0;180 0")
        ' On day 171 a flat horizon at 47.5 N gives one rise and one set, the rise between 4 and
        ' 4.5 h true solar time.
        Assert.Equal(2, SharedState.AnzSAu(June21))
        Dim rise As Single = SharedState.SAU(0, June21), down As Single = SharedState.SAU(1, June21)
        Assert.InRange(rise, 4, 4.5)
        ' 20° hills from 30° to 150° either side of south block the low morning and evening sun,
        ' moving the rise more than half an hour later and the set earlier.
        Load("-180 0;-150 20;-30 20;0 0;30 20;150 20;180 0")
        Assert.Equal(2, SharedState.AnzSAu(June21))
        Assert.True(SharedState.SAU(0, June21) > rise + 0.5)
        Assert.True(SharedState.SAU(1, June21) < down - 0.5)
        'in a leap year the table runs to 31 December, day 365
        Array.Fill(SharedState.sy, 1S)
        ' The table only reaches index 365 as a crossing day when the year is a leap year.
        Load("-180 0;0 0;180 0")
        Assert.Equal(2, SharedState.AnzSAu(365))
    End Sub

    <Fact>
    Public Sub SunShine_SunAbove_CrossHori_AlternateWithRisesAndSets()
        'a peak in the south hides the sun around noon: rise, set, rise, set
        Load("-180 0;-30 0;-20 85;20 85;30 0;180 0")
        ' The peak splits the day into two sunny spans, so four crossings.
        Assert.Equal(4, SharedState.AnzSAu(June21))
        For k As Integer = 0 To 3
            ' 0.01 h, 36 s, either side of each crossing.
            Dim before As Single = SharedState.SAU(k, June21) - 0.01F, after As Single = SharedState.SAU(k, June21) + 0.01F
            ' SunAbove returns 0 below the horizon and −1, the value of True, above it.
            Assert.Equal(If(k Mod 2 = 0, 0, -1), horizont.SunAbove(before, June21))
            Assert.Equal(If(k Mod 2 = 0, -1, 0), horizont.SunAbove(after, June21))
            Assert.Equal(If(k Mod 2 = 0, 1.0F, 0.0F), horizont.SunShine_min(after, June21))
        Next
        ' Noon falls behind the peak, 9 h is fully sunny and 0.5 h is night.
        Assert.Equal(0, horizont.SunShine(12, June21))
        Assert.Equal(1, horizont.SunShine(9, June21))
        Assert.Equal(0, horizont.SunShine(0.5, June21))
        Dim riseHour As Single = Int(SharedState.SAU(0, June21)) + 0.5F
        Assert.Equal(2, horizont.CrossHori(riseHour, June21))
        ' The hour holding the first rise gets sunshine from the rise to the end of the hour: a
        ' rise at 4.3 gives hour 4.5 and 4.5 + 0.5 − 4.3 = 0.7.
        Assert.Equal(riseHour + 0.5F - SharedState.SAU(0, June21), horizont.SunShine(riseHour, June21), 4)
        Assert.InRange(horizont.SunShine(riseHour, June21), 0.01, 0.99)
    End Sub

    <Fact>
    Public Sub SunShine_DayWithoutCrossingsGivesNothingAndThePolarDayAllHours()
        ' A 60° horizon at 47.5 N on day 354 stays above the noon sun, near 19°, so the day has no
        ' crossings and every lookup gives 0.
        Load("-180 60;0 60;180 60")
        Assert.Equal(0, SharedState.AnzSAu(Dec21))
        Assert.Equal(0, horizont.CrossHori(12, Dec21))
        Assert.Equal(0, horizont.SunShine(12, Dec21))
        Assert.Equal(0, horizont.SunShine_min(12, Dec21))
        Assert.Equal(0, horizont.SunAbove(12, Dec21))
        'at 78 N the sun stays up all of 21 June: a rise in the first minute, a set at 24
        SharedState.latitude = 78
        Load("-180 0;0 0;180 0")
        ' A sun that never sets still gets two entries, so each hour, including the last, counts
        ' 1.
        Assert.Equal(2, SharedState.AnzSAu(June21))
        Assert.Equal(1, horizont.SunShine(12, June21))
        Assert.Equal(1, horizont.SunShine(23.5, June21))
        Assert.Equal(-1, horizont.SunAbove(12, June21))
        Assert.Equal(1, horizont.SunShine_min(23.9, June21))
    End Sub

    'tile of the site 46.5 N, 7.5 E: dtm3_45_07.rdm, rows of Fix(3601 cos 46°) = 2501 Int16 values,
    'the site in row 1800 (record 1801), column 416; one cell is 92.6 m. At 61.5 N: dtm3_61_07.rdm,
    'rows of Fix(3601 cos 62°) = 1690 values, the site in row 600, column 281, nearer than 300 cells
    'to the western edge
    Private Function TileSite(ridgeHeight As Short, Optional lat As Single = 46.5F) As String
        SharedState.latitude = lat
        Dim north As Boolean = lat > 60
        Dim tile As String = dir & If(north, "dtm3_61_07.rdm", "dtm3_45_07.rdm")
        ' Record length is twice the values per row, 2501 or 1690 Int16, and records are numbered
        ' from 1, so row r is record r + 1.
        Dim recordLength As Integer = If(north, 3380, 5002), siteRow As Integer = If(north, 600, 1800), siteColumn As Integer = If(north, 281, 416)
        ' Writing the site cell creates the tile up to the site's record even when no ridge
        ' follows.
        GridFiles.PutShort(tile, recordLength, siteRow + 1, siteColumn, 0)
        If ridgeHeight > 0 Then
            ' A ridge 600 rows long and three columns wide, starting 49 columns east of the site.
            For row As Integer = siteRow - 300 To siteRow + 299
                For column As Integer = siteColumn + 49 To siteColumn + 51
                    GridFiles.PutShort(tile, recordLength, row + 1, column, ridgeHeight)
                Next
            Next
        End If
        ' The name calc_horizonline writes: latitude and longitude with three decimals after
        ' dtmh_.
        Return dir & "dtmh_" & Format(lat, "0.000") & "_7.500.hor"
    End Function

    <Fact>
    Public Sub CalcHorizonline_RidgeInTheEastOfTheTile()
        For Each lat As Single In {46.5F, 61.5F}
            Dim written As String = TileSite(500, lat)
            horizont.calc_horizonline()
            Assert.True(IO.File.Exists(written))
            Assert.True(SharedState.HorPt > 0)
            'the ridge is three cells wide, its near side 49 cells east of the site
            Assert.Equal(Math.Atan(500 / (49 * 92.6)) / Deg, horizont.Hor_To_Azi(-Math.PI / 2) / Deg, 0.5)
            Assert.Equal(0, horizont.Hor_To_Azi(Math.PI / 2))
            Assert.Equal(0, horizont.Hor_To_Azi(0))
        Next
    End Sub

    <Fact>
    Public Sub CalcHorizonline_FlatTileGivesTheFlatHorizon()
        Dim written As String = TileSite(0)
        horizont.calc_horizonline()
        Dim heights = IO.File.ReadAllLines(written).Select(Function(line) Val(line.Trim().Split(" "c).Last()))
        ' A flat tile writes a seven-line horizon file with every elevation 0.
        Assert.Equal(7, heights.Count())
        Assert.All(heights, Sub(height) Assert.Equal(0, height))
        Assert.Equal(1.0F, SharedState.rdiso, 3)
    End Sub


    <Fact>
    Public Sub FnDK_FnST_GiveTheDeclinationAndHourOfASunPosition()
        ' SetDay fixes the declination of day 171; SetHour with False takes the hour as true solar
        ' time and sets Azs and hs.
        SharedState.SetDay(June21)
        For Each hour As Single In {9, 15}
            SharedState.SetHour(hour, False)
            Dim dk As Double = horizont.FnDK(SharedState.Azs, SharedState.hs)
            ' FnDK must give back the declination of a common year's day 171 to 2 decimals, and
            ' FnST the hour to 3.
            Assert.Equal(mn7_general.SunPosition.Declination(June21, 2021, 0), dk, 2)
            Assert.Equal(hour, horizont.FnST(SharedState.Azs, SharedState.hs, dk), 3)
        Next
    End Sub

End Class
