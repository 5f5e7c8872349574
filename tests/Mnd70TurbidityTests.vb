''' <summary>
''' Tests the Turbidity lookups, each reading one cell of the .rdm grids in SharedState.datadir or
''' in a folder passed in, and the monthly tables o3dbi, wvdbi, tli and aoti that an annual call
''' fills. Each test gets a fresh folder and writes only the cells it needs, so every other cell
''' reads as 0. Months 0 to 11 select a layer of 180 records in the 1° grids or 360 in the
''' half-degree grids; month 12 returns the annual value and stores it at index 12.
''' </summary>
Public Class Mnd70TurbidityTests

    Const Lat As Single = 47.5, Lon As Single = 8.5
    'site cell of the 1° grids counted from -180 and from the south, and of the half-degree grids
    Const Row As Integer = 138, Col As Integer = 188, HalfRow As Integer = 86, HalfCol As Integer = 377

    Private ReadOnly dir As String = GridFiles.NewFolder()

    Public Sub New()
        SharedState.latitude = Lat : SharedState.longitude = Lon : SharedState.altitude = 0
        SharedState.datadir = dir
    End Sub

    Private Sub PutMonthly(file As String, month As Integer, value As Short)
        ' 720-byte records of 360 Int16 cells; month m starts 180 records further on.
        GridFiles.PutShort(dir & file, 720, Row + month * 180, Col, value)
    End Sub

    Private Sub PutHalfDegree(file As String, month As Integer, value As Single, Optional topo As Short = 0)
        GridFiles.PutShort(dir & "topo_30.rdm", 1440, 276, HalfCol, topo)
        ' The data cell is record 86 + 360 m, the row (90 − 47.5) × 2 + 1, while the terrain cell
        ' is record 276, (47.5 + 90) × 2 + 1; column 377 is (8.5 + 180) × 2.
        GridFiles.PutSingle(dir & file, 2880, HalfRow + month * 360, HalfCol, value)
    End Sub

    <Fact>
    Public Sub O3X_OneMonthAndAnnualMean()
        For month As Integer = 0 To 11
            PutMonthly("o3data.rdm", month, 200 + 10 * month)
        Next
        Assert.Equal(250, Turbidity.O3X(5, Lat, Lon))
        ' The annual value is the mean of 200 to 310, 255, and the call fills o3dbi for every
        ' month.
        Assert.Equal(255, Turbidity.O3X(12, Lat, Lon))
        Assert.Equal(310, SharedState.o3dbi(11))
        Assert.Equal(255, SharedState.o3dbi(12))
    End Sub

    <Fact>
    Public Sub O3X_RaisesLowValuesTo170AndCutsAt450()
        PutMonthly("o3data.rdm", 0, 100)
        PutMonthly("o3data.rdm", 1, 500)
        Assert.Equal(170, Turbidity.O3X(0, Lat, Lon))
        Assert.Equal(450, Turbidity.O3X(1, Lat, Lon))
        ' An unwritten month reads 0 and comes back 0, not 170.
        Assert.Equal(0, Turbidity.O3X(2, Lat, Lon))
    End Sub

    <Fact>
    Public Sub WvX_ScalesToTheSiteAltitudeClampsAndFillsAnnualValues()
        GridFiles.PutShort(dir & "topo_100s5.rdm", 720, Row, Col, 1000)
        For month As Integer = 0 To 11
            PutMonthly("wvdata.rdm", month, 200)
        Next
        PutMonthly("wvdata.rdm", 1, 2000)
        PutMonthly("wvdata.rdm", 2, 0)
        ' Against a 1000 m cell at a 0 m site, 200 becomes 257; 2000 is cut to 1000 and 0 raised
        ' to 1.
        Assert.Equal(257, Turbidity.WvX(0, Lat, Lon))
        Assert.Equal(1000, Turbidity.WvX(1, Lat, Lon))
        Assert.Equal(1, Turbidity.WvX(2, Lat, Lon))
        SharedState.altitude = 1000
        ' Site at the cell's height: no scaling.
        Assert.Equal(200, Turbidity.WvX(0, Lat, Lon))
        Turbidity.WvX(12, Lat, Lon)
        Assert.Equal(2000, SharedState.wvdbi(1))
        ' The table keeps the unclamped 2000 and 0, so the mean is (10 × 200 + 2000 + 0) / 12 =
        ' 333.
        Assert.Equal(333, SharedState.wvdbi(12))
    End Sub

    <Fact>
    Public Sub WvScs_ScalesByTheHalfDegreeTerrainAndBoundsTheResult()
        PutHalfDegree("wvdata72.rdm", 0, 2, 400)
        PutHalfDegree("wvdata72.rdm", 1, 0.5F, 400)
        PutHalfDegree("wvdata72.rdm", 2, 30, 400)
        PutHalfDegree("wvdata72.rdm", 11, 0, 400)
        ' Against 400 m terrain a 0 m site scales 2 to 2.21 and 0.5 to 0.553; 30 is cut to 20.
        Assert.Equal(2.21F, Turbidity.wv_scs(dir, 0, Lat, Lon, 0))
        'a dry site keeps its value; only nothing at all is raised to 0.001
        Assert.Equal(0.553F, Turbidity.wv_scs(dir, 1, Lat, Lon, 0))
        Assert.Equal(0.001F, Turbidity.wv_scs(dir, 11, Lat, Lon, 0))
        Assert.Equal(20.0F, Turbidity.wv_scs(dir, 2, Lat, Lon, 0))
        Turbidity.wv_scs(dir, 12, Lat, Lon, 400)
        Assert.Equal(2.0F, SharedState.wvdbi(0))
        ' At the terrain's height the table holds raw values, 30 uncut, and the months left 0
        ' count: (2 + 0.5 + 30) / 12.
        Assert.Equal((2 + 0.5F + 30) / 12, SharedState.wvdbi(12), 4)
    End Sub

    <Fact>
    Public Sub TLxxLr_ReducesByTheTurbidityFactorAndFillsAnnualValues()
        GridFiles.PutShort(dir & "topo_100.rdm", 720, 43, 8, 0)
        For month As Integer = 0 To 11
            GridFiles.PutSingle(dir & "tldata7.rdm", 1440, Row + month * 180, Col, 3 + month)
        Next
        ' At the cell's height month 0 holds 3, reduced by the factor 1.133 − 0.0667 × 3, giving
        ' 2.80.
        Assert.Equal(3 * (1.133F - 0.0667F * 3), Turbidity.TLxx_lr(dir, 0, Lat, Lon, 0), 4)
        'a site above the grid cell lowers the value to 1, where the factor is capped at 1.05
        Assert.Equal(1.05F, Turbidity.TLxx_lr(dir, 0, Lat, Lon, 6000 * Math.Log(3)), 3)
        ' The annual call fills tli month by month; for 14 the factor stops at 0.8, and
        ' TL_reduction_factor holds the last month's factor.
        Dim annual As Single = Turbidity.TLxx_lr(dir, 12, Lat, Lon, 0)
        Assert.Equal(14 * 0.8F, SharedState.tli(11), 4)
        Assert.Equal(0.8F, SharedState.TL_reduction_factor)
        Assert.Equal(annual, SharedState.tli(12))
    End Sub

    <Fact>
    Public Sub TLxxScs_DampsValuesAboveEight()
        PutHalfDegree("tldata72.rdm", 0, 10)
        PutHalfDegree("tldata72.rdm", 1, 4)
        PutHalfDegree("tldata72.rdm", 11, 0)
        Assert.Equal(9.0F, Turbidity.TLxx_scs(dir, 0, Lat, Lon, 0))
        Assert.Equal(4.0F, Turbidity.TLxx_scs(dir, 1, Lat, Lon, 0))
        ' 10 comes back as 9, and the annual mean uses that 9: (9 + 4 + 0) / 12.
        Assert.Equal(13 / 12.0F, Turbidity.TLxx_scs(dir, 12, Lat, Lon, 0), 4)
        Assert.Equal(9.0F, SharedState.tli(0))
    End Sub

    <Fact>
    Public Sub BeX_FollowsTurbidityAndWaterAndStaysWithin0005And1OrFlagsInvalidInput()
        ' At 0 m a turbidity of 3 gives (3 − 2.1435) / 15.814 = 0.054; 40 stops at 1 and 0 is
        ' flagged −999.
        Assert.Equal((3 - 2.1435) / 15.814, Turbidity.BeX(3, 1), 4)
        Assert.Equal(1.0F, Turbidity.BeX(40, 1))
        Assert.Equal(-999.0F, Turbidity.BeX(0, 1))
        SharedState.altitude = 2000
        Assert.True(Turbidity.BeX(3, 1) < (3 - 2.1435) / 15.814)
    End Sub

    Private Sub PutAot(month As Integer, column As Integer, rowOffset As Integer, value As Single)
        ' 1440-byte records of 360 Singles; rowOffset reaches the rows either side of the site.
        GridFiles.PutSingle(dir & "aotdata7.rdm", 1440, Row + rowOffset + month * 180, column, value)
    End Sub

    <Fact>
    Public Sub Aotxx_ScalesByAltitudeFloorsAndFillsZeroCellsFromNeighbours()
        GridFiles.PutShort(dir & "topo_100.rdm", 720, 43, 8, 1000)
        PutAot(0, Col, 0, 0.2)
        ' The same 0.2 and 1000 m scaling as aot550: 0.29 at 0 m, 0.169 at 3000 m; an unwritten
        ' month gives the floor 0.005.
        Assert.Equal(0.29F, Turbidity.aotxx(dir, 0, Lat, Lon))
        SharedState.altitude = 3000
        Assert.Equal(0.169F, Turbidity.aotxx(dir, 0, Lat, Lon))
        Assert.Equal(0.005F, Turbidity.aotxx(dir, 1, Lat, Lon))
        SharedState.altitude = 1000
        For rowOffset As Integer = -1 To 1
            For column As Integer = Col - 1 To Col + 1
                ' A 3 × 3 block around the site with 0 in its centre and 0.3 around it.
                PutAot(2, column, rowOffset, If(rowOffset = 0 And column = Col, 0, 0.3F))
            Next
        Next
        'the mean of three row means: (0.3 + 0 + 0.3) / 3, then 0.3 and 0.3
        Assert.Equal(0.8F / 3, Turbidity.aotxx(dir, 2, Lat, Lon), 3)
        ' Month 11 is written so the annual read finds a record for every month.
        PutAot(11, Col, 0, 0)
        Dim annual As Single = Turbidity.aotxx(dir, 12, Lat, Lon)
        Assert.Equal(0.8F / 3, SharedState.aoti(2), 3)
        ' At the cell's height month 0 keeps 0.2 and an empty month gets 0.005.
        Assert.Equal(0.2F, SharedState.aoti(0))
        Assert.Equal(0.005F, SharedState.aoti(5))
        Assert.Equal(annual, SharedState.aoti(12))
    End Sub

    <Fact>
    Public Sub AotScs_ScalesByTheHalfDegreeTerrain()
        PutHalfDegree("aotdata72.rdm", 4, 0.1, 270)
        ' Terrain 270 m: 0.1 becomes 0.111 at 0 m and stays 0.1 at 270 m.
        Assert.Equal(0.111F, Turbidity.aot_scs(dir, 4, Lat, Lon, 0))
        Assert.Equal(0.1F, Turbidity.aot_scs(dir, 4, Lat, Lon, 270))
    End Sub

    <Fact>
    Public Sub GetAltitude_ReadsTheGlobalGridAndRaisesNegativeHeightsTo0()
        ' 8640-byte records hold 4320 cells of 1/12°; record 511 is (90 − 47.5) × 12 + 1 and
        ' column 102 is 8.5 × 12, so column 103 lies 1/12° further east.
        GridFiles.PutShort(dir & "topo_8d.rdm", 8640, 511, 102, 1234)
        GridFiles.PutShort(dir & "topo_8d.rdm", 8640, 511, 103, -20)
        Assert.Equal(1234, Turbidity.Get_Altitude(Lat, Lon))
        Assert.Equal(0, Turbidity.Get_Altitude(Lat, Lon + 1 / 12.0F))
    End Sub

    <Fact>
    Public Sub DataFileThatCannotBeOpened_RaisesOrFallsBackAsTheCodeHasIt()
        'Random mode creates a missing file in an existing folder, so the folder is missing here
        Dim absent As String = dir & "absent/"
        SharedState.datadir = absent
        For Each lookup As Func(Of Object) In {Function() Turbidity.O3X(0, Lat, Lon), Function() Turbidity.WvX(0, Lat, Lon),
                                               Function() Turbidity.aotxx(absent, 0, Lat, Lon), Function() Turbidity.Get_Altitude(Lat, Lon)}
            Dim ex = Assert.Throws(Of Exception)(lookup)
            Assert.Contains(absent, ex.Message)
        Next
        SharedState.tli(12) = 0 'as left by an earlier lookup
        ' The annual TLxx_lr falls back to 3 and stores it in tli(12).
        Assert.Equal(3.0F, Turbidity.TLxx_lr(absent, 12, Lat, Lon, 0))
        Assert.Equal(3.0F, SharedState.tli(12))
        'the half-degree lookups read their terrain first, outside their fallback
        Assert.Throws(Of Exception)(Function() Turbidity.aot_scs(absent, 0, Lat, Lon, 0))
        'with the terrain present, a data file that cannot be opened gives the defaults
        GridFiles.PutShort(dir & "topo_30.rdm", 1440, 276, HalfCol, 0)
        For Each name In {"wvdata72.rdm", "aotdata72.rdm", "tldata72.rdm"}
            ' A folder named like the data file cannot be opened as a file, even in a folder that
            ' exists.
            IO.Directory.CreateDirectory(dir & name)
        Next
        ' With the data unreadable the annual values are 1 for water vapour, 3 for turbidity and
        ' 0.05 for aerosol, each stored at index 12.
        Assert.Equal(1.0F, Turbidity.wv_scs(dir, 12, Lat, Lon, 0))
        Assert.Equal(1.0F, SharedState.wvdbi(12))
        Assert.Equal(3.0F, Turbidity.TLxx_scs(dir, 12, Lat, Lon, 0))
        Assert.Equal(3.0F, SharedState.tli(12))
        Assert.Equal(0.05F, Turbidity.aot_scs(dir, 12, Lat, Lon, 0))
        Assert.Equal(0.05F, SharedState.aoti(12))
    End Sub

End Class
