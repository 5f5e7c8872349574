''' <summary>
''' Runs the altitude, key and horizon lookups against a TerrainService started on a free loopback
''' port for each test and stopped in Dispose. The constructor writes two sites, one with five
''' horizon points and one with three, points both service addresses in SharedState at the service,
''' and resets site, folders and plane, since the module state outlasts a test.
''' </summary>
Public Class Mnd70OnlineTests
    Implements IDisposable

    Const Deg As Double = Math.PI / 180

    Private ReadOnly dir As String = GridFiles.NewFolder()
    Private ReadOnly service As terrain_service.TerrainService

    Public Sub New()
        File.WriteAllLines(dir & "sites.txt", {"46.500 7.500 1234 -180 5 -90 12 0 3 90 8 180 5", "10.000 20.000 50 -180 0 0 4 180 0"})
        Dim address As String = LoopbackAddress()
        service = New terrain_service.TerrainService(dir & "sites.txt", address)
        service.Start()
        ' Both lookups go to the one service, which tells them apart by the action in the query.
        SharedState.data_service_url = address & "api_v1" : SharedState.horizon_service_url = address & "api_v1"
        SharedState.latitude = 46.5 : SharedState.longitude = 7.5 : SharedState.altitude = 0
        SharedState.datadir = dir : SharedState.outputdir = dir
        SharedState.flazi = 0 : SharedState.sinflneig = 0 : SharedState.cosflneig = 1
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        service.Stop()
    End Sub

    'an address on this machine with a free port, where nothing listens until a service starts
    Private Shared Function LoopbackAddress() As String
        ' Port 0 lets the system pick a free port; stopping the probe frees it for the service, or
        ' leaves nothing listening there.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        ' HttpListener prefixes must end with a slash.
        Return "http://127.0.0.1:" & port & "/"
    End Function

    <Fact>
    Public Sub GetAltitudeSrtm_ServedCoveredOrFailing()
        Assert.Equal(1234, Turbidity.Get_altitude_srtm(46.5, 7.5))
        ' An uncovered place gives −999, and so does an address where nothing listens.
        Assert.Equal(-999, Turbidity.Get_altitude_srtm(0, 0))
        SharedState.data_service_url = LoopbackAddress() & "api_v1"
        Assert.Equal(-999, Turbidity.Get_altitude_srtm(46.5, 7.5))
    End Sub

    <Fact>
    Public Sub GetXmlOnlineFile_WritesAndLoadsTheServedHorizon()
        horizont.get_xml_online_file()
        Assert.True(File.Exists(dir & "dtmh_46.500_7.500.hor"))
        Assert.True(SharedState.HorPt > 0)
        ' The served point −90 12 sets 12° in the east.
        Assert.Equal(12 * Deg, horizont.Hor_To_Azi(-Math.PI / 2), 4)
        'an uncovered place leaves the loaded horizon as it is
        Dim loaded = SharedState.HHor.Clone()
        SharedState.latitude = 0 : SharedState.longitude = 0
        horizont.get_xml_online_file()
        ' The uncovered answer writes no file and keeps the earlier HHor.
        Assert.Equal(loaded, SharedState.HHor)
        Assert.False(File.Exists(dir & "dtmh_0.000_0.000.hor"))
    End Sub

    <Fact>
    Public Sub GetXmlOnlineFile_ThreePointsOrFewerGiveTheFlatHorizon()
        SharedState.latitude = 10 : SharedState.longitude = 20
        horizont.get_xml_online_file()
        ' The site's three points give the seven-line flat horizon, so the 4° in the south is
        ' dropped.
        Assert.Equal(7, File.ReadAllLines(dir & "dtmh_10.000_20.000.hor").Length)
        Assert.Equal(0, horizont.Hor_To_Azi(0))
        Assert.Equal(1.0F, SharedState.rdiso, 3)
    End Sub

    <Fact>
    Public Sub CalcHorizonline_WithoutTileLoadsTheServedHorizon()
        horizont.calc_horizonline()
        Assert.Equal(12 * Deg, horizont.Hor_To_Azi(-Math.PI / 2), 4)
    End Sub

    <Fact>
    Public Sub ActiveKey_IsRefusedOrFails()
        ' The service refuses the key check with 403, which comes back as "error"; no listener
        ' gives "-999".
        Assert.Equal("error", Turbidity.active_key("any key", 46.5, 7.5))
        SharedState.data_service_url = LoopbackAddress() & "api_v1"
        Assert.Equal("-999", Turbidity.active_key("any key", 46.5, 7.5))
    End Sub

End Class
