''' <summary>
''' Shared state of the site, the data folders, the horizon and the day and hour in work. A caller
''' sets the site (latitude, longitude, altitude), datadir and outputdir before calling the
''' Turbidity and horizont modules.
''' </summary>
Public Module SharedState

    'folders; datadir holds the .rdm data files and ends with a separator
    Public datadir As String = ""
    Public outputdir As String = ""

    'addresses of the online terrain services (altitude and key check; horizon)
    Public data_service_url As String = "https://data.example/api_v1"
    Public horizon_service_url As String = "https://horizon-service.example/api_v1"

    'site: degrees north, degrees east, m above sea level
    Public latitude, longitude, altitude As Single

    'monthly values 0..11 and the annual mean at 12
    Public o3dbi(12), wvdbi(12), tli(12), aoti(12) As Single
    Public TL_reduction_factor As Single

    'horizon points in radians, sky view factors and horizon flags
    Public AzHor(360), HHor(360) As Single
    Public HorPt As Short
    Public SHFGT5, SHF, shfgt15 As Boolean
    Public hh7(8) As Single
    Public rdiso, rriso, rdiso0, RrIso0 As Single
    Public maxelmax As Single

    'receiving plane: azimuth (rad), sine and cosine of its tilt; horizontal until set
    Public flazi As Single = 0
    Public sinflneig As Single = 0
    Public cosflneig As Single = 1

    'site latitude terms
    Public sinphi, cosphi, tanphi As Double
    Public latrad, lonrad As Single

    'sunrise and sunset crossings (hours) per day of year, and their count
    Public SAU(30, 365) As Single
    Public AnzSAu(365) As Short

    'day of year (0 = 1 January), days in the month, hour
    Public dofy, dpm, hi As Short

    'sun elevation and azimuth (rad; 0 south, negative east) set by SetHour
    Public hs, Azs As Single

    'grid coordinates in km, pressure unit index
    Public LaKoX, LaKoY As Double
    Public DruckIndex As Short

    'hourly wind by day of year and hour, and its monthly proportions (annual mean at 12)
    Public ff(365, 23), dd(365, 23), FFE(365, 23), FFN(365, 23) As Single
    Public FFaNh(365, 23), FFaSh(365, 23), FFaEh(365, 23), FFaWh(365, 23) As Single
    Public FFAW(12), FFAN(12), FFAE(12), FFAS(12), ffei(12), ffni(12) As Single

    '1 where month m (1..12) belongs to a leap year
    Public sy(12) As Short

    Private dekl, zgl As Single 'declination (rad) and equation of time (h) of the day set

    ''' <summary>Days before month m (1..12) in a common (s = 0) or leap (s = 1) year.</summary>
    Public Function tnr(ByVal m As Short, ByVal s As Short) As Short
        tnr = mn7_general.SunPosition.tnx(m - 1)
        If s = 1 And m > 2 Then tnr += 1
    End Function

    ''' <summary>Days of month m (0..11) for the year kind in sy(m + 1).</summary>
    Public Function DaysPerMonth(ByVal m As Short) As Short
        Return Date.DaysInMonth(If(sy(m + 1) = 1, 2000, 2001), m + 1)
    End Function

    ''' <summary>Sets the latitude terms and the declination and equation of time of day tag (0 = 1 January).</summary>
    Public Sub SetDay(ByVal tag As Short)
        latrad = latitude * 0.01745329
        sinphi = Math.Sin(latrad)
        cosphi = Math.Cos(latrad)
        tanphi = Math.Tan(latrad)
        dekl = 0.4093 * Math.Sin(2 * Math.PI * (284 + tag + 1) / 365)
        zgl = mn7_general.SunPosition.ET(tag)
    End Sub

    ''' <summary>Sets hs and Azs for hour t: true solar time, or mean local time when meantime is True.</summary>
    Public Sub SetHour(ByVal t As Single, ByVal meantime As Boolean)
        If meantime Then t += zgl
        Dim omega As Double = (t - 12) * 15 * 0.01745329
        hs = Math.Asin(sinphi * Math.Sin(dekl) + cosphi * Math.Cos(dekl) * Math.Cos(omega))
        Azs = Math.Atan2(Math.Cos(dekl) * Math.Sin(omega), sinphi * Math.Cos(dekl) * Math.Cos(omega) - cosphi * Math.Sin(dekl))
    End Sub

End Module
