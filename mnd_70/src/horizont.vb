''' <summary>
''' Builds a terrain horizon and answers sun-visibility questions against it. HoriChoose reads
''' azimuth/elevation pairs in degrees from any file path given to it, adds points every 10°, and
''' stores them in radians in the shared AzHor/HHor arrays. It then computes sky-view factors by
''' Romberg integration (RdZZ_numint, Trapezoid, Interpolate, ZZ) and fills the per-day SAU/AnzSAu
''' crossing table through tasasu_num. calc_horizonline, working from a local .rdm height grid, and
''' get_xml_online_file, working from a web service, each write a .hor file and load it through
''' HoriChoose. CrossHori, SunAbove, SunShine and SunShine_min only read SAU/AnzSAu, so tasasu_num
''' must have run for the current horizon before they are called.
''' </summary>
Public Module horizont
	''' <summary>
	''' State shared by RdZZ_numint, Trapezoid and Interpolate: Sum collects integrand samples
	''' across refinements, Spacing is the current step width, Nspaces the number of intervals, Rep
	''' the refinement level, and Neu/Old the current and previous Romberg rows. RdZZ_numint sets
	''' them up before each run.
	''' </summary>
	Private Sum, Spacing As Double, Neu(), Old() As Double
	Private Nspaces, Rep As Short
    ''' <summary>
    ''' Sub-interval boundaries written by CrossHori and read by SunShine: the hour's start time,
    ''' the crossing times inside the hour, then the hour's end time.
    ''' </summary>
    Dim CrossHr(21) As Single
    ''' <summary>
    ''' Holds the text of the last "coverage" element read by get_xml_online_file; only the value
    ''' "yes" leads to a horizon file being written.
    ''' </summary>
    Private coverage_yn As String

    ''' <summary>
    ''' Scans AzHor from the start and returns one more than the index of the first point whose
    ''' azimuth exceeds the argument. If no point does, it returns HorPt, so Interpolate_Hor
    ''' extrapolates along the last segment. Example with AzHor = {-1.0, 0, 1.0}: azimut 0.5 stops
    ''' at index 2, so the result is 3 and the interpolation uses points 1 and 2; azimut -2 gives 1,
    ''' which Interpolate_Hor maps to 0.
    ''' </summary>
    Public Function Find_HorAzi(ByVal azimut As Single) As Integer

        Dim i As Short

        ' suche lower und upper punkt im horizontfile
        i = 0
        Do While azimut >= AzHor(i) And i < HorPt - 1 '7.3.2b
            i += 1
        Loop

        Return i + 1

    End Function

    ''' <summary>
    ''' Returns asin(sin ELE·sinphi − cos ELE·cosphi·cos Azi) in radians. With Azi = 0 the argument
    ''' equals −cos(ELE + φ), so the result is ELE + φ − 90°.
    ''' </summary>
    Public Function FnDK(ByVal Azi As Single, ByVal ELE As Single) As Double

        Dim Arg As Double

        Arg = System.Math.Sin(ELE) * sinphi - System.Math.Cos(ELE) * cosphi * System.Math.Cos(Azi)

        ' Rounding can push the argument slightly past ±1, where Asin would return NaN, so it is
        ' clamped first.
        If Arg > 1.0 Then Arg = 1.0
        If Arg < -1.0 Then Arg = -1.0

        FnDK = System.Math.Asin(Arg)

    End Function
    ''' <summary>
    ''' Turns an azimuth, an elevation and an angle dk into a clock time in hours. acos of cos H =
    ''' sin ELE/(cosphi·cos dk) − tanphi·tan dk gives H in radians, and 3.819718 = 12/π converts
    ''' that to hours. Example: Arg = 0 gives H = π/2, which is 6 h, so the result is 18 for
    ''' positive Azi, 6 for negative Azi and 12 for Azi = 0, because Sign(0) = 0.
    ''' </summary>
    Public Function FnST(ByVal Azi As Single, ByVal ELE As Single, ByVal dk As Single) As Double

        Dim temp As Single
        Dim Arg As Double

        temp = cosphi * System.Math.Cos(dk)

        ' When cosphi·cos dk is 0, the first term would divide by zero, so only the tangent term
        ' is used.
        If temp = 0.0 Then

            Arg = (-1 * tanphi) * System.Math.Tan(dk)
            If Arg > 1.0 Then Arg = 1.0
            If Arg < -1.0 Then Arg = -1.0

            FnST = System.Math.Sign(Azi) * System.Math.Acos(Arg) * 3.819718 + 12

        Else

            Arg = System.Math.Sin(ELE) / temp - (tanphi) * System.Math.Tan(dk)
            If Arg > 1.0 Then Arg = 1.0
            If Arg < -1.0 Then Arg = -1.0

            FnST = System.Math.Sign(Azi) * System.Math.Acos(Arg) * 3.819718 + 12

        End If

    End Function

    ''' <summary>
    ''' Gives the horizon elevation, in the units stored in HHor, at an azimuth in the units of
    ''' AzHor. It finds the bracketing segment and then interpolates linearly.
    ''' </summary>
    Public Function Hor_To_Azi(ByVal azimut As Single) As Single

        Dim i As Short

        i = Find_HorAzi(azimut)

        Hor_To_Azi = Interpolate_Hor(i, azimut)

    End Function

    ''' <summary>
    ''' Loads a horizon file and rebuilds every state value that depends on it. Each line holds
    ''' azimuth and elevation in degrees, split on spaces, tabs or commas, and the points are
    ''' expected in ascending azimuth because all later lookups scan AzHor in order. Any value out
    ''' of range sends the code to Err_Handler, which leaves a flat empty horizon. A file read error
    ''' closes the file and is rethrown with the same message.
    ''' </summary>
    Public Sub HoriChoose(ByRef horiname As String)

        Dim hornr As Short
        Dim Hor_in As Single, Aziin As Single
        ReDim AzHor(360), HHor(360)
        Dim HorNrin As Short
        Dim i, j, m As Short
        Dim aziz, delaz As Single
        Dim azihori(360, 35) As Object
        Dim horihori(360, 35) As Object
        Dim Anzpunk(360) As Integer
        Dim azihori1(360) As Single, horihori1(360) As Single
        Dim n As Short
        Dim no(8) As Short

        Dim hh7_count As Short

        ' The count is rebuilt from the file, so points from an earlier horizon are never mixed
        ' with the new ones.
        HorPt = 0 ' 7.2
        Try
            ' lese .hor file in richtiger reihenfolge ein
            hornr = FreeFile()
            FileOpen(hornr, horiname, OpenMode.Input, OpenAccess.Read)
            Do While Not EOF(hornr)

                Dim pair() As String = LineInput(hornr).Split({" "c, ControlChars.Tab, ","c}, StringSplitOptions.RemoveEmptyEntries)
                Aziin = Val(pair(0)) : Hor_in = Val(pair(1))

                ' Valid input has azimuth in [-180, 180] and elevation in [0, 90]; for example a
                ' line "-190 4" rejects the whole file.
                If Aziin < -180 Or Aziin > 180 Or Hor_in < 0 Or Hor_in > 90 Then GoTo Err_Handler

                ' SHF and SHFGT5 are only ever set to True here; the only places they are cleared
                ' are the empty-file branch and Err_Handler.
                If Hor_in > 5 Then SHFGT5 = True : SHF = True
                If Hor_in >= 3 Then SHF = True

                AzHor(HorPt) = Aziin
                HHor(HorPt) = Hor_in
                HorPt = HorPt + 1

            Loop
            shfgt15 = False

            ' hh7(0..7) hold the mean elevation of each 45° sector, no(0..7) the point counts, and
            ' hh7(8) the mean of the eight sector values.
            For hh7_count = 0 To 7

                hh7(hh7_count) = 0
                no(hh7_count) = 0

            Next

            hh7(8) = 0

            If SHFGT5 = True Then
                ' The sector index is Int((Az + 192.5)/45). For example, -180 gives Int(0.28) = 0,
                ' 0 gives Int(4.28) = 4 and 170 gives Int(8.06) = 8. The loop starts at index 1,
                ' so the first file point never counts toward a sector.
                For i = 1 To HorPt - 1

                    ' azimuth unterteilung in 8 teile ausgehend von 0 = nord 
                    n = Math.Round(Int(((AzHor(i)) + 180 + 12.5) / (45)))
                    ' Azimuths above 167.5°, including 180, give 8 from the formula above, and
                    ' this line moves them into sector 7.
                    If n > 7 Then n = 7 ' dies eigentlich unnötig, da abs(AzHor) <= 180 ist
                    hh7(n) += HHor(i)
                    no(n) += 1
                Next i

                ' berechne den mittelwert in den verschiedenen azimut-bereichen
                hh7(8) = 0

                For hh7_count = 0 To 7

                    ' A sector without any points is given an elevation of 2.
                    If no(hh7_count) > 0 Then
                        hh7(hh7_count) /= no(hh7_count)
                    Else
                        hh7(hh7_count) = 2
                    End If
                    hh7(8) += hh7(hh7_count)
                    If hh7(hh7_count) > 10 Then shfgt15 = True
                Next
                hh7(8) = hh7(8) / 8
            End If

            ' Adds a point at each multiple of 10° that lies strictly between two consecutive file
            ' points. This only happens when at least one of the two points lies within ±140°, and
            ' the new point must be at least 1° from both ends and inside ±150°. Elevations are
            ' interpolated linearly, and at most 35 points are added per segment, which matches
            ' the second dimension of azihori.
            For i = 1 To HorPt - 1
                m = 0
                If System.Math.Abs(AzHor(i)) <= 140 Or System.Math.Abs(AzHor(i - 1)) <= 140 Then
                    delaz = AzHor(i) - AzHor(i - 1)
                    ' Int rounds toward minus infinity. For file points at -35 and 12, Int(1.2) −
                    ' Int(-3.5) = 1 − (−4) = 5, which gives candidates -30, -20, -10, 0 and 10.
                    HorNrin = Math.Round(Int(AzHor(i) / 10) - Int(AzHor(i - 1) / 10)) ' errechne anzahl stuetzpunkte
                    If HorNrin > 35 Then HorNrin = 35
                    If HorNrin > 0 Then
                        For j = 0 To HorNrin - 1 'errechne und speicher element i
                            aziz = 10 * (Int(AzHor(i - 1) / 10) + j + 1)
                            If System.Math.Abs(aziz - AzHor(i)) >= 1 And System.Math.Abs(aziz - AzHor(i - 1)) >= 1 And System.Math.Abs(aziz) < 150 Then
                                azihori(i, m) = aziz
                                ' Linear interpolation from point i back toward point i-1. For
                                ' points (-35, 4) and (12, 10), the value at -30 is 10 + (12 +
                                ' 30)·(4 − 10)/47 ≈ 4.64.
                                horihori(i, m) = HHor(i) + (((AzHor(i) - azihori(i, m)) * ((HHor(i - 1) - HHor(i)) / delaz)))
                                m = m + 1
                            End If
                        Next
                    End If

                End If
                Anzpunk(i) = m
            Next

            ' Merges the lists in azimuth order. The points added before original point i come
            ' first, then point i itself. Anzpunk(0) is always 0 because the loop above starts at
            ' 1.
            n = HorPt
            HorPt = 0

            For i = 0 To n - 1
                If Anzpunk(i) > 0 Then
                    For j = 0 To Anzpunk(i) - 1
                        azihori1(HorPt) = azihori(i, j)
                        horihori1(HorPt) = horihori(i, j)
                        HorPt = HorPt + 1
                    Next
                End If
                azihori1(HorPt) = AzHor(i)
                horihori1(HorPt) = HHor(i)
                HorPt = HorPt + 1
            Next

            ' 0.01745329 is π/180, so from here on AzHor and HHor hold radians, which is what
            ' Hor_To_Azi, ZZ and SunAboveX work with.
            For i = 0 To HorPt - 1
                AzHor(i) = 0.01745329 * azihori1(i)
                HHor(i) = 0.01745329 * horihori1(i)
            Next
            FileClose(hornr)
        Catch ex As Exception
            FileClose(hornr)
            Throw New Exception(ex.Message)
        End Try

        ' Shrinks the arrays to the merged count and then derives everything that depends on the
        ' horizon: rdiso is the integral for the current plane orientation, rriso is its
        ' complement, and rdiso0/RrIso0 are the same pair for a horizontal plane. tasasu_num must
        ' run after the new AzHor/HHor are in place, because its sun test reads them.
        If HorPt > 0 Then
            ' Speichereinteilung der Horizontstützstellen
            ReDim Preserve AzHor(HorPt - 1), HHor(HorPt - 1)

            '*** berechne den Ausblickswinkel, Azimut und Neigung des Fensters
            rdiso = RdZZ_numint()


            rriso = 1 - rdiso

            ' A horizontal plane already gives the reference value, so no second integration is
            ' needed.
            If flazi = 0 And sinflneig = 0 Then
                rdiso0 = rdiso
                RrIso0 = rriso
            Else
                Dim vflazi, vsinflneig, vcosflneig As Single
                vflazi = flazi
                vsinflneig = sinflneig
                vcosflneig = cosflneig

                ' ZZ reads flazi, sinflneig and cosflneig directly. They are set to the horizontal
                ' case for this integration and restored right after it, otherwise later
                ' calculations would run on a horizontal plane.
                flazi = 0 : sinflneig = 0 : cosflneig = 1
                rdiso0 = RdZZ_numint()
                RrIso0 = 1 - rdiso0

                flazi = vflazi
                sinflneig = vsinflneig
                cosflneig = vcosflneig
            End If

            'berechne die Zeiten des Auf- und Untergangs der Sonne
            tasasu_num()

        Else
            ' An empty file leaves no horizon: HorPt is 0 and the arrays are back to 361 zeros.
            ' The tables from the previous horizon stay untouched.
            SHFGT5 = False
            shfgt15 = False
            HorPt = 0
            ReDim AzHor(360), HHor(360)
        End If
        Exit Sub
' Reached through GoTo from the range check. It gives the same reset as an empty file, and
' tasasu_num does not run.
Err_Handler:
        FileClose(hornr)
        SHFGT5 = False
        shfgt15 = False
        HorPt = 0
        ReDim AzHor(360), HHor(360)

    End Sub

    ''' <summary>
    ''' Performs one Richardson step of Romberg integration, filling the rest of row Neu from the
    ''' trapezoid value Neu(0) and the previous row Old. The factor is 4^ki at column ki.
    ''' </summary>
    Private Sub Interpolate()
        Dim ki As Short
        Dim fac As Single

        Try
            fac = 1
            For ki = 1 To Rep
                fac = 4.0 * fac
                ' For ki = 1 this is (4·Neu(0) − Old(0))/3, which is Simpson's rule built from two
                ' trapezoid estimates.
                Neu(ki) = (fac * Neu(ki - 1) - Old(ki - 1)) / (fac - 1.0)
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message & " (Interpolate)")
        End Try

    End Sub

    ''' <summary>
    ''' Interpolates linearly between the points at indices HorNr−2 and HorNr−1. HorNr is the value
    ''' Find_HorAzi returns, so an azimuth before the first point (HorNr ≤ 1) gets an elevation of
    ''' 0.
    ''' </summary>
    Public Function Interpolate_Hor(ByVal HorNr As Short, ByVal AziRad As Single) As Single

        Dim HHor0, HHor1, AzHor0, AzHor1 As Single

        If HorNr > 1 Then
            HHor0 = HHor(HorNr - 2)
            AzHor0 = AzHor(HorNr - 2)

            HHor1 = HHor(HorNr - 1)
            AzHor1 = AzHor(HorNr - 1)

            Interpolate_Hor = HHor0 + (HHor1 - HHor0) / (AzHor1 - AzHor0) * (AziRad - AzHor0)
        Else
            Interpolate_Hor = 0.0
        End If

    End Function

    ''' <summary>
    ''' Integrates ZZ over azimuth from -π to π with Romberg's method and returns the mean value of
    ''' the integrand. Neu and Old are 99 entries long, which limits Rep to 98.
    ''' </summary>
    Public Function RdZZ_numint() As Single

        'numeric integration
        ReDim Old(98), Neu(98)
        Rep = 0
        Nspaces = 1
        Spacing = 2 * System.Math.PI
        ' The first trapezoid has one interval of width 2π, and ZZ(π) stands in for the mean of
        ' its two end values. That is the usual trapezoid start when ZZ(−π) = ZZ(π).
        Sum = ZZ(System.Math.PI)

        Old(0) = Spacing * Sum

        ' Each pass halves the step and extrapolates. The loop stops once two consecutive Romberg
        ' columns differ by at most 6.3e-6, but never before Rep reaches 6, and it stops at Rep 99
        ' regardless.
        Do
            Rep += 1
            Trapezoid()
            Interpolate()
            For i As Short = 0 To Rep
                Old(i) = Neu(i)
            Next
        Loop Until (System.Math.Abs(Neu(Rep - 1) - Neu(Rep)) <= 0.0000063 And Not Rep <= 5) Or (Rep >= 99)

        ' Dividing by 2π turns the integral into an average over azimuth. For example, if ZZ is 1
        ' everywhere the result is 1.
        RdZZ_numint = Neu(Rep) / (2 * System.Math.PI)
        Erase Neu, Old

    End Function

    ''' <summary>
    ''' Samples every minute at its midpoint, t = h + (m + 0.5)/60. Each change of visibility (sun
    ''' above 0 and above the horizon line) stores t in SAU(n, day), and AnzSAu holds the count per
    ''' day. A sun already up in the first minute counts as a rise there, and one still up in the
    ''' last minute as a set at 24. SunAbove and SunShine_min rely on the entries alternating rise
    ''' and set, starting with a rise. SAU holds at most 31 changes per day.
    ''' </summary>
    Public Function tasasu_num()

        Dim mini As Short
        Dim mii, mo As Short
        Dim i As Long

        Dim t As Single
        Dim aufuntag As Boolean
        Dim oben As Boolean
        Dim hoeheinfo As Boolean  'true if horizon points are loaded

        hoeheinfo = False
        ' Room for 31 crossings per day over 366 day indices. The array is reallocated on every
        ' call, so no entries from an earlier horizon survive.
        ReDim SAU(30, 365)

        If HorPt = 0 Then
            hoeheinfo = False
            AzHor(0) = -135 : HHor(0) = 0.0
            AzHor(1) = -45 : HHor(1) = 0.0
            AzHor(2) = 45 : HHor(2) = 0.0
            AzHor(3) = 135 : HHor(3) = 0.0
            HorPt = 4
        Else
            hoeheinfo = True
        End If

        For mo = 0 To 11

            dpm = DaysPerMonth(mo)
            For dofm = 0 To dpm - 1

                ' dofy indexes SAU and AnzSAu; SetDay and SetHour update the sun position globals
                ' hs and Azs that are read below.
                dofy = dofm + tnr(mo + 1, sy(mo + 1))
                Call SetDay(dofy)
                ' Per-day reset: mii counts the crossings stored for the day, i counts the minutes
                ' sampled, and oben holds the state of the previous minute.
                mii = 0 : i = 0 : hi = 0 : oben = False

                Do
                    mini = 0
                    Do

                        ' Minute midpoints in hours; for example hi = 6 and mini = 30 gives 6 +
                        ' 30.5/60 ≈ 6.508.
                        t = hi + (mini + 0.5) / 60

                        Call SetHour(t, False)

                        If hs > 0 Then
                            If SunAboveX(Azs, hs) Then
                                aufuntag = True
                            Else
                                aufuntag = False
                            End If
                        Else
                            aufuntag = False
                        End If

                        If i > 0 Or aufuntag Then
                            If aufuntag <> oben Then
                                SAU(mii, dofy) = t
                                mii += 1
                            End If
                        End If
                        i += 1 : oben = aufuntag
                        mini += 1
                    Loop Until mini > 59

                    hi += 1
                Loop Until hi > 23
                If oben Then SAU(mii, dofy) = 24 : mii += 1
                AnzSAu(dofy) = mii
            Next
        Next

        ' Returns both tables in an Object array. The shared SAU and AnzSAu are filled in either
        ' case.
        tasasu_num = {SAU, AnzSAu}

        If Not hoeheinfo Then
            HorPt = 0
            AzHor(0) = 0.0 : HHor(0) = 0.0
            AzHor(1) = 0.0 : HHor(1) = 0.0
            AzHor(2) = 0.0 : HHor(2) = 0.0
            AzHor(3) = 0.0 : HHor(3) = 0.0
        End If

    End Function

    ''' <summary>
    ''' Refines the trapezoid estimate by adding ZZ at the midpoint of each current interval to Sum,
    ''' then halving Spacing and doubling Nspaces. It depends on RdZZ_numint having initialised the
    ''' shared state and runs once per Rep.
    ''' </summary>
    Private Sub Trapezoid()
        ' Berechnung eines Iterationsschrittes

        Dim k As Short

        Try

            ' First call: Nspaces = 1 and Spacing = 2π give the single midpoint 0. The second call
            ' samples -π/2 and π/2, and so on.
            For k = 1 To Nspaces
                Sum += ZZ((k - 0.5) * Spacing - System.Math.PI)
            Next

            Spacing *= 0.5
            Neu(0) = Spacing * Sum
            Nspaces *= 2

        Catch ex As Exception
            Throw New Exception(ex.Message & " (Trapezoid)")
        End Try

    End Sub

    ''' <summary>
    ''' Integrand at azimuth A for a plane with tilt sine/cosine sinflneig/cosflneig facing flazi.
    ''' AZ is an elevation limit; the result is cosflneig·cos²AZ − sinflneig·(AZ + ½·sin 2AZ)·cos(A
    ''' − flazi).
    ''' </summary>
    Private Function ZZ(ByVal A As Single) As Double

        Dim ff As Single
        Dim AZ As Double

        Try
            ff = System.Math.Cos(A - flazi)
            ' Values of cos(A − flazi) within 1e-4 of zero are set to 0 exactly, so the tilt terms
            ' drop out at those azimuths.
            If System.Math.Abs(ff) < 0.0001 Then ff = 0
            ' Whichever is higher, the terrain horizon or the value AtanS gives for the plane,
            ' sets the lower edge of the integrated sky.
            AZ = System.Math.Max(Hor_To_Azi(A), AtanS(cosflneig, -sinflneig * ff))
            ' maximum von AtanS(cosflneig, -sinflneig * ff) und horizont
            ZZ = (cosflneig * System.Math.Cos(AZ) ^ 2 - sinflneig * (AZ + 0.5 * System.Math.Sin(2 * AZ)) * ff)

        Catch ex As Exception
            Throw New Exception(ex.Message & " (ZZ)")
        End Try

    End Function

    ''' <summary>
    ''' Derives a horizon from a local height grid. It reads a window of up to 600×600 cells around
    ''' the site, removes spikes, casts a ray every degree, smooths the resulting profile, writes it
    ''' as a .hor file and loads it through HoriChoose. If the grid file is missing,
    ''' get_xml_online_file is used instead. maxelmax ends up as the highest smoothed elevation in
    ''' whole degrees.
    ''' </summary>
    Public Sub calc_horizonline()

        Dim Hindrnis(360), Hindrnispos(360) As Integer
        Dim nf As Short

        Try

            maxelmax = 0
            Dim xs, ys, messdistn, posaussch, minxm, maxxm, minyn, maxyn, k, furj, furi, Ndgrad, i, j As Short
            Dim winkel, rmax, Hmx, lon, lat, dtm_1, ddk, dgrad As Single
            Dim filename1 As String = ""

            ' Picks the tile's base latitude: for latitude 47.3, (47.8)/2 = 23.9 gives Int 23, so
            ' the base is 45; for 47.6 it is 47. Single-digit values get a leading zero, so 5
            ' becomes "05".
            Dim latitude1px As Single = 2 * Int((latitude + 0.5) / 2) - 1
            Dim latitude_string As String = CStr(CInt(latitude1px))
            If Len(latitude_string) = 1 Then latitude_string = "0" & latitude_string

            Dim longitude1px As Single = 2 * Int((longitude + 0.5) / 2) - 1
            Dim longitude_string As String = CStr(CInt(longitude1px))
            If Len(longitude_string) = 1 Then longitude_string = "0" & longitude_string

            filename1 = "dtm3" & "_" & latitude_string & "_" & longitude_string
            ' The number of columns shrinks with the cosine of the latitude. For a base of 45,
            ' 3601·cos(46/57.296) ≈ 2501.
            Dim nx1 As Short = CShort(Fix(3601 * System.Math.Cos((latitude1px + 1) / 57.296)))


            Dim nl1(nx1 - 1) As Short
            'read
            If Not System.IO.File.Exists(datadir & filename1 & ".rdm") Then
                'No file with height azimuth data

                Call get_xml_online_file()

                ' The online path writes and loads its own horizon file, so the grid code is
                ' skipped entirely.
                Exit Sub
            End If

            If Not filename1 = "" Then
                lon = longitude : lat = latitude : dtm_1 = altitude

                ' The window extends 300 cells each way from the site and is clipped at the tile's
                ' lower edges. Row 300 of the window (posaussch) is taken as the observer's row.
                messdistn = 300
                posaussch = messdistn

                winkel = 0.017453292     '1 degree in rad

                'Erweiterter Bereich fuer Messdfile
                minxm = Int((lon - longitude1px) * (nx1 / 3)) - messdistn
                maxxm = Int((lon - longitude1px) * (nx1 / 3)) + messdistn
                minyn = Int((lat - latitude1px) * 1200.3) - messdistn
                maxyn = Int((lat - latitude1px) * 1200.3) + messdistn
                If minxm < 0 Then minxm = 0
                If minyn < 0 Then minyn = 0
                If maxxm >= nx1 Then maxxm = nx1
                If maxyn >= 3600 Then maxxm = 3600
                ' The observer's column in the window; below 300 where the window is cut at the
                ' tile's western edge.
                Dim posx As Short = Int((lon - longitude1px) * (nx1 / 3)) - minxm

                ' Holds the window of heights. Element (x, y) is column minxm + x and row minyn +
                ' y of the tile.
                Dim dtm(maxxm - minxm - 1, maxyn - minyn - 1) As Object

                Try

                    nf = FreeFile()

                    ' Each record is one grid row of nx1 16-bit heights, so the record length is
                    ' nx1·2 bytes.
                    FileOpen(nf, datadir & filename1 & ".rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, nx1 * 2)

                    For furj = minyn To maxyn - 1

                        ' Records are numbered from 1, so grid row furj is record furj + 1.
                        If furj > 0 Then
                            FileGet(nf, nl1, furj + 1, False)
                        Else
                            FileGet(nf, nl1, 1, False)
                        End If

                        If furj >= 3600 Then
                            FileGet(nf, nl1, 3600, False)
                        End If

                        For furi = minxm To maxxm - 1
                            If furi < nx1 Then
                                dtm(furi - minxm, furj - minyn) = nl1(furi)
                            Else
                                dtm(furi - minxm, maxyn - furj - 1) = nl1(nx1 - 2)
                            End If
                        Next

                    Next

                    FileClose(nf)

                Catch ex As Exception
                    FileClose(nf)
                    Throw New Exception(ex.Message)

                End Try

                ' Any cell more than 300 higher than both its left and right neighbours is
                ' replaced by their mean; the next loop does the same for neighbours above and
                ' below. Example: 500, 900, 520 becomes 510.
                For furj = minyn + 1 To maxyn - 2
                    For furi = minxm + 1 To maxxm - 2
                        If dtm(furi - minxm, furj - minyn) - dtm(furi - minxm - 1, furj - minyn) > 300 And dtm(furi - minxm, furj - minyn) - dtm(furi - minxm + 1, furj - minyn) > 300 Then
                            dtm(furi - minxm, furj - minyn) = 0.5 * (dtm(furi - minxm - 1, furj - minyn) + dtm(furi - minxm + 1, furj - minyn))
                        End If

                    Next
                Next

                For furi = minxm + 1 To maxxm - 2
                    For furj = minyn + 1 To maxyn - 2
                        If dtm(furi - minxm, furj - minyn) - dtm(furi - minxm, furj - minyn - 1) > 300 And dtm(furi - minxm, furj - minyn) - dtm(furi - minxm, furj - minyn + 1) > 300 Then
                            dtm(furi - minxm, furj - minyn) = 0.5 * (dtm(furi - minxm, furj - minyn - 1) + dtm(furi - minxm, furj - minyn + 1))
                        End If
                    Next
                Next


                ' The observer's height is taken from the grid cell at the site and raised to the
                ' configured altitude if that is higher.
                dtm_1 = dtm(posx, posaussch)

                If altitude > dtm_1 Then dtm_1 = altitude

                Ndgrad = 360
                Hmx = 0

                For i = 0 To Ndgrad - 1

                    dgrad = i * winkel
                    Hmx = 0 : k = 0

                    ' Casts a ray every 1° and keeps the steepest elevation angle in degrees, and
                    ' the step k where it occurs. Hmx starts at 0, so the horizon is never
                    ' negative. Indices past the window use its edge row or column.
                    For j = 1 To posaussch - 1
                        xs = System.Math.Round(j * System.Math.Sin(dgrad) + posx)
                        ys = System.Math.Round(j * System.Math.Cos(dgrad) + posaussch)
                        ' ddk is the distance in cells times 92.6 and serves as the horizontal
                        ' divisor of the height difference in the arctangent. The distance is
                        ' measured before xs is clipped.
                        ddk = 92.6 * System.Math.Sqrt((xs - posx) ^ 2 + (ys - posaussch) ^ 2)
                        If xs < 0 Then xs = 0
                        If xs <= maxxm - minxm - 1 Then
                            If ys <= maxyn - minyn - 1 Then
                                rmax = System.Math.Atan((dtm(xs, ys) - dtm_1) / ddk) / winkel
                            Else
                                rmax = System.Math.Atan((dtm(xs, maxyn - minyn - 1) - dtm_1) / ddk) / winkel
                            End If
                        Else
                            If ys <= maxyn - minyn - 1 Then
                                rmax = System.Math.Atan((dtm(maxxm - minxm - 1, ys) - dtm_1) / ddk) / winkel
                            Else
                                rmax = System.Math.Atan((dtm(maxxm - minxm - 1, maxyn - minyn - 1) - dtm_1) / ddk) / winkel
                            End If
                        End If
                        If rmax > Hmx Then
                            Hmx = rmax
                            k = j
                        End If
                    Next

                    ' Hindrnis stores the rounded elevation in degrees, and Hindrnispos the step k
                    ' at which it occurs; k is 0 if no step rises above the observer.
                    Hindrnis(i) = CInt(System.Math.Round(Hmx))
                    Hindrnispos(i) = k

                Next

                Dim HHor1(360) As Integer
                ' Despiking works on a copy. The passes run for plateaus of width 1, 2, 3, 4, 5
                ' and then back down to 1, with thresholds 2, 3, 4, 5, 6, 5, 4, 3, 2.
                Array.Copy(Hindrnis, HHor1, 361)

                ' A single degree more than 2 above both neighbours takes their mean. For 5, 9, 4
                ' the result is CInt(4.5) = 4, because CInt rounds halves to the even number.
                For i = 1 To Ndgrad - 2
                    If HHor1(i) - HHor1(i - 1) > 2 And HHor1(i) - HHor1(i + 1) > 2 Then HHor1(i) = CInt(0.5 * (HHor1(i - 1) + HHor1(i + 1)))
                Next

                ' For a two-degree plateau rising more than 3 above both outer neighbours, both
                ' degrees take the outer mean. Raising i makes the loop skip the degree it has
                ' just set.
                For i = 1 To Ndgrad - 3
                    If HHor1(i) - HHor1(i - 1) > 3 And HHor1(i + 1) - HHor1(i - 1) > 3 And HHor1(i) - HHor1(i + 2) > 3 And HHor1(i + 1) - HHor1(i + 2) > 3 Then
                        HHor1(i) = CInt(0.5 * (HHor1(i - 1) + HHor1(i + 2)))
                        HHor1(i + 1) = HHor1(i)
                        i = i + 1
                    End If
                Next

                For i = 1 To Ndgrad - 4
                    If HHor1(i) - HHor1(i - 1) > 4 And HHor1(i + 1) - HHor1(i - 1) > 4 And HHor1(i + 1) - HHor1(i + 3) > 4 And HHor1(i + 2) - HHor1(i + 3) > 4 Then
                        HHor1(i) = CInt(0.5 * (HHor1(i - 1) + HHor1(i + 3)))
                        HHor1(i + 1) = HHor1(i)
                        HHor1(i + 2) = HHor1(i)
                        i = i + 2
                    End If
                Next

                For i = 1 To Ndgrad - 4
                    If HHor1(i) - HHor1(i - 1) > 5 And HHor1(i + 1) - HHor1(i - 1) > 5 And HHor1(i + 2) - HHor1(i + 4) > 5 And HHor1(i + 3) - HHor1(i + 4) > 5 Then
                        HHor1(i) = CInt(0.5 * (HHor1(i - 1) + HHor1(i + 4)))
                        HHor1(i + 1) = HHor1(i)
                        HHor1(i + 2) = HHor1(i)
                        HHor1(i + 3) = HHor1(i)
                        i = i + 3
                    End If
                Next

                ' The widest pass: five degrees standing more than 6 above both outer neighbours
                ' are flattened together.
                For i = 1 To Ndgrad - 5
                    If HHor1(i) - HHor1(i - 1) > 6 And HHor1(i + 1) - HHor1(i - 1) > 6 And HHor1(i + 2) - HHor1(i - 1) > 6 And HHor1(i + 2) - HHor1(i + 5) > 6 And HHor1(i + 3) - HHor1(i + 5) > 6 And HHor1(i + 4) - HHor1(i + 5) > 6 Then
                        HHor1(i) = CInt(0.5 * (HHor1(i - 1) + HHor1(i + 5)))
                        HHor1(i + 1) = HHor1(i)
                        HHor1(i + 2) = HHor1(i)
                        HHor1(i + 3) = HHor1(i)
                        HHor1(i + 4) = HHor1(i)
                        i = i + 4
                    End If
                Next

                For i = 1 To Ndgrad - 4
                    If HHor1(i) - HHor1(i - 1) > 5 And HHor1(i + 1) - HHor1(i - 1) > 5 And HHor1(i + 2) - HHor1(i + 4) > 5 And HHor1(i + 3) - HHor1(i + 4) > 5 Then
                        HHor1(i) = CInt(0.5 * (HHor1(i - 1) + HHor1(i + 4)))
                        HHor1(i + 1) = HHor1(i)
                        HHor1(i + 2) = HHor1(i)
                        HHor1(i + 3) = HHor1(i)
                        i = i + 3
                    End If
                Next

                For i = 1 To Ndgrad - 4
                    If HHor1(i) - HHor1(i - 1) > 4 And HHor1(i + 1) - HHor1(i - 1) > 4 And HHor1(i + 1) - HHor1(i + 3) > 4 And HHor1(i + 2) - HHor1(i + 3) > 4 Then
                        HHor1(i) = CInt(0.5 * (HHor1(i - 1) + HHor1(i + 3)))
                        HHor1(i + 1) = HHor1(i)
                        HHor1(i + 2) = HHor1(i)
                        i = i + 2
                    End If
                Next

                For i = 1 To Ndgrad - 3
                    If HHor1(i) - HHor1(i - 1) > 3 And HHor1(i + 1) - HHor1(i - 1) > 3 And HHor1(i) - HHor1(i + 2) > 3 And HHor1(i + 1) - HHor1(i + 2) > 3 Then
                        HHor1(i) = CInt(0.5 * (HHor1(i - 1) + HHor1(i + 2)))
                        HHor1(i + 1) = HHor1(i)
                        i = i + 1
                    End If
                Next

                For i = 1 To Ndgrad - 2
                    If HHor1(i) - HHor1(i - 1) > 2 And HHor1(i) - HHor1(i + 1) > 2 Then HHor1(i) = CInt(0.5 * (HHor1(i - 1) + HHor1(i + 1)))
                Next

                ' The despiked profile is copied back, so the averages below read these values and
                ' not the ones being written into HHor1.
                For i = 0 To Ndgrad - 1
                    Hindrnis(i) = HHor1(i)
                Next

                ' The moving-average width depends on how close the obstacle is: step 1 uses 11
                ' degrees, 2 uses 9, 3–4 use 7, 5–8 use 5 and 9–12 use 3. Steps above 12 keep
                ' their value. Near-range obstacles span more azimuth, which is why they get wider
                ' windows.
                For i = 1 To Ndgrad - 2
                    If i > 5 And i < Ndgrad - 6 Then
                        If Hindrnispos(i) = 1 Then HHor1(i) = CInt((Hindrnis(i - 5) + Hindrnis(i - 4) + Hindrnis(i - 3) + Hindrnis(i - 2) + Hindrnis(i - 1) + Hindrnis(i) + Hindrnis(i + 1) + Hindrnis(i + 2) + Hindrnis(i + 3) + Hindrnis(i + 4) + Hindrnis(i + 5)) / 11)
                        If Hindrnispos(i) > 1 And Hindrnispos(i) <= 2 Then HHor1(i) = CInt((Hindrnis(i - 4) + Hindrnis(i - 3) + Hindrnis(i - 2) + Hindrnis(i - 1) + Hindrnis(i) + Hindrnis(i + 1) + Hindrnis(i + 2) + Hindrnis(i + 3) + Hindrnis(i + 4)) / 9)
                        If Hindrnispos(i) <= 4 And Hindrnispos(i) > 2 Then HHor1(i) = CInt((Hindrnis(i - 3) + Hindrnis(i - 2) + Hindrnis(i - 1) + Hindrnis(i) + Hindrnis(i + 1) + Hindrnis(i + 2) + Hindrnis(i + 3)) / 7)
                        If Hindrnispos(i) <= 8 And Hindrnispos(i) > 4 Then HHor1(i) = CInt((Hindrnis(i - 2) + Hindrnis(i - 1) + Hindrnis(i) + Hindrnis(i + 1) + Hindrnis(i + 2)) / 5)
                        If Hindrnispos(i) <= 12 And Hindrnispos(i) > 8 Then HHor1(i) = CInt((Hindrnis(i - 1) + Hindrnis(i) + Hindrnis(i + 1)) / 3)
                    Else
                        ' Within 5° of either end the wide windows would index outside the array,
                        ' so only a 3-point mean is used, and only for steps below 9, including 0.
                        If Hindrnispos(i) < 9 Then HHor1(i) = CInt((Hindrnis(i - 1) + Hindrnis(i) + Hindrnis(i + 1)) / 3)
                    End If
                Next

                For i = 0 To Ndgrad - 1
                    Hindrnis(i) = HHor1(i)
                    If Hindrnis(i) > maxelmax Then maxelmax = Hindrnis(i)
                Next

                Erase HHor1

                ' A horizon whose highest point is 2° or lower is written as a flat zero line
                ' instead of the computed profile.
                If maxelmax > 2 Then

                    Try

                        nf = FreeFile()
                        FileOpen(nf, outputdir & "dtmh_" & Format(latitude, "0.000") & "_" & Format(longitude, "0.000") & ".hor", OpenMode.Output)
                        For i = 0 To Ndgrad - 1
                            If i > 0 And i < Ndgrad - 1 Then
                                ' Interior degrees whose two neighbours have the same value are
                                ' left out, since HoriChoose's interpolation rebuilds them. For
                                ' example, 3, 3, 3 keeps only the outer two.
                                If Not (Hindrnis(i - 1) = Hindrnis(i) And Hindrnis(i) = Hindrnis(i + 1)) Then PrintLine(nf, i - 180, Hindrnis(i))
                            Else
                                PrintLine(nf, i - 180, Hindrnis(i))
                            End If
                        Next
                        ' Azimuth 180 is the same direction as -180, so it repeats the first value
                        ' and closes the loop. Since both series count from -180 upward,
                        ' HoriChoose reads the points in ascending order.
                        PrintLine(nf, " 180", Hindrnis(0))
                        FileClose(nf)

                    Catch ex As Exception
                        FileClose(nf)
                        Throw New Exception(ex.Message)

                    End Try

                    Call HoriChoose(outputdir & "dtmh_" & Format(latitude, "0.000") & "_" & Format(longitude, "0.000") & ".hor")

                Else

                    'initialise horizonline data exactly = 0.00

                    Try

                        nf = FreeFile()
                        FileOpen(nf, outputdir & "dtmh_" & Format(latitude, "0.000") & "_" & Format(longitude, "0.000") & ".hor", OpenMode.Output)
                        ' The flat horizon has points at -180, -120, ..., 120, plus the 180 line
                        ' below it.
                        For i = 0 To 5
                            PrintLine(nf, i * 60 - 180, "0")
                        Next
                        PrintLine(nf, " 180", "0")
                        FileClose(nf)

                    Catch ex As Exception
                        FileClose(nf)
                        Throw New Exception(ex.Message)

                    End Try

                    Call HoriChoose(outputdir & "dtmh_" & Format(latitude, "0.000") & "_" & Format(longitude, "0.000") & ".hor")

                End If

            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Splits the hour around MidHr into sub-intervals at the crossings in SAU that fall strictly
    ''' inside it, and returns the number of sub-intervals. It returns 0 if the day has no crossings
    ''' at all. Example: MidHr 7.5 with SAU = {6.2, 7.3, 8.6, 19.1} gives CrossHr = 7.0, 7.3, 8.0
    ''' and returns 2.
    ''' </summary>
    Public Function CrossHori(ByVal MidHr As Single, ByVal jouranee As Short) As Integer

        Dim hr1 As Single = MidHr - 0.5
        Dim hr2 As Single = MidHr + 0.5
        Dim n As Short = 0
        Dim k As Short

        CrossHr(0) = hr1
        If AnzSAu(jouranee) > 0 Then
            For k = 0 To AnzSAu(jouranee) - 1
                If SAU(k, jouranee) > hr1 And SAU(k, jouranee) < hr2 Then
                    n += 1
                    CrossHr(n) = SAU(k, jouranee)
                End If
            Next
            n += 1
            CrossHr(n) = hr2
        Else
            Return 0
        End If

        Return n

    End Function

    ''' <summary>
    ''' Counts the crossings earlier than heur. An odd count means the last crossing was a rise, and
    ''' the function returns -1 (VB True); otherwise it returns 0. Example with SAU = {6.2, 19.1}:
    ''' heur 12 counts 1 and gives -1, heur 20 counts 2 and gives 0.
    ''' </summary>
    Public Function SunAbove(ByVal heur As Object, ByVal jour As Object) As Integer

        If AnzSAu(jour) = 0 Then
            Return 0
        Else
            Dim k As Short = 0
            ' This relies on the day's entries being in ascending time order, which tasasu_num
            ' produces because it writes them minute by minute.
            Do While heur > SAU(k, jour) And k <= AnzSAu(jour) - 1
                k += 1
            Loop
            k += 1
            If k Mod 2 = 0 Then
                Return -1
            Else
                Return 0
            End If
        End If

    End Function

    ''' <summary>
    ''' True only if the elevation is strictly above the interpolated horizon at that azimuth, so a
    ''' sun exactly on the horizon line counts as hidden.
    ''' </summary>
    Public Function SunAboveX(ByVal azimutx As Object, ByVal elevx As Object) As Boolean

        Dim hor As Single = Hor_To_Azi(azimutx)

        If elevx > hor Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the fraction of the hour around MidStd during which the sun is above the horizon.
    ''' With no crossing inside the hour (n = 1), the state at MidStd decides 1 or 0. Otherwise each
    ''' sub-interval counts if its midpoint is sunny. Example from CrossHori: 7.0–7.3 has midpoint
    ''' 7.15 after one crossing, so it is sunny and adds 0.3; 7.3–8.0 is not, so the result is 0.3.
    ''' </summary>
    Public Function SunShine(ByVal MidStd As Object, ByVal tagja As Object) As Single

        Dim n, above As Short
        Dim fraction As Single = 0

        n = CrossHori(MidStd, tagja)
        If n = 0 Then
            Return 0
        ElseIf n = 1 Then
            If SunAbove(MidStd, tagja) <> 0 Then
                Return 1
            Else
                Return 0
            End If
        Else
            Dim k As Short
            Dim dt As Single
            For k = 1 To n
                dt = CrossHr(k) - CrossHr(k - 1)
                above = SunAbove(CrossHr(k - 1) + dt / 2, tagja)
                If above <> 0 Then fraction += dt
            Next
            ' Caps the sum at 1.
            If fraction > 1.0 Then fraction = 1
            Return fraction
        End If

    End Function

    ''' <summary>
    ''' Returns 1 if time lies strictly between a rise and the following set, checking the pairs
    ''' (0,1), (2,3), ... up to the twelfth pair. A time that falls exactly on a crossing gives 0.
    ''' Example: with SAU = {6.2, 7.3, 8.6, 19.1}, 9.0 falls in the second pair and returns 1.
    ''' </summary>
    Public Function SunShine_min(ByVal time As Single, ByVal tagja As Short) As Single

        Dim shine As Single = 0

        If AnzSAu(tagja) > 0 Then
            For i As Short = 2 To 24 Step 2
                If AnzSAu(tagja) >= i Then
                    If time > SAU(i - 2, tagja) And time < SAU(i - 1, tagja) Then
                        shine = 1
                        Exit For
                    End If
                End If
            Next
        End If

        Return shine

    End Function

    ''' <summary>
    ''' Requests a horizon profile from the configured web service for the site's coordinates and
    ''' reads the coverage flag and the azimuth/elevation values from the XML reply. Only when
    ''' coverage is "yes" does it write a .hor file and load it through HoriChoose; otherwise the
    ''' current horizon stays as it is.
    ''' </summary>
    Public Sub get_xml_online_file()

        Dim i, i1, j, f As Short
        Dim altitude1(360), azimut1(360) As Short

        Dim url As String = horizon_service_url & "?key=YOUR_API_KEY&source=turbidity&service=meteonorm&action=legacyhorizon&lat=" & KoTrm(latitude, 3) & "&lon=" & KoTrm(longitude, 3)

        ' Starts as "no", so a reply with no "coverage" element writes nothing.
        coverage_yn = "no"

        'read elevations from xml-file
        Dim reader As New System.Xml.XmlTextReader(url)
        reader.WhitespaceHandling = System.Xml.WhitespaceHandling.Significant
        reader.DtdProcessing = System.Xml.DtdProcessing.Prohibit
        Try
            Do While reader.Read()
                If reader.Name = "coverage" Then coverage_yn = reader.ReadString()
                If reader.Name = "value_azimuth" Then
                    Dim azimutText As String = reader.ReadString()
                    ' At most 361 values of each kind are kept; any further values are read and
                    ' then dropped.
                    If i1 < azimut1.Length Then
                        azimut1(i1) = CInt(Val(azimutText))
                        i1 += 1
                    End If
                End If
                If reader.Name = "value_elevation" Then
                    Dim elevationText As String = reader.ReadString()
                    If i < altitude1.Length Then
                        altitude1(i) = CInt(Val(elevationText))
                        i += 1
                    End If
                End If
            Loop
        Finally
            reader.Close()
        End Try
        ' The number of elevations read decides the outcome: more than 3 gives the received
        ' profile, 3 or fewer (with coverage) gives a flat zero horizon.
        j = i

        'save heigth and azimut
        If j > 3 And coverage_yn = "yes" Then
            Try
                f = FreeFile()
                FileOpen(f, outputdir & "dtmh_" & Format(latitude, "0.000") & "_" & Format(longitude, "0.000") & ".hor", OpenMode.Output)
                For i = 0 To j - 1
                    PrintLine(f, azimut1(i), altitude1(i))
                Next
                ' If the received list stops before 180, the first elevation is repeated at 180 to
                ' close the horizon.
                If azimut1(i - 1) < 180 Then PrintLine(f, " 180", altitude1(0))
                FileClose(f)

                Call HoriChoose(outputdir & "dtmh_" & Format(latitude, "0.000") & "_" & Format(longitude, "0.000") & ".hor")
            Catch ex As Exception
                FileClose(f)
                Throw New Exception(ex.Message)
            End Try
        End If

        If j <= 3 And coverage_yn = "yes" Then
            Try
                f = FreeFile()
                FileOpen(f, outputdir & "dtmh_" & Format(latitude, "0.000") & "_" & Format(longitude, "0.000") & ".hor", OpenMode.Output)
                For i = 0 To 5
                    PrintLine(f, i * 60 - 180, "0")
                Next
                PrintLine(f, " 180", "0")
                FileClose(f)
            Catch ex As Exception
                FileClose(f)
                Throw New Exception(ex.Message)
            End Try

            Call HoriChoose(outputdir & "dtmh_" & Format(latitude, "0.000") & "_" & Format(longitude, "0.000") & ".hor")
        End If

    End Sub

End Module
