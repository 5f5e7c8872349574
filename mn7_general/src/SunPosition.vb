''' <summary>
''' Computes sun geometry and site atmosphere for a given date, time and location. Day-of-year
''' formulas give a seasonal irradiance value, the equation of time and the declination, and sun_pos
''' combines them with longitude, latitude and time zone into solar altitude and a signed sun
''' direction in radians. Beam_max scales a clear-sky result from Radiation.calc_clearsky by a
''' factor set from ktdy, and aot550 and Watervapour read one-degree gridded tables from
''' random-access files in datadir, corrected for the gap between grid terrain height and site
''' altitude. Each lookup opens, reads and closes its own file handle, so calls share no state.
''' </summary>
Public Module SunPosition

    ''' <summary>
    ''' Cosine yearly swing of 3.344 percent about 1367, so results stay between about 1321.3 and
    ''' 1412.7. Example: dofy 3 gives an angle of 0.0516 - 0.0489 ≈ 0.0027 rad, cosine ≈ 1, result ≈
    ''' 1412.7.
    ''' </summary>
    Public Function Iex(ByVal dofy As Short) As Single
        Return 1367 * (1 + 0.03344 * Math.Cos(0.017202424F * dofy - 0.048869))
    End Function

    ''' <summary>
    ''' Inclination is in degrees; the result is (1 - cos)/2, so 0 for a flat surface and 0.5 for a
    ''' vertical one, e.g. 30 degrees gives about 0.067. Any tilt above 89.95 forces cos to 0, which
    ''' pins the result at 0.5.
    ''' </summary>
    Public Function set_rriso(ByVal fl_inclination As Single) As Single
        Dim fl_cos As Single = Math.Cos(fl_inclination / 57.29578F)
        If fl_inclination > 89.95 Then fl_cos = 0
        set_rriso = 0.5 * (1 - fl_cos)
    End Function

    ''' <summary>
    ''' Result is in hours, as sun_pos adds it straight to clock time. Example: dofy 0 gives 0.0063
    ''' - 0.0556 ≈ -0.049 h, about three minutes.
    ''' </summary>
    Public Function ET(ByVal dofy As Short) As Single
        Dim dftime As Single = 2 * Math.PI * dofy / 365.25
        ET = -0.128 * Math.Sin(dftime - 0.04887) - 0.165 * Math.Sin(2 * dftime + 0.34383)
    End Function

    ''' <summary>
    ''' Result is in radians, since sun_pos passes it straight to Sin and Cos. phi0 shifts with
    ''' years since 1957, and Int((year-1957)/4) adds the leap-day step; d adds a longitude share of
    ''' a day. Example: year 1957, longitude 0, dofy 172 gives F ≈ 1.593 and about 0.409 rad.
    ''' </summary>
    Public Function Declination(ByVal dofy As Short, ByVal year As Short, ByVal longitude As Single) As Single
        Dim fraction, F, phi0, d As Single
        fraction = 0.01720279
        phi0 = 78.8946 + 0.2422 * (year - 1957) - Int((year - 1957) / 4)
        d = -0.5 - longitude / 57.2957 / (2 * Math.PI) - phi0
        F = fraction * (dofy + d)
        Declination = 0.0064979 + 0.405906 * Math.Sin(F) + 0.0020054 * Math.Sin(2 * F) - 0.002988 * Math.Sin(3 * F) - 0.0132296 * Math.Cos(F) + 0.0063809 * Math.Cos(2 * F) + 0.0003508 * Math.Cos(3 * F)
    End Function


    ''' <summary>
    ''' time and timestep are in hours. Altitude is taken at the middle of the step, so an hourly
    ''' value stands for the whole hour.
    ''' </summary>
    Public Function sun_pos(ByVal year As Short, ByVal dofy As Short, ByVal time As Single, ByVal timestep As Single, ByVal longitude As Single, ByVal latitude As Single, ByVal timezone As Single) As general_classes.spx
        'returns component spx.fd(0) = solar altitude, spx.fd(1) = sun direction
        'inputs longitude, latitude in degrees
        'timezone in hours
        Dim alpha, sin_alpha As Single
        sun_pos = New general_classes.spx
        sun_pos.Initialize()
        'compute solar altitude alpha at midpoint of timestep
        ' Local solar time at mid-step. 12/π * lon / 57.2958 equals lon / 15, so 15° east adds
        ' one hour. ET is in hours.
        Dim time2 As Single = time - timezone + 12 / Math.PI * longitude / 57.29578F + ET(dofy) + timestep / 2
        ' Hour angle in radians, 15 degrees per hour away from solar noon, negative in the
        ' morning; time2 = 9 gives -0.785.
        Dim phi As Single = (time2 - 12) * (15 / 57.29578F)
        sin_alpha = Math.Sin(latitude / 57.29578F) * Math.Sin(Declination(dofy, year, longitude)) + Math.Cos(latitude / 57.29578F) * Math.Cos(Declination(dofy, year, longitude)) * Math.Cos(phi)
        alpha = Math.Asin(sin_alpha)

        'if sun is close to horizon, evaluate sun position also at beginning and end of timestep
        If timestep = 1 Then
            ' Only for hourly steps with the sun within 0.3 rad of the horizon. Because time2 is
            ' already mid-step, the ±0.5 shifts test the start and end of the hour.
            If Math.Abs(alpha) < 0.3 Then
                Dim sin_alpha_begin, sin_alpha_end, phi_begin, phi_end As Single
                phi_begin = (time2 - 12 - 0.5) * (15 / 57.29578F)
                sin_alpha_begin = Math.Sin(latitude / 57.29578F) * Math.Sin(Declination(dofy, year, longitude)) + Math.Cos(latitude / 57.29578F) * Math.Cos(Declination(dofy, year, longitude)) * Math.Cos(phi_begin)
                phi_end = (time2 - 12 + 0.5) * (15 / 57.29578F)
                sin_alpha_end = Math.Sin(latitude / 57.29578F) * Math.Sin(Declination(dofy, year, longitude)) + Math.Cos(latitude / 57.29578F) * Math.Cos(Declination(dofy, year, longitude)) * Math.Cos(phi_end)
                ' A sign change means the sun rises or sets inside the hour; altitude then takes
                ' whichever end is above the horizon, so that hour gets a positive altitude
                ' instead of a mid-step value that may be negative.
                If sin_alpha_begin < 0 And sin_alpha_end > 0 Or sin_alpha_begin > 0 And sin_alpha_end < 0 Then
                    If sin_alpha_end > 0 Then
                        sin_alpha = sin_alpha_end
                        alpha = Math.Asin(sin_alpha)
                    Else
                        sin_alpha = sin_alpha_begin
                        alpha = Math.Asin(sin_alpha)
                    End If
                End If
            End If
        End If

        ' sin_alpha is reused for the direction cosine, computed with the mid-step phi even when
        ' alpha was moved to an end of the hour. The clamps keep Acos defined when rounding pushes
        ' the ratio past ±1.
        sin_alpha = (Math.Sin(latitude / 57.29578F) * Math.Cos(Declination(dofy, year, longitude)) * Math.Cos(phi) - Math.Cos(latitude / 57.29578F) * Math.Sin(Declination(dofy, year, longitude))) / Math.Cos(alpha)
        If sin_alpha > 1 Then sin_alpha = 1
        If sin_alpha < -1 Then sin_alpha = -1
        sun_pos.fd(0) = alpha
        ' Acos gives 0 to π, and the sign of phi marks morning (negative) against afternoon
        ' (positive).
        sun_pos.fd(1) = Math.Sign(phi) * Math.Acos(sin_alpha)

    End Function


    ''' <summary>
    ''' Days before month index mon, counted from 0 with a 28-day second month; mon 4 gives
    ''' 31+28+31+30 = 120. Any index outside 0 to 11 returns 0, just like mon 0.
    ''' </summary>
    Public Function tnx(ByVal mon As Short) As Short
        Select Case mon
            Case 0
                Return 0
            Case 1
                Return 31
            Case 2
                Return 59
            Case 3
                Return 90
            Case 4
                Return 120
            Case 5
                Return 151
            Case 6
                Return 181
            Case 7
                Return 212
            Case 8
                Return 243
            Case 9
                Return 273
            Case 10
                Return 304
            Case 11
                Return 334
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' hst is the solar height in radians; below a sine of 0.01 the result is 0. factor is 1.2 up
    ''' to ktdy 0.6, then falls linearly to 1.1 at ktdy 1 (0.8 gives 1.15), and is 1.1 above that.
    ''' </summary>
    Public Function Beam_max(ByVal hst As Single, ByVal ktdy As Single, ByVal year As Short, ByVal mon As Short, ByVal dofm1 As Short, ByVal time As Single, ByVal timezone As Single, ByVal longitude As Single, ByVal latitude As Single, ByVal altitude As Single) As Single
        Dim Tai_dif As Single
        If Math.Sin(hst) > 0.01 Then
            Dim factor, Tlnsat, Tlnair As Single
            If ktdy <= 0.6 Then
                factor = 1.2
            Else
                If ktdy > 0.6 And ktdy <= 1 Then
                    factor = 1.2 - 0.25 * (ktdy - 0.6)
                Else
                    factor = 1.1
                End If
            End If
            Dim cls As New general_classes.cls
            cls.Initialize()
            ' Clear-sky values are requested with a one-minute step at the given height; fd(0) and
            ' fd(2) are the two terms that are compared.
            cls = Radiation.calc_clearsky("", year, mon, dofm1, time, 1 / 60, timezone, longitude, latitude, altitude, 1, 0.05, hst)
            Tlnsat = cls.fd(0)
            Tlnair = cls.fd(2)
            ' Only a gap above 1 counts, and it is divided by sin(hst). Example: gap 3, factor
            ' 1.2, hst 0.5236 gives 3 × 1.2 / 0.5 = 7.2.
            If Tlnsat - Tlnair > 1 Then Tai_dif = factor * (Tlnsat - Tlnair) / Math.Sin(hst) Else Tai_dif = 0
            If Tai_dif < 0 Then
                Stop
            End If
        Else
            Tai_dif = 0
        End If
        Return Tai_dif
    End Function

    Public Function aot550(ByVal datadir As String, ByVal month As Short, ByVal Lat As Single, ByVal Lon As Single, ByVal altitude As Single) As Single
        Dim nx, ny As Short
        Dim row_mean As Single
        Dim j, icnt As Short
        Dim lll_t2 As Short
        Dim jy As Short
        Dim ht(0 To 359) As Short
        Dim ht1 As Short
        Dim aotarray(0 To 359) As Single
        '
        '   GETS THE AOT FROM SATELLITE DATA match on GPS lat/long
        '

        'OPEN FILE FIRST
        icnt = FreeFile()
        Try
            ' Record length 720 holds 360 Short heights, one per degree of longitude. Rows are
            ' counted from the north (90 - Lat), and Lat -90 would give 181, which is clamped to
            ' 180.
            FileOpen(icnt, datadir + "topo_100.rdm", OpenMode.Random, OpenAccess.Read, , 720)
            ' Int floors, so Lon -0.5 gives 0, which the wrap turns into column 360.
            lll_t2 = Int(Lon) + 1                'find read adress
            jy = Int(90 - Lat) + 1
            If (lll_t2 < 1) Then
                lll_t2 = lll_t2 + 360
            End If
            If (lll_t2 > 360) Then
                lll_t2 = lll_t2 - 360
            End If
            If jy > 180 Then jy = 180
            FileGet(icnt, ht, jy) 'get data
            FileClose(icnt)
        Catch ex As Exception
            FileClose(icnt)
            ' Rethrows as a plain Exception that carries only the message, after the handle is
            ' closed.
            Throw New Exception(ex.Message)
        End Try
        ht1 = ht(lll_t2 - 1)
        If ht1 < 0 Then ht1 = 0
        Dim altstat As Short = CShort(altitude)
        Dim scale1 As Single
        ' scale1 is above 1 when the site is lower than the grid terrain. Example: ht1 500,
        ' altitude 0 gives exp(500/2700) ≈ 1.20. From 2000 m up the divisor is 12000, so the
        ' correction is much weaker.
        If altitude < 2000 Then           'This form adjusts for altitude
            scale1 = Math.Exp((ht1 - altstat) / (2700)) 'if alt > 2000, then atmosphere is less effective, due probably to evening, morning effect. Therefore increase divisor above 3000
        Else                             ' in affect, cooler, dense air sinks to bottom of tropospher.
            scale1 = Math.Exp((ht1 - altstat) / (12000))
        End If
        Dim idcc As Short
        Dim corr1, corr2, corr3, corrm, specaot As Single
        idcc = FreeFile()

        Try
            ' Record length 1440 holds 360 Singles. Records run month by month, 180 rows per
            ' month, with rows counted from the south, unlike the terrain file. Columns start at
            ' 180 degrees west.
            FileOpen(idcc, datadir + "aotdata7.rdm", OpenMode.Random, OpenAccess.Read, , 1440) 'aot arguments are lon, lat, not lat, long as commonly supposed
            nx = Int(Lon + 180) + 1
            ny = Int(90 + Lat) + 1
            If (nx < 1) Then
                nx = nx + 360
            End If
            If (nx > 360) Then
                nx = nx - 360
            End If
            If ny > 180 Then ny = 180
            specaot = 0
            ' Month 12 averages all twelve monthly records; values 0 to 11 read that single month.
            If month = 12 Then
                For j = 0 To 11
                    FileGet(idcc, aotarray, ny + j * 180)
                    '
                    corrm = Math.Round(aotarray(nx - 1) * scale1, 3)
                    ' A zero cell is replaced by neighbour means: three cells in its own row, the
                    ' two side cells in the record before, and three cells in the record after,
                    ' floored at 0.005. This happens only away from the grid edges, so the nx-2
                    ' and nx indexes stay in range; at an edge the zero is averaged in as it is.
                    If corrm = 0.0 Then
                        If (nx > 2 And nx < 357 And ny > 2 And ny < 177) Then
                            'Average over three values
                            row_mean = (aotarray(nx - 1 - 1) + aotarray(nx - 1) + aotarray(nx - 1 + 1)) / 3
                            corr1 = Math.Round(row_mean * scale1, 3)
                            ' Overwriting aotarray is harmless here because corr1 was already
                            ' taken from the current row.
                            FileGet(idcc, aotarray, ny + j * 180 - 1)
                            row_mean = (aotarray(nx - 1 - 1) + aotarray(nx - 1 + 1)) / 2
                            corr2 = Math.Round(row_mean * scale1, 3)
                            '
                            FileGet(idcc, aotarray, ny + j * 180 + 1)
                            row_mean = (aotarray(nx - 1 - 1) + aotarray(nx - 1) + aotarray(nx - 1 + 1)) / 3
                            corr3 = Math.Round(row_mean * scale1, 3)
                            '
                            corrm = (corr1 + corr2 + corr3) / 3
                            If corrm <= 0.005 Then corrm = 0.005
                        End If
                    End If
                    specaot = specaot + corrm
                Next
                specaot = specaot / 12
            Else                          'single months
                FileGet(idcc, aotarray, ny + month * 180)
                corrm = Math.Round(aotarray(nx - 1) * scale1, 3)
                ' For a single month any value under 0.005 is raised to it, while the yearly
                ' branch floors only the replaced zeros.
                If corrm < 0.005 Then corrm = 0.005
                specaot = corrm
            End If
            FileClose(idcc)
        Catch ex As Exception
            FileClose(idcc)
            Throw New Exception(ex.Message)
        End Try
        Return specaot
    End Function

    Public Function Watervapour(ByVal datadir As String, ByVal month As Short, ByVal Lat As Single, ByVal Lon As Single, ByVal altitude As Single) As Integer
        Dim nx, ny As Short

        Dim get_vap As Integer
        Dim iz, lll_t2 As Short
        Dim ivap As Short
        Dim ht(0 To 359) As Short
        Dim ht1 As Short, scale1 As Single
        '
        '   GETS THE water vapour FROM SATELLITE DATA
        '
        'OPEN FILE FIRST
        iz = FreeFile()

        Try
            FileOpen(iz, datadir & "topo_100s5.rdm", OpenMode.Random, OpenAccess.Read, , 720)

            ' This terrain file is indexed from the south and from 180 degrees west, unlike
            ' topo_100.rdm, and its height correction uses a divisor of 4000.
            lll_t2 = Int(Lon + 180) + 1                ' find read adress
            ny = Int(Lat + 90) + 1
            If (lll_t2 < 1) Then
                lll_t2 = lll_t2 + 360
            End If
            If (lll_t2 > 360) Then
                lll_t2 = lll_t2 - 360
            End If

            FileGet(iz, ht, ny) 'get data
            ht1 = ht(lll_t2 - 1)  ' ok
            If ht1 < 0 Then ht1 = 0
            Dim altstat As Short = CShort(altitude)

            scale1 = Math.Exp((ht1 - altstat) / (4000))
            FileClose(iz)
        Catch ex As Exception
            FileClose(iz)
            Throw New Exception(ex.Message)
        End Try

        Try
            Dim n As Short

            ivap = FreeFile()
            FileOpen(ivap, datadir & "wvdata.rdm", OpenMode.Random, OpenAccess.Read, , 720) 'water vapour arguments are lon, lat, not lat, long as logically arranged
            nx = Int(Lon + 180) + 1
            ny = Int(Lat) + 90 + 1
            If (nx < 1) Then
                nx = nx + 360
            End If
            If (nx > 360) Then
                nx = nx - 360
            End If
            If month = 12 Then
                get_vap = 0
                For n = 0 To 11
                    FileGet(ivap, ht, ny + n * 180)
                    ' Each month is rounded to a whole number before it is summed, and the mean is
                    ' rounded again. Math.Round rounds halves to even, so 2.5 becomes 2.
                    get_vap = get_vap + Math.Round(ht(nx - 1) * scale1, 0)
                Next
                get_vap = Math.Round(get_vap / 12, 0)
            Else
                FileGet(ivap, ht, ny + month * 180)
                get_vap = Math.Round(ht(nx - 1) * scale1, 0)
            End If
            FileClose(ivap)
            ' The result is always kept between 1 and 1000.
            If get_vap < 1 Then get_vap = 1
            If get_vap > 1000 Then get_vap = 1000
            '
        Catch ex As Exception
            FileClose(ivap)
            Throw New Exception(ex.Message)
        End Try
        Return get_vap
    End Function


End Module
