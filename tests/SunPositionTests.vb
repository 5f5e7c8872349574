Imports Xunit
Imports mn7_general

'the libraries keep module-level state, so no test runs beside another
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class SunPositionTests

    <Fact>
    Public Sub SunPos_AtTrueSolarNoon_ElevationIs90MinusLatitudePlusDeclination()
        Dim lat As Single = 47, lon As Single = 8, dofy As Short = 100
        Dim noon As Single = 12 + 1 - lon / 15 - SunPosition.ET(dofy)
        Dim p = SunPosition.sun_pos(2020, dofy, noon, 0, lon, lat, 1)
        Dim expected As Double = Math.PI / 2 - lat / 57.29578 + SunPosition.Declination(dofy, 2020, lon)
        Assert.Equal(expected, p.fd(0), 3)
    End Sub

End Class
