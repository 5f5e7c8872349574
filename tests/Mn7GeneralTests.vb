'the libraries keep module-level state, so no test runs beside another
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Mn7GeneralTests

    Const Lat As Single = 47.5, Lon As Single = 8.5

    <Fact>
    Public Sub SunPos_AtTrueSolarNoon_ElevationIs90MinusLatitudePlusDeclination()
        Dim dofy As Short = 100
        ' True solar noon in the hours sun_pos takes: 12, plus the 1 that goes with the last
        ' argument, minus Lon/15 (0.567 h at 8.5 E), minus SunPosition.ET for the day.
        Dim noon As Single = 12 + 1 - Lon / 15 - SunPosition.ET(dofy)
        Dim p = SunPosition.sun_pos(2020, dofy, noon, 0, Lon, Lat, 1)
        ' At true solar noon the elevation in radians is π/2 − latitude + declination; 47.5° is
        ' 0.829 rad, and the check holds to 3 decimals.
        Dim expected As Double = Math.PI / 2 - Lat / 57.29578 + SunPosition.Declination(dofy, 2020, Lon)
        Assert.Equal(expected, p.fd(0), 3)
    End Sub

    <Fact>
    Public Sub SunPos_AzimuthIsNegativeBeforeNoonAndPositiveAfter()
        ' At longitude 0 with last argument 0, hours 9 and 15 lie three hours either side of noon,
        ' so the signs show east negative and west positive.
        Assert.True(SunPosition.sun_pos(2020, 171, 9, 0, 0, Lat, 0).fd(1) < 0)
        Assert.True(SunPosition.sun_pos(2020, 171, 15, 0, 0, Lat, 0).fd(1) > 0)
    End Sub

    <Fact>
    Public Sub SunPos_HourlyStepAcrossSunriseOrSunset_TakesTheSunlitEnd()
        Dim rises, sets As Integer
        For h As Single = 0 To 22
            Dim atStart As Single = SunPosition.sun_pos(2020, 171, h, 0, 0, Lat, 0).fd(0)
            Dim atEnd As Single = SunPosition.sun_pos(2020, 171, h + 1, 0, 0, Lat, 0).fd(0)
            ' With 1 as the fourth argument the hour becomes a step from h to h + 1; a step
            ' spanning a rise or set must give the elevation of its sunlit end.
            Dim stepped As Single = SunPosition.sun_pos(2020, 171, h, 1, 0, Lat, 0).fd(0)
            ' In a single-line If the statements after the colon run only when the condition
            ' holds, so rises and sets count spanning steps alone.
            If atStart < 0 And atEnd > 0 Then Assert.Equal(atEnd, stepped, 4) : rises += 1
            If atStart > 0 And atEnd < 0 Then Assert.Equal(atStart, stepped, 4) : sets += 1
        Next
        ' At 47.5 N on day 171 the steps from 0 to 23 UTC hold exactly one rise and one set.
        Assert.Equal(1, rises)
        Assert.Equal(1, sets)
    End Sub

    <Fact>
    Public Sub Iex_SetRriso_Tnx_Rules()
        Assert.InRange(SunPosition.Iex(2), 1410, 1414)
        Assert.InRange(SunPosition.Iex(184), 1320, 1324)
        Assert.Equal(0, SunPosition.set_rriso(0))
        Assert.Equal(0.5F, SunPosition.set_rriso(90))
        ' tnx(m) is the days before month m + 1: 59 before March, 334 before December, and index
        ' 12 gives 0.
        Assert.Equal(59, SunPosition.tnx(2))
        Assert.Equal(334, SunPosition.tnx(11))
        Assert.Equal(0, SunPosition.tnx(12))
    End Sub

    Private Shared Function Inclined(time As Single, gh As Single, ghDay As Single, tilt As Single, azimuth As Single, Optional neighbours As Single = 200) As Single
        ' gh sits between two neighbouring hourly values and ghDay in the daily slot, always at
        ' 47.5 N, 0 E and 400 m on day 21 of month 12.
        Return Radiation.calc_rad_inclined(2020, 12, 21, time, neighbours, gh, neighbours, 1, ghDay, 0, 0, Lat, 400, tilt, azimuth)
    End Function

    <Fact>
    Public Sub CalcRadInclined_WinterNoon_SouthTiltGetsMoreThanHorizontal()
        Assert.True(Inclined(11.5, 300, 100, 60, 0) > 300)
    End Sub

    <Fact>
    Public Sub CalcRadInclined_NorthVerticalAndNight()
        ' Azimuth 180 turns the vertical plane north, away from the noon sun, so it gets something
        ' but less than the horizontal 300.
        Dim north As Single = Inclined(11.5, 300, 100, 90, 180)
        Assert.InRange(north, 1, 299)
        Assert.Equal(0, Inclined(0, 50, 100, 60, 0))
    End Sub

    <Fact>
    Public Sub CalcRadInclined_MissingDailyValue_EstimatesClearnessFromTheThreeHours()
        'bright hours give an estimated clearness above the 0.8 cap
        Dim estimated As Single = Inclined(11.5, 420, -999, 60, 0, 420)
        ' A daily −999 counts as missing; the clearness estimated from the three bright hours
        ' exceeds the cap, as a daily 10000 does, so both give the same result, unlike a daily 0.
        Assert.Equal(Inclined(11.5, 420, 10000, 60, 0, 420), estimated, 3)
        Assert.NotEqual(Inclined(11.5, 420, 0, 60, 0, 420), estimated)
    End Sub

    Private Shared Function ClearSky(dir As String, mon As Short, time As Single, wv As Single, aot As Single) As general_classes.cls
        ' Passing −999 for water vapour and aerosol makes calc_clearsky read them from the grids
        ' in dir for the month.
        Return Radiation.calc_clearsky(dir, 2020, mon, 15, time, 1, 0, Lon, Lat, 0, wv, aot, -1)
    End Function

    <Fact>
    Public Sub CalcClearsky_GivenWaterVapourAndAerosol()
        Dim sky = ClearSky("", 6, 11.5, 1.5, 0.1)
        Assert.True(sky.fd(0) > 0 And sky.fd(2) > 0)
        Assert.Equal(0.1F, sky.fd(3))
        Assert.Equal({0F, 0F, 0F, 0F}, ClearSky("", 6, 0, 1.5, 0.1).fd)
    End Sub

    <Fact>
    Public Sub CalcClearsky_LooksUpTheGridsOfTheGivenMonth()
        Dim dir As String = GridFiles.NewFolder()
        WriteGrids(dir, 0, 150, 0.1)
        WriteGrids(dir, 11, 250, 0.3)
        Dim january = ClearSky(dir, 1, 11.5, -999, -999)
        ' Grid water vapour 150 must match a given 1.5 and 250 a given 2.5, so the grid holds
        ' hundredths; month 1 reads layer 0 and month 12 layer 11.
        Assert.Equal(ClearSky("", 1, 11.5, 1.5, 0.1).fd(0), january.fd(0))
        Assert.Equal(0.1F, january.fd(3))
        Dim december = ClearSky(dir, 12, 11.5, -999, -999)
        Assert.Equal(ClearSky("", 12, 11.5, 2.5, 0.3).fd(0), december.fd(0))
        Assert.Equal(0.3F, december.fd(3))
    End Sub

    'grid cells of the site (47.5 N, 8.5 E); terrain heights of 0 unless given
    Private Shared Sub WriteGrids(dir As String, month As Integer, wv As Short, aot As Single, Optional topo As Short = 0)
        ' Records hold 360 cells (720 bytes of Int16 or 1440 of Single) counted from −180; the
        ' site is record 138, column 188, and monthly files add 180 records per month.
        GridFiles.PutShort(dir & "topo_100s5.rdm", 720, 138, 188, topo)
        GridFiles.PutShort(dir & "wvdata.rdm", 720, 138 + month * 180, 188, wv)
        GridFiles.PutShort(dir & "topo_100.rdm", 720, 43, 8, topo)
        GridFiles.PutSingle(dir & "aotdata7.rdm", 1440, 138 + month * 180, 188, aot)
    End Sub

    <Fact>
    Public Sub Aot550_Watervapour_PickTheSiteCellAndScaleByAltitude()
        Dim dir As String = GridFiles.NewFolder()
        WriteGrids(dir, 3, 200, 0.2, 1000)
        ' Against a 1000 m grid cell the same aerosol 0.2 gives 0.29 at 0 m and 0.169 at 3000 m;
        ' water vapour 200 gives 257 at 0 m.
        Assert.Equal(0.29F, SunPosition.aot550(dir, 3, Lat, Lon, 0))
        Assert.Equal(0.169F, SunPosition.aot550(dir, 3, Lat, Lon, 3000))
        Assert.Equal(257, SunPosition.Watervapour(dir, 3, Lat, Lon, 0))
    End Sub

    <Fact>
    Public Sub Aot550_Watervapour_Month12IsTheMeanOfTheTwelveMonths()
        Dim dir As String = GridFiles.NewFolder()
        For month As Integer = 0 To 11
            WriteGrids(dir, month, 100 + 10 * month, 0.01F * (month + 1))
        Next
        ' Month 12 averages the twelve layers: aerosol 0.01 to 0.12 gives 0.065, water vapour 100
        ' to 210 gives 155.
        Assert.Equal(0.065F, SunPosition.aot550(dir, 12, Lat, Lon, 0), 5)
        Assert.Equal(155, SunPosition.Watervapour(dir, 12, Lat, Lon, 0))
    End Sub

    <Fact>
    Public Sub Aot550_Watervapour_FloorAndClamp()
        Dim dir As String = GridFiles.NewFolder()
        WriteGrids(dir, 0, 0, 0)
        WriteGrids(dir, 1, 2000, 0.1)
        ' Zero aerosol is raised to 0.005 and zero water vapour to 1, while 2000 is cut to 1000.
        Assert.Equal(0.005F, SunPosition.aot550(dir, 0, Lat, Lon, 0))
        Assert.Equal(1, SunPosition.Watervapour(dir, 0, Lat, Lon, 0))
        Assert.Equal(1000, SunPosition.Watervapour(dir, 1, Lat, Lon, 0))
    End Sub

    <Fact>
    Public Sub Aot550_Watervapour_DataFileThatCannotBeOpenedRaisesItsMessage()
        'Random mode creates a missing file in an existing folder, so the folder is missing here
        Dim dir As String = GridFiles.NewFolder() & "absent/"
        Dim ex = Assert.Throws(Of Exception)(Function() SunPosition.aot550(dir, 0, Lat, Lon, 0))
        ' Each message names the first file its lookup opens: topo_100.rdm for aot550,
        ' topo_100s5.rdm for Watervapour.
        Assert.Contains("topo_100.rdm", ex.Message)
        ex = Assert.Throws(Of Exception)(Function() SunPosition.Watervapour(dir, 0, Lat, Lon, 0))
        Assert.Contains("topo_100s5.rdm", ex.Message)
    End Sub

End Class
