Public Module Radiation
    Public Function Gk_Hay_nohor(ByVal Gh As Single, ByVal beam As Single, ByVal dofy As Short, ByVal rhox As Single, ByVal hsx As Single, ByVal azsx As Single, ByVal fl_inclination As Single, ByVal fl_azimuth As Single) As Single
        ' Night or no measured light gives zero on the tilted plane; hsx is the solar elevation in
        ' radians, while the surface angles arrive in degrees.
        If Gh <= 0 Or hsx <= 0 Then Return 0
        Dim ligsinh As Single
        ligsinh = Math.Sin(hsx)
        Dim ligcosh As Single
        ligcosh = Math.Cos(hsx)
        Dim liginc As Single
        liginc = Math.Sin(fl_inclination / 57.29578F)
        Dim ligcosinc As Single
        ligcosinc = Math.Cos(fl_inclination / 57.29578F)

        Dim cosinc As Single
        cosinc = ligsinh * ligcosinc + ligcosh * liginc * Math.Cos(azsx - fl_azimuth / 57.29578F)
        If cosinc > 1 Then cosinc = 1
        ' Clamping to [0,1] means a surface facing away from the sun gets no beam, and acos below
        ' then yields exactly 90 degrees.
        If cosinc < 0 Then cosinc = 0
        Dim tausb As Single
        If ligsinh <= 0 Then
            tausb = 0
        Else
            tausb = beam * cosinc
        End If
        '--- 2 E-PM-09-071 ----------
        Dim gdh As Single
        ' Horizontal diffuse is global minus the horizontal share of the beam.
        gdh = Gh - beam * ligsinh
        Dim tau As Single
        ' tau is the beam's share of extraterrestrial radiation and sets how much diffuse light is
        ' treated as circumsolar.
        tau = (Gh - gdh) / SunPosition.Iex(dofy)   ' (24b); also Muneer
        Dim f As Single
        ' The isotropic part uses the sky view factor cos^2(tilt/2); a vertical wall gives
        ' cos^2(45 deg) = 0.5.
        f = (1.0# - tau) * (Math.Cos(fl_inclination / 57.29578F / 2)) ^ 2   ' (24b); also Muneer
        Dim incidence As Single
        incidence = Math.Acos(cosinc) * 57.29578F
        ' incidence < 90 holds exactly when cosinc > 0, so the circumsolar term is added only when
        ' the sun faces the surface.
        If incidence < 90 Then
            f = tau * cosinc / ligsinh + f   ' (24a); also Muneer
        End If
        Dim tausd As Single
        ' Ground-reflected part: albedo times the view factor for the given tilt times horizontal
        ' global.
        tausd = rhox * SunPosition.set_rriso(fl_inclination) * Gh ' also Muneer ~ clear sky
        '--- 2 E-PM-09-071 ----------
        Dim tausdg As Single
        tausdg = f * gdh + tausd
        Return tausb + tausdg
    End Function


    Public Function Diffuse_brl(ByVal G3a As Single, ByVal G3b As Single, ByVal G3c As Single, ByVal Z3a As Single, ByVal Z3b As Single, ByVal Z3c As Single, ByVal INull As Single, ByVal dofy As Short, ByVal time As Single, ByVal timestep As Single, ByVal clearness_day As Single, ByVal timezone As Single, ByVal longitude As Single) As Single
        Dim amr As Single
        ' Apparent solar time in hours; 12/pi * longitude/57.29578 equals longitude in degrees /
        ' 15, so 15 deg east adds one hour, and timestep/2 moves to the middle of the step.
        amr = time - timezone + 12 / Math.PI * longitude / 57.29578F + SunPosition.ET(dofy) + timestep / 2 - 12
        Dim costh As Single
        costh = Math.Cos(Z3b)
        ' Below 1 W/m2 or with the sun at or below the horizon no diffuse is computed.
        If G3b < 1 Or costh <= 0 Then Return 0
        Dim kt As Single
        Dim kta As Single
        Dim ktc As Single
        Dim kt2 As Single
        kt = G3b / (INull * costh)
        ' -999 marks a missing neighbouring value; kt2 averages the clearness of the available
        ' neighbours.
        If G3a > -999 And G3c > -999 Then
            kta = G3a / (INull * Math.Cos(Z3a))
            ktc = G3c / (INull * Math.Cos(Z3c))
            kt2 = (ktc + kta) / 2
        Else
            If G3a > -999 Then
                kta = G3a / (INull * Math.Cos(Z3a))
                kt2 = kta
            End If
            If G3c > -999 Then
                ktc = G3c / (INull * Math.Cos(Z3c))
                kt2 = ktc
            End If
            ' With both neighbours missing, kt2 is estimated from the current clearness alone.
            If G3a = -999 And G3c = -999 Then kt2 = 0.32 * Math.Exp(-50 * (kt - 0.4) ^ 2) + 0.002
        End If
        Dim bb As Single
        bb = -5.3796 + 6.6316 * kt + 0.006 * amr - 0.0077 * costh + 1.75 * clearness_day + 1.3066 * kt2
        ' The logistic factor lies between 0 and 1, so the returned diffuse never exceeds G3b.
        Return G3b * (1 / (1 + Math.Exp(bb)))
    End Function


    Public Function calc_rad_inclined(ByVal year As Short, ByVal mon As Short, ByVal dofm1 As Short, ByVal time As Single, ByVal Gh_m1 As Single, ByVal Gh As Single, ByVal Gh_p1 As Single, ByVal timestep As Single, ByVal gh_day As Single, ByVal timezone As Single, ByVal longitude As Single, ByVal latitude As Single, ByVal altitude As Single, ByVal fl_inclination As Single, ByVal fl_azimuth As Single) As Single 'radiation (W/m2) on a titled plane for one date and one time
        'input
        'year, mon, dofm1, time (GMT)
        'irradiations on horizontal plane (W/m2) at times t-1, t, and t+1 (Gh_m1, Gh, Gh_p1)
        'timestep (hours)
        'Gh_day: (if=-999 then calculated from Gh_m1, Gh, and Gh_p1: dubious estimation of clearness as input for diffuse radiation estimation
        'longitude: degrees east of Greenwich
        'latitude: degrees North (depend. on earth system of coordinates)
        'altitude: m above sea level
        'fl_inclination: degrees of surface inclination (90  vertical)
        'fl_azimuth: degress from south to west (-180 - +180)

        'output
        'radiation on a titled plane

        'local variables
        Dim dofy As Short 'day of year
        ' tnx offsets by month, giving the day of year for the given day of month.
        dofy = dofm1 + tnx(mon - 1) - 1 '1=1.1.,31=31.1.,32=1.2. etc
        Dim I0 As Single 'solar radiation above atmosphere
        I0 = Iex(dofy)
        Dim gh_day_sum As Single
        Dim time2 As Short
        gh_day_sum = 0
        For time2 = 0 To 23
            Dim sunvector As general_classes.spx
            sunvector = sun_pos(year, dofy, time2, 1, longitude, latitude, timezone)
            Dim sinh As Single
            sinh = sunvector.fd(0)
            If sinh > 0 Then
                ' Hourly extraterrestrial radiation on the horizontal; dividing by 24 gives the
                ' daily mean used as the clear-sky reference.
                gh_day_sum += Iex(dofy) * sinh
            End If
        Next time2
        gh_day_sum /= 24
        Dim gh_day_int As Single
        gh_day_int = 0
        '--- E-PM-09-071 ----------
        If gh_day = -999 And Gh_m1 > -999 And Gh_p1 > -999 And Gh > -999 Then
            '--- E-PM-09-071 ----------
            For time2 = -1 To 1
                Dim sunvector As general_classes.spx
                sunvector = sun_pos(year, dofy, time + time2 * timestep, timestep, longitude, latitude, timezone)
                Dim sinh As Single
                sinh = sunvector.fd(0)
                If sinh > 0 Then
                    gh_day_int += Iex(dofy) * sinh
                End If
            Next time2
            ' Without a daily value, the daily mean is scaled by measured over extraterrestrial
            ' radiation for the three steps around time.
            gh_day = gh_day_sum * ((Gh_m1 + Gh + Gh_p1) / gh_day_int)
        End If
        '--- 2 E-PM-09-071 ----------------
        Dim clear_mod As Single
        If gh_day_sum > 0 Then
            clear_mod = gh_day / gh_day_sum
        Else
            clear_mod = 0
        End If
        ' The clearness measure is kept within [0, 0.8] before it enters the diffuse model.
        If clear_mod > 0.8 Then clear_mod = 0.8
        If clear_mod < 0 Then clear_mod = 0
        '--- 2 E-PM-09-071 ----------------
        'solar position
        Dim elevation As Single
        elevation = sun_pos(year, dofy, time, timestep, longitude, latitude, timezone).fd(0)
        Dim Azs As Single
        Azs = sun_pos(year, dofy, time, timestep, longitude, latitude, timezone).fd(1)
        Dim Zs As Single 'zenith angle
        Zs = Math.PI / 2 - elevation
        Dim Zs1 As Single 'zeniths angle at t-1, t+1
        Zs1 = Math.PI / 2 - sun_pos(year, dofy, time - timestep, timestep, longitude, latitude, timezone).fd(0)
        Dim Zs2 As Single
        Zs2 = Math.PI / 2 - sun_pos(year, dofy, time + timestep, timestep, longitude, latitude, timezone).fd(0)
        'diffuse irradiation
        Dim Gd As Single 'diffuse irradiation
        '--- 3 E-PM-09-071 ----------------
        Gd = Diffuse_brl(Gh_m1, Gh, Gh_p1, Zs1, Zs, Zs2, I0, dofy, time, timestep, clear_mod, timezone, longitude)
        '--- 3 E-PM-09-071 ----------------
        Dim tausb As Single

        ' A diffuse estimate above global leaves no beam.
        If Gd > Gh Then

            tausb = 0

        Else

            If elevation > 0 Then
                ' Horizontal beam divided by sin(elevation) gives beam on a plane normal to the
                ' sun; e.g. 300 W/m2 at 30 deg elevation gives 600 W/m2.
                tausb = (Gh - Gd) / Math.Sin(elevation)   'beam irradiation in W/m^2
                Dim rbsamx As Single
                '--- 4 E-PM-09-071 ----------------
                rbsamx = Beam_max(Math.Sin(elevation), clear_mod, year, mon, dofm1, time, timezone, longitude, latitude, altitude)
                '--- 4 E-PM-09-071 ----------------
                If tausb > rbsamx Then tausb = rbsamx
            Else
                tausb = 0 'no sun
            End If

        End If

        '--- 5 E-PM-09-071 ----------------
        '--- 6 E-PM-09-071 ----------------
        '--- 7 E-PM-09-071 ----------------
        '--- 8 E-PM-09-071 ----------------
        calc_rad_inclined = Gk_Hay_nohor(Gh, tausb, dofy, 0.2, elevation, Azs, fl_inclination, fl_azimuth) ' rhox = 0.2: mean default value over longer timesteps

        '--- 8 E-PM-09-071 ----------------
        '--- 7 E-PM-09-071 ----------------
        '--- 6 E-PM-09-071 ----------------
        '--- 5 E-PM-09-071 ----------------
    End Function

    Public Function calc_clearsky(ByVal datadir As String, ByVal year As Short, ByVal mon As Short, ByVal dofm As Short, ByVal time As Single, ByVal timestep As Single, ByVal timezone As Single, ByVal longitude As Single, ByVal latitude As Single, ByVal altitude As Single, ByVal wvt As Single, ByVal aott As Single, ByVal hst As Single) As general_classes.cls
        'Z-model: further modifications
        '- improved representation of atm. transmittivity
        '- improved aerosol optical thickness aot550 as // to geographic position and typical perturbations by aerosols over the world (hash/ aeroprof_prep.m )
        '- aerosol optical depths is calculated as function of wv and aot while keeping aod at 320 nm as // (see the COST_77/_99 reports)
        '- mean deviation against ground measurements: 15%

        'input
        'datadir: location of data input files
        'year, month, dofm, time (GMT): local time
        'wvt:  layered precipitable water content (cm)
        'aott: aerosol optical thickness at 550 nm atm. transmis. (default = -999)
        'hst: solar elev. angle. (if available) (rad); Defined if between 0 and 1.5707 else estimated
        'timestep: time step (hr)
        'timezone: time [hr] (GMT = 0)
        'longitude: [degrees east of Greenwich]
        '   (In horizontal coordinate the y-axis  points not necessarily north-south oriented toward the pole,
        '   but depends on the system of coordinates)
        'latitude: [degrees North] 
        'altitude: [m above sea level]

        'output
        'clear sky direct normal, diffuse, and total radiation on an horizontal surface
        'aot550

        'local data

        Dim dofy As Short 'day of year
        Dim aot As Single 'air mass at earth surface is assumed
        Dim ho As Single 'solar elevation (rad)
        Dim p0 As Single 'standard pressure (atm-1 for altitude measured in kms)
        Dim a1 As Single 'Angstroem's turbidity coefficient alpha
        Dim wv As Single 'precipitable water vapour
        Dim tr2 As Single 'intermediate variables for sky transmissivities
        Dim om As Single
        Dim ri As Single
        Dim id As Single 'total diffuse radiation (W/m2)
        Dim ib As Single 'clear sky beam irradiation (W/m2)
        Dim tshadow As Single 'atmospheric transmittance as done by Angstroem using his turbidity coefficient (for aerosol transmission)
        Dim x1 As Single 'intermediate variables for computation of beam radiation and the optical thicknesses resulting from the different ocmponents from SPCTRAL2
        Dim x2 As Single
        Dim x3 As Single
        Dim fh2o As Single 'water vapour-mixing ratio and water vapour
        Dim tauh2o As Single
        Dim dw As Single 'intermediate variables for clear sky diffuse radiation (W/m2)
        Dim cg As Single
        Dim tg As Single
        Dim ug As Single
        Dim ai As Single
        Dim bgNeu As Single
        Dim cbNeu As Single

        Dim clearsky As general_classes.cls
        ' cls is a structure whose fd array stays Nothing until Initialize runs, so the
        ' assignments to fd(0..3) below would throw without this call.
        clearsky = New general_classes.cls ' cls is a structure and not an object
        clearsky.Initialize()

        dofy = dofm + tnx(mon - 1) - 1 '1=1.1.,31=31.1.,32=1.2. etc
        ' p0 is negative above sea level; 1000 m gives about -0.1185.
        p0 = -altitude / 8435.5

        '--- 1 E-PM-09-071 ----------
        Dim i0mod As Single
        i0mod = Iex(dofy)
        '--- 1 E-PM-09-071 ----------

        'solar elevation
        If hst >= 0 And hst < Math.PI / 2 Then
            ho = hst 'solar elevation
        Else
            Dim asp_st As general_classes.spx
            asp_st = sun_pos(year, dofy, time, timestep, longitude, latitude, timezone) 'local solar position
            ho = asp_st.fd(0) 'local solar elevation
        End If
        'clear sky irradiation
        If ho > 0 Then
            'atm. transmittance
            If wvt >= 0 And wvt < 20 Then
                wv = wvt
            Else  'computation of precipitable water
                wv = Watervapour(datadir, mon - 1, latitude, longitude, altitude) / 100 'precipitable water content (for a smaller value in cm => m)
            End If
            'aerosol optical depth
            If aott >= 0 And aott < 2 Then
                aot = aott
            Else  'computation of aerosol optical thickness (aot)
                aot = aot550(datadir, mon - 1, latitude, longitude, altitude)
            End If 'cloud-clear sky separation from magnitude of transmittance
            a1 = aot * 0.7308765776862731 'transition from aot550 (more natural) to aot78 (the older notation parameter) => as needed at Angstroem exponents of 1.3 for turbidity
            Dim kos As Single
            kos = 1.08 * wv ^ 0.0051
            Dim kg As Single
            kg = 0.97 * wv ^ 0.032
            Dim kw As Single
            kw = 0.12 * wv ^ 0.56
            '--- 1 E-PM-09-071 ----------------
            tshadow = i0mod * (kw * a1 ^ 2 + kg * a1 + kos + 0.071 * p0) '! atm. transmittance with precipitable water content in cm
            '--- 1 E-PM-09-071 ----------------
            '--------------------------------------------------------------------
            'computation of beam radiation and the optical thicknesses resulting from the different components
            x1 = 1.24 + 0.047 * Math.Log(wv) + 0.061 * Math.Log(wv) ^ 2
            x2 = 0.27 + 0.043 * Math.Log(wv) + 0.009 * Math.Log(wv) ^ 2
            x3 = 0.0079 * wv + 0.1
            '--------------------------------------------------------------------
            tauh2o = x1 * a1 + x2 + x3 * p0
            ai = -0.0147 * Math.Log(wv) - 0.3079 * a1 ^ 2 + 0.2846 * a1 + 0.3798
            ' The final Math.Sin(ho) turns the beam into irradiance on the horizontal surface.
            ib = tshadow * Math.Exp(-tauh2o / Math.Sin(ho) ^ ai) * Math.Sin(ho)
            '------------------------------------------------------------------------
            'diffuse radiation
            'computation of transmittances
            x1 = 1.82 + 0.056 * Math.Log(wv) + 0.0071 * Math.Log(wv) ^ 2
            x2 = 0.33 + 0.045 * Math.Log(wv) + 0.0096 * Math.Log(wv) ^ 2
            x3 = 0.0089 * wv + 0.13
            tg = x1 * a1 + x2 + x3 * p0
            bgNeu = 0.00925 * a1 ^ 2 + 0.0148 * a1 - 0.0172
            cbNeu = -0.7565 * a1 ^ 2 + 0.5057 * a1 + 0.4557
            ug = bgNeu * Math.Log(wv) + cbNeu 'gaseous absorption & water vapour
            '----------------------------------------------------------------------------------------
            tr2 = tshadow * Math.Exp(-tg / (Math.Sin(ho) ^ ug))
            ' Low turbidity (a1 < 0.05) selects a separate coefficient set for the diffuse
            ' polynomial.
            If a1 < 0.05 Then
                ri = 86 * wv - 13800
                om = -3.11 * wv + 79.4
                cg = -0.23 * wv + 74.8
                dw = 0.092 * wv - 8.86
                tauh2o = 0.0042 * wv + 3.12
                fh2o = -0.83 * (1 + a1) ^ -17.2
            Else
                ri = -0.21 * wv + 11.6
                om = 0.27 * wv - 20.7
                cg = -0.134 * wv + 15.5
                dw = 0.0554 * wv - 5.71
                tauh2o = 0.0057 * wv + 2.94
                fh2o = -0.71 * (1 + a1) ^ -15
            End If
            x1 = 1 / (18 + 152 * a1)
            ai = -0.337 * a1 ^ 2 + 0.63 * a1 + 0.116 + x1 * p0
            id = ri * a1 ^ 4 + om * a1 ^ 3 + cg * a1 ^ 2 + dw * a1 + tauh2o + fh2o * p0
            id = tshadow * Math.Exp(-id / (Math.Sin(ho) ^ ai))
            '----------------------------------------------------------------------------------------------
            clearsky.fd(0) = ib
            clearsky.fd(1) = tr2
            clearsky.fd(2) = id
            clearsky.fd(3) = aot
        Else
            clearsky.fd(0) = 0
            clearsky.fd(1) = 0
            clearsky.fd(2) = 0
            clearsky.fd(3) = 0
        End If
        Return clearsky

    End Function


End Module
