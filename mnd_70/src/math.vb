' Collects numeric helpers shared across the program. These are elevation and region lookups that
' read fixed-length records of Int16 values from grid files in a data directory, conversions
' between degree formats and between geographic and planar coordinates, unit conversions with
' matching string formatters, name cleaning, a normal random draw and monthly wind-direction
' shares. Apart from AltitudeX's tile branch, each grid reader takes a FreeFile number, turns the
' coordinates into a row and column, reads one row and closes the file on success and on error.
' Most converters pass -999 through unchanged as a missing-value marker. GeoKoord2, chkoord2,
' UniPX and winddir_proportion work on program-wide variables, which must be set before the call.
Imports System.IO
Imports System.Math
Module math_functions
    ''' <summary>
    ''' Tries three sources in turn: a per-tile binary file named after the point's 2-degree cell,
    ''' then Turbidity.Get_altitude_srtm when checkOnline is set, then the global topo_8d.rdm grid.
    ''' A result below -998 from the second step counts as missing and leads to the third. Errors in
    ''' the global read are rethrown as a plain Exception that carries only the message. datadirX is
    ''' joined to file names directly, so it must end with a path separator.
    ''' </summary>
    Public Function AltitudeX(ByVal datadirX As String, ByVal latitude As Single, ByVal longitude As Single, Optional ByVal checkOnline As Boolean = True) As Int16
        Dim i, j, k As Int16
        Dim hrow(4320) As Int16
        Dim latstr, lonstr As String
        Dim lon0 As Single
        ' Snaps the latitude to an odd tile origin. For 47.3, 47.8 / 2 = 23.9, Int gives 23 and
        ' lat0 = 45; every latitude from 45.5 up to just below 47.5 maps to 45.
        Dim lat0 As Single = 2 * Int((latitude + 0.5) / 2) - 1
        latstr = CStr(CInt(lat0))
        ' Pads one-digit values to two, so 5 becomes "05". Negative origins such as -1 already
        ' have two characters and are left as they are.
        If Len(latstr) = 1 Then latstr = "0" + latstr
        ' Uses the same odd-origin snapping as for latitude: longitude 7.4 gives 7.9 / 2 = 3.95,
        ' then 3, then lon0 = 5, so the point 47.3 / 7.4 reads tile dtm3_45_05.
        lon0 = 2 * Int((longitude + 0.5) / 2) - 1
        lonstr = CStr(CInt(lon0))
        If Len(lonstr) = 1 Then lonstr = "0" + lonstr
        Dim xcol, yrow As Single
        Dim tilename As String = "dtm3_" + latstr + "_" + lonstr
        Dim tilepath As String = datadirX + tilename + ".rdm"
        ' Row length shrinks with the cosine of lat0 + 1 (57.296 converts degrees to radians). For
        ' lat0 = 45, cos(46°) ≈ 0.6947 gives Fix(3601 × 0.6947) = 2501 samples per row.
        Dim rowlen As Int16 = Fix(3601 * Cos((lat0 + 1) / 57.296))
        If File.Exists(tilepath) Then
            ' Using disposes the reader and its stream even if Seek or ReadInt16 throws; such
            ' exceptions go straight to the caller.
            Using reader As New BinaryReader(File.OpenRead(tilepath))
                ' The column advances rowlen / 3 samples per degree of longitude and the row
                ' 1200.3 per degree of latitude, both counted from the tile origin. With 47.3 /
                ' 7.4 and rowlen 2501: xcol = Int(2.4 × 833.67) = 2000 and yrow = Int(2.3 ×
                ' 1200.3) = 2760.
                xcol = Int((longitude - lon0) * (rowlen / 3))
                yrow = Int((latitude - lat0) * 1200.3)
                ' Samples are 2-byte values stored row after row, so the example reads at byte
                ' (2760 × 2501 + 2000) × 2 = 13809520.
                reader.BaseStream.Seek((yrow * rowlen + xcol) * 2, SeekOrigin.Begin)
                AltitudeX = reader.ReadInt16()
            End Using
        Else
            If checkOnline Then
                AltitudeX = Turbidity.Get_altitude_srtm(latitude, longitude)
            Else
                AltitudeX = -999
            End If
            ' The -999 from either source (online check off, or an online result below -998) falls
            ' through to the coarse global grid.
            If AltitudeX < -998 Then
                Try
                    j = FreeFile()
                    ' Each 8640-byte record is one row of 4320 Int16 values spanning 360° at 12
                    ' cells per degree.
                    FileOpen(j, datadirX + "topo_8d.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 8640)
                    If longitude >= -180 And longitude <= 180 And latitude >= -90 And latitude <= 90 Then
                        ' Counts twelfths of a degree east of 0°; negative longitudes wrap, so
                        ' -8.5 gives -102 + 4320 = 4218.
                        i = Int(longitude * 12)
                        ' Rows are 1-based from latitude 90 downward: latitude 47 gives Int(43 ×
                        ' 12) + 1 = 517. Latitude -90 would give 2161 and is clamped to 2159.
                        k = Int((90 - latitude) * 12) + 1
                        If k > 2159 Then k = 2159
                        If i < 0 Then i = i + 4320
                        If i > 4319 Then i = i - 4320
                        FileGet(j, hrow, k)
                        AltitudeX = hrow(i)
                        ' Negative grid values are returned as 0.
                        If AltitudeX < 0 Then AltitudeX = 0
                    Else
                        ' Coordinates outside ±180 / ±90 give 0 here, not -999.
                        AltitudeX = 0
                    End If
                    FileClose(j)
                Catch ex As Exception
                    FileClose(j)
                    Throw New Exception(ex.Message)
                End Try
            End If
        End If
    End Function
    ''' <summary>
    ''' Reads a half-degree global grid with 720 values per 1440-byte record and rows counted from
    ''' the south. For Lat 47, Lon 8, the column is j = Int(188 × 2) + 1 = 377 and the row is k =
    ''' Int(137 × 2) + 1 = 275. The result is hrow(376), because j is 1-based while the array is
    ''' 0-based.
    ''' </summary>
    Public Function AltitudeX_mr(ByVal Lat As Single, ByVal Lon As Single, ByVal datadir As String) As Single
        Dim i, j, k As Int16
        Dim hrow(719) As Int16
        i = FreeFile()
        Try
            FileOpen(i, datadir + "topo_30.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 1440)
            j = Int((180 + Lon) * 2) + 1
            k = Int((90 + Lat) * 2) + 1
            ' Wraps the column so that longitudes just past ±180 land on the opposite edge.
            If j < 1 Then j = j + 720
            If j > 720 Then j = j - 720
            If k > 360 Then k = 360
            FileGet(i, hrow, 180)
            FileGet(i, hrow, k)
            FileClose(i)
        Catch ex As Exception
            FileClose(i)
            Throw New Exception(ex.Message)
        End Try
        Return hrow(j - 1)
    End Function
    ''' <summary>
    ''' Regional grid with 52 cells per degree; columns start at 11° W and rows count from the
    ''' north, reaching 1422 near latitude 33. For lat 47, lon 8: k = Int(19 × 52) = 988 and l =
    ''' 1422 − Int(14 × 52) + 1 = 695. Points outside columns 1–2026 or rows 1–1421 return -999
    ''' before any row is read.
    ''' </summary>
    Public Function Altitude_europe_2km(ByVal lat As Single, ByVal lon As Single, ByVal datadir As String) As Single
        Dim i, j, k, l As Int16
        Dim hrow(2027) As Int16
        i = FreeFile()
        Try
            FileOpen(i, datadir + "europe_2km_v2.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 4056)
            k = Int((lon + 11.0) * 52)
            l = 1422 - Int((lat - 33.0) * 52) + 1
            If k < 1 Or k > 2026 Or l < 1 Or l > 1421 Then
                Altitude_europe_2km = -999
                FileClose(i)
                Exit Function
            End If
            FileGet(i, hrow, l)
            FileClose(i)
        Catch ex As Exception
            FileClose(i)
            Throw New Exception(ex.Message)
        End Try
        ' k serves directly as a 0-based index, so element 0 of the row is never read; negative
        ' values come back as 0.
        j = hrow(k)
        If j < 0 Then j = 0
        Altitude_europe_2km = j
    End Function
    ''' <summary>
    ''' Reads a global eighth-degree grid with 2880 values per 5760-byte row and rows counted from
    ''' the north. For Lat 47, Lon 8: j = Int(188 × 8) + 1 = 1505 and k = 1440 − Int(137 × 8) = 344,
    ''' and the function returns hrow(1504). Unlike the regional reader, raw values, negatives
    ''' included, are returned.
    ''' </summary>
    Public Function AltitudeX_0125(ByVal Lat As Single, ByVal Lon As Single, ByVal datadir As String) As Single
        Dim i, j, k As Int16
        Dim hrow(2879) As Int16
        i = FreeFile()
        Try
            FileOpen(i, datadir + "world_0125g.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 5760)
            j = Int((180 + Lon) * 8) + 1
            k = 1440 - Int((90 + Lat) * 8)
            If j < 1 Then j = j + 2880
            If j > 2880 Then j = j - 2880
            If k > 1440 Then k = 1440
            FileGet(i, hrow, k)
            FileClose(i)
        Catch ex As Exception
            FileClose(i)
            Throw New Exception(ex.Message)
        End Try
        Return hrow(j - 1)
    End Function
    ''' <summary>
    ''' Follows the VB convention of -1 for true: it returns -1 when X lies in 5.55–11 and Y in 45
    ''' up to but not including 48, and 0 otherwise. The ByRef arguments are not changed.
    ''' </summary>
    Public Function NearCH(ByRef X As Single, ByRef Y As Single) As Int16
        NearCH = -1
        If X > 11 Or X < 5.55 Or Y < 45 Or Y >= 48 Then NearCH = 0
    End Function
    ''' <summary>
    ''' Reads a region code from a grid of 12 cells per degree. Columns start at longitude -31.2716;
    ''' rows count downward from 651 at latitude 27.6374. For lat 47, lon 8: l = 651 − Fix(232.35) =
    ''' 419 and k = Fix(471.26) = 471. Out-of-bounds points and any read error return -999 instead
    ''' of throwing.
    ''' </summary>
    Public Function nation_europe(ByVal latx As Single, ByVal lonx As Single, ByVal datadirX As String) As Int16
        Dim j As Int16
        nation_europe = 1
        Dim rowdata(1200) As Int16
        Try
            j = FreeFile()
            FileOpen(j, datadirX + "nations_europe.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 2400)
            Dim k As Int16
            Dim l As Int16 = 651 - Fix(12 * (latx - 27.6374))
            k = Fix(12 * (lonx + 31.2716))
            If k < 1 Or k > 1198 Or l < 1 Or l > 649 Then
                nation_europe = -999
                FileClose(j)
                Exit Function
            End If
            FileGet(j, rowdata, l)
            nation_europe = rowdata(k)
            ' A negative cell counts as having no code. The search then tries the right and left
            ' neighbours in the same row, then the same column in row l + 1 and finally in row l −
            ' 1, and returns the last value read even if it is still negative. The bounds check
            ' keeps k ± 1 inside the 1201-element buffer.
            If nation_europe < 0 Then
                nation_europe = rowdata(k + 1)
                If nation_europe < 0 Then
                    nation_europe = rowdata(k - 1)
                    If nation_europe < 0 Then
                        FileGet(j, rowdata, l + 1)
                        nation_europe = rowdata(k)
                        If nation_europe < 0 Then
                            FileGet(j, rowdata, l - 1)
                            nation_europe = rowdata(k)
                        End If
                    End If
                End If
            End If
            FileClose(j)
        Catch ex As Exception
            nation_europe = -999
            FileClose(j)
        End Try
    End Function
    ''' <summary>
    ''' The parameters are untyped, so X and Y arrive as Object and are compared numerically. Inside
    ''' the rectangle X 480–840, Y 75–300, the point falls into a 5-unit cell of a 72 × 45 raster.
    ''' The result is -1 unless that cell holds 0, and it is 0 outside the rectangle.
    ''' </summary>
    Public Function InOutCH(ByVal X, ByVal Y, ByVal datadirX) As Integer
        Dim i, j, k, l As Int16
        Dim rowdata(71) As Int16
        InOutCH = -1
        If X < 480 Or X >= 840 Or Y < 75 Or Y >= 300 Then
            InOutCH = 0
        Else
            ' Rows are stored from the top: Y just below 300 lands in row 0 and Y = 75 in row 44.
            ' X 600, Y 200 give i = 45 − 25 − 1 = 19 (record 20) and j = 24.
            i = 45 - Int((Y - 75) / 5) - 1
            j = Int((X - 480) / 5)
            If i >= 0 And i <= 44 Then
                k = FreeFile()
                Try
                    FileOpen(k, datadirX & "SRegRast.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 144)
                    FileGet(k, rowdata, i + 1)
                    l = rowdata(j)
                    If l = 0 Then InOutCH = 0
                    FileClose(k)
                Catch ex As Exception
                    FileClose(k)
                    Throw New Exception(ex.Message)
                End Try
            Else
                InOutCH = 0
            End If
        End If
    End Function
    ''' <summary>
    ''' Converts the shared latitude and longitude in degrees to planar values in LaKoY and LaKoX.
    ''' Each angle becomes arc-seconds minus a reference, divided by 10000; these offsets feed a
    ''' polynomial whose result is divided by 1000. When latitude × 3600 = 169028.66 and longitude ×
    ''' 3600 = 26782.5, both offsets are 0, giving LaKoY = 200.14707 and LaKoX = 600.07237.
    ''' </summary>
    Friend Sub GeoKoord2()
        Dim daux As Double
        Dim maux As Double
        daux = (latitude * 3600 - 169028.66) / 10000
        maux = (longitude * 3600 - 26782.5) / 10000
        LaKoY = 200147.07 + 308807.95 * daux + 3745.25 * (maux ^ 2) + 76.63 * (daux ^ 2) - 194.56 * (maux ^ 2) * daux + 119.79 * (daux ^ 3)
        LaKoY = LaKoY / 1000
        LaKoX = 600072.37 + 211455.93 * maux - 10938.51 * maux * daux - 0.36 * maux * (daux ^ 2) - 44.54 * (maux ^ 3)
        LaKoX = LaKoX / 1000
    End Sub
    ''' <summary>
    ''' A value at or below -998 counts as missing and prints as an integer. Index 1 converts with
    ''' Unitkwhd (× 0.024) to two decimals, so 150 gives "3.60"; every other index prints the value
    ''' rounded to an integer.
    ''' </summary>
    Public Function UniRax(ByVal X As Single, ByVal stramonindexX As Int16) As String
        'Ausgabe Niederschlag
        If X > -998 Then
            Select Case stramonindexX
                Case 1 'kWh/qm
                    UniRax = Format(Unitkwhd(X), "0.00")
                Case 2
                    UniRax = Format(X, "0")
                Case Else
                    UniRax = Format(X, "0")
            End Select
        Else
            UniRax = Format(X, "0")
        End If
     End Function
    ''' <summary>
    ''' Index 1 multiplies by 1000 × 0.024 = 24, so 5 gives "120.0"; other indices keep two
    ''' decimals.
    ''' </summary>
    Public Function UniRax2(ByVal X As Single, ByVal stramonindexX As Int16) As String
        'Ausgabe Niederschlagssumme
        If X > -998 Then
            Select Case stramonindexX
                Case 1 'kWh/qm
                    UniRax2 = Format(1000 * Unitkwhd(X), "0.0")
                Case 2
                    UniRax2 = Format(X, "0.00")
                Case Else
                    UniRax2 = Format(X, "0.00")
            End Select
        Else
            UniRax2 = Format(X, "0.00")
        End If

    End Function
    ''' <summary>
    ''' Works like UniRax2, but index 1 prints two decimals (5 gives "120.00") and the other indices
    ''' print three.
    ''' </summary>
    Public Function UniRax3(ByVal X As Single, ByVal stramonindexX As Int16) As String
        'Ausgabe Sonnenscheindauer
        If X > -998 Then
            Select Case stramonindexX
                Case 1 'kWh/qm
                    UniRax3 = Format(1000 * Unitkwhd(X), "0.00")
                Case 2
                    UniRax3 = Format(X, "0.000")
                Case Else
                    UniRax3 = Format(X, "0.000")
            End Select
        Else
            UniRax3 = Format(X, "0.000")
        End If

    End Function
    ''' <summary>
    ''' X is untyped. Exactly -999 passes through as the missing marker; any other value is scaled
    ''' by 0.024, which the comment in UnitkWh writes as 0.0864 / 3.6.
    ''' </summary>
    Public Function Unitkwhd(ByVal X) As Single
        If X <> -999 Then Unitkwhd = 0.024 * X Else Unitkwhd = X
    End Function
    ''' <summary>
    ''' Applies the Box–Muller transform: two uniform draws from Rnd give r = √(−2 ln u) and return
    ''' r·cos(2πv), a standard normal sample.
    ''' </summary>
    Friend Function Gauss() As Single
        Dim VorChk As Int16
        Dim uu As Double
        Dim vv As Double
        Dim r As Double
        VorChk = -1
        uu = 0
        vv = 0
        r = 0
        If VorChk <> 0 Then
            uu = Rnd()
            vv = Rnd()
            ' Rnd can return 0; raising u to 0.001 avoids Log(0) and gives r ≈ 3.717 in that case.
            If uu <= 0 Then uu = 0.001
            r = Sqrt(-2 * Log(uu))
            Gauss = r * Cos(2 * PI * vv)
            VorChk = 0
        Else
            Gauss = r * Sin(2 * PI * vv)
            VorChk = -1
        End If
    End Function
    ''' <summary>
    ''' Interpolates linearly in a 30-entry table stepped by 0.1 from X = 1.0. For X = 1.25, (X − 1)
    ''' × 10 = 2.5 gives gwx = 2 and wfrac = 0.5, so the result is 0.5 × 1.063 + 0.5 × 1.083 =
    ''' 1.073. For X below 1, or from 3.9 upward, the table is not used and 1 / factor(1 / X) is
    ''' returned.
    ''' </summary>
    Friend Function gamma_k(ByVal X) As Single
        Dim values(29) As Single
        Dim wert1 As Single
        Dim wert2 As Single
        Dim wfrac As Single
        Dim gwx As Int16
        values(0) = 1.0
        values(1) = 1.036
        values(2) = 1.063
        values(3) = 1.083
        values(4) = 1.097
        values(5) = 1.108
        values(6) = 1.115
        values(7) = 1.121
        values(8) = 1.124
        values(9) = 1.127
        values(10) = 1.128
        values(11) = 1.129
        values(12) = 1.129
        values(13) = 1.129
        values(14) = 1.128
        values(15) = 1.127
        values(16) = 1.126
        values(17) = 1.125
        values(18) = 1.123
        values(19) = 1.121
        values(20) = 1.12
        values(21) = 1.118
        values(22) = 1.117
        values(23) = 1.115
        values(24) = 1.113
        values(25) = 1.111
        values(26) = 1.11
        values(27) = 1.108
        values(28) = 1.106
        values(29) = 1.105

        wfrac = ((X - 1) * 10) - Int((X - 1) * 10)
        gwx = Int((X - 1) * 10)

        If gwx < 0 Or gwx > 28 Then
            gamma_k = 1 / factor(1 / X)
        Else
            wert1 = values(gwx)
            wert2 = values(gwx + 1)
            gamma_k = (1 - wfrac) * wert1 + wfrac * wert2
        End If
    End Function
    ''' <summary>
    ''' Stirling-style approximation of x!: √(2πx)·xˣ·e^(−x + 0.9/(12x)), where the usual 1/(12x)
    ''' correction is scaled by 0.9.
    ''' </summary>
    Public Function factor(ByVal X) As Single
        factor = (Sqrt(2 * PI * X) * (X ^ X) * Exp(-X + 0.9 / (12 * X)))
    End Function
    ''' <summary>
    ''' Full-circle arctangent of Y / X. X = 0 gives ±π/2 by the sign of Y, or 0 when both are 0; Y
    ''' = 0 gives 0 or π. Otherwise Atan is shifted by π in the left half-plane: X = −1, Y = −1
    ''' gives π/4 − π = −3π/4, and X = −1, Y = 1 gives −π/4 + π = 3π/4.
    ''' </summary>
    Public Function AtanS(ByVal X As Single, ByVal Y As Single) As Single
        If X = 0 Then
            AtanS = Sign(Y) * (PI / 2) * Ord(Y <> 0)
        ElseIf Y = 0 Then
            AtanS = PI * Ord(X < 0)
        Else
            AtanS = Atan(Y / X) - PI * Ord(X < 0 And Y < 0) + PI * Ord(X < 0 And Y > 0)
        End If
    End Function
    ''' <summary>
    ''' Maps a Boolean to 1 or 0. This is needed because VB's True converts to -1, which would flip
    ''' the shifts in AtanS.
    ''' </summary>
    Public Function Ord(ByVal Bool) As Int32
        If Bool Then
            Ord = 1
        Else
            Ord = 0
        End If
    End Function
    ''' <summary>
    ''' Takes input in degrees.minutes form and reads the fraction as minutes divided by 0.6: 47.30
    ''' becomes 47.5°, which is 0.82903 rad.
    ''' </summary>
    Public Function DegToRad(ByVal A As Single) As Single
        DegToRad = 0.01745329 * (((A - Fix(A)) / 0.6) + Fix(A))
    End Function
    ''' <summary>
    ''' Builds a short key from a name. It keeps the first 8 characters, removes spaces, dots,
    ''' apostrophes and parentheses, maps the listed lowercase accented vowels to plain ones and
    ''' returns 4 characters: "Ab. Cdefgh" becomes "Ab. Cdef", then "AbCdef", then "AbCd". Because
    ''' truncation comes first, characters after position 8 never count.
    ''' </summary>
    Public Function FileString(ByVal String1 As String) As String
        Dim z As Int16
        Dim k1, k2 As String
        k1 = Trim$(Left$(String1, 8))
        z = InStr(k1, " ")
        Do While z > 0
            k2 = Left$(k1, z - 1) + Right$(k1, Len(k1) - z)
            k1 = k2
            z = InStr(k1, " ")
        Loop
        z = InStr(k1, ".")
        Do While z > 0
            k2 = Left$(k1, z - 1) + Right$(k1, Len(k1) - z)
            k1 = k2
            z = InStr(k1, ".")
        Loop
        z = InStr(k1, "'")
        Do While z > 0
            k2 = Left$(k1, z - 1) + Right$(k1, Len(k1) - z)
            k1 = k2
            z = InStr(k1, "'")
        Loop
        z = InStr(k1, "(")
        Do While z > 0
            k2 = Left$(k1, z - 1) + Right$(k1, Len(k1) - z)
            k1 = k2
            z = InStr(k1, "(")
        Loop
        z = InStr(k1, ")")
        Do While z > 0
            k2 = Left$(k1, z - 1) + Right$(k1, Len(k1) - z)
            k1 = k2
            z = InStr(k1, ")")
        Loop
        z = InStr(k1, "ä")
        Do While z > 0
            k2 = Left$(k1, z - 1) + "a" + Right$(k1, Len(k1) - z)
            k1 = k2
            z = InStr(k1, "ä")
        Loop
        z = InStr(k1, "ö")
        Do While z > 0
            k2 = Left$(k1, z - 1) + "o" + Right$(k1, Len(k1) - z)
            k1 = k2
            z = InStr(k1, "ö")
        Loop
        z = InStr(k1, "ü")
        Do While z > 0
            k2 = Left$(k1, z - 1) + "u" + Right$(k1, Len(k1) - z)
            k1 = k2
            z = InStr(k1, "ü")
        Loop
        z = InStr(k1, "à")
        Do While z > 0
            k2 = Left$(k1, z - 1) + "a" + Right$(k1, Len(k1) - z)
            k1 = k2
            z = InStr(k1, "à")
        Loop
        z = InStr(k1, "é")
        Do While z > 0
            k2 = Left$(k1, z - 1) + "e" + Right$(k1, Len(k1) - z)
            k1 = k2
            z = InStr(k1, "é")
        Loop
        z = InStr(k1, "è")
        Do While z > 0
            k2 = Left$(k1, z - 1) + "e" + Right$(k1, Len(k1) - z)
            k1 = k2
            z = InStr(k1, "è")
        Loop
        z = InStr(k1, "ò")
        Do While z > 0
            k2 = Left$(k1, z - 1) + "o" + Right$(k1, Len(k1) - z)
            k1 = k2
            z = InStr(k1, "ò")
        Loop
        z = InStr(k1, "ó")
        Do While z > 0
            k2 = Left$(k1, z - 1) + "o" + Right$(k1, Len(k1) - z)
            k1 = k2
            z = InStr(k1, "ó")
        Loop
        FileString = Left(k1, 4)
    End Function
    ''' <summary>
    ''' Trims to at most 30 characters and replaces the same lowercase accented vowels as
    ''' FileString, one occurrence per pass, without removing punctuation; uppercase forms stay as
    ''' they are.
    ''' </summary>
    Public Function clear_specialsigns(ByVal String1 As String) As String
        Dim z As Int16
        Dim i, j As String
        i = Trim$(Left$(String1, 30))
        z = InStr(i, "ä")
        Do While z > 0
            j = Left$(i, z - 1) + "a" + Right$(i, Len(i) - z)
            i = j
            z = InStr(i, "ä")
        Loop
        z = InStr(i, "ö")
        Do While z > 0
            j = Left$(i, z - 1) + "o" + Right$(i, Len(i) - z)
            i = j
            z = InStr(i, "ö")
        Loop
        z = InStr(i, "ü")
        Do While z > 0
            j = Left$(i, z - 1) + "u" + Right$(i, Len(i) - z)
            i = j
            z = InStr(i, "ü")
        Loop
        z = InStr(i, "à")
        Do While z > 0
            j = Left$(i, z - 1) + "a" + Right$(i, Len(i) - z)
            i = j
            z = InStr(i, "à")
        Loop
        z = InStr(i, "é")
        Do While z > 0
            j = Left$(i, z - 1) + "e" + Right$(i, Len(i) - z)
            i = j
            z = InStr(i, "é")
        Loop
        z = InStr(i, "è")
        Do While z > 0
            j = Left$(i, z - 1) + "e" + Right$(i, Len(i) - z)
            i = j
            z = InStr(i, "è")
        Loop
        z = InStr(i, "ò")
        Do While z > 0
            j = Left$(i, z - 1) + "o" + Right$(i, Len(i) - z)
            i = j
            z = InStr(i, "ò")
        Loop
        z = InStr(i, "ó")
        Do While z > 0
            j = Left$(i, z - 1) + "o" + Right$(i, Len(i) - z)
            i = j
            z = InStr(i, "ó")
        Loop
        clear_specialsigns = Left(i, 30)
    End Function
    ''' <summary>
    ''' Removes every comma from the trimmed first 30 characters; the string can only get shorter,
    ''' so the result stays within 30.
    ''' </summary>
    Public Function clear_commas(ByVal String1 As String) As String
        Dim z As Int16
        Dim i, j As String
        i = Trim$(Left$(String1, 30))
        z = InStr(i, ",")
        Do While z > 0
            j = Left$(i, z - 1) + Right$(i, Len(i) - z)
            i = j
            z = InStr(i, ",")
        Loop
        clear_commas = Left(i, 30)
    End Function
    ''' <summary>
    ''' stramonindexX is 0-based, hence the + 1. Index 0 prints the raw value, 1 uses UnitMJm2m1, 2
    ''' multiplies by 3.6, 3 by 0.317, 4 and 5 use UnitkWh and UnitWh, and 6 uses Unitkwhd with two
    ''' decimals. m and dpm go on to the month-dependent converters. Only exactly -999 counts as
    ''' missing.
    ''' </summary>
    Public Function UniGX(ByVal X As Single, ByVal m As Int16, ByVal stramonindexX As Int16, ByVal dpm As Int16) As String
        'Ausgabe Globalstrahlung, Einheit kWh/qm
        If X <> -999 Then
            Select Case (stramonindexX + 1)
                Case 1
                    UniGX = Format(X, "0")
                Case 2
                    UniGX = Format(UnitMJm2m1(X, m, dpm), "0")
                Case 3
                    UniGX = Format(UnitkJh(X), "0")
                Case 4
                    UniGX = Format(UnitBtu(X), "0")
                Case 5
                    UniGX = Format(UnitkWh(X, m, dpm), "0")
                Case 6
                    UniGX = Format(UnitWh(X, m, dpm), "0")
                Case 7
                    UniGX = Format(Unitkwhd(X), "0.00")
                Case Else
                    UniGX = Format(X, "0")
            End Select
        Else
            UniGX = Format(X, "0")
        End If
    End Function
    ''' <summary>
    ''' Index 0 prints one decimal, 1 prints the value × 10 as an integer, and 2 applies X × 1.8 +
    ''' 32 rounded to one decimal: 21.4 gives 70.52, printed "70.5".
    ''' </summary>
    Public Function UniTX(ByVal X As Single, ByVal TempIndexX As Int16) As String
        'Ausgabe Temperaturen
        If X <> -999 Then
            Select Case (TempIndexX + 1)
                Case 1
                    UniTX = Format(X, "0.0")
                Case 2
                    UniTX = Format(Unit10m1(X), "0")
                Case 3
                    UniTX = Format(Round(UnitF(X), 1), "0.0")
                Case Else
                    UniTX = Format(X, "0.0")
            End Select
        Else
            UniTX = Format(X, "0.0")
        End If
    End Function
    ''' <summary>
    ''' m selects the scaling. For 0–11 it multiplies by 0.0864 × dpm (X = 100, dpm = 30 gives
    ''' 259.2), for m = 12 by 31.5 and for negative m by 0.0036. An m above 12 matches no branch and
    ''' returns 0.
    ''' </summary>
    Public Function UnitMJm2m1(ByVal X As Single, ByVal m As Int16, ByVal dpm As Int16) As Single
        'Umrechnung in MJ/qm: entweder innerhalb Tagwerte oder Jahresmittel
        'siehe auch UnitWh

        If X <> -999 Then
            If m >= 0 And m < 12 Then '0.0864
                UnitMJm2m1 = X * 0.0864 * dpm
            ElseIf m = 12 Then '31.5
                UnitMJm2m1 = X * 31.5
            ElseIf m < 0 Then '0.0036
                UnitMJm2m1 = X * 0.0036
            End If
        Else
            UnitMJm2m1 = X
        End If
    End Function
    Public Function UnitkJh(ByVal X As Single) As Single
        If X <> -999 Then UnitkJh = 3.6 * X Else UnitkJh = X
    End Function
    Public Function UnitHg(ByVal X As Single) As Single
        If X <> -999 Then UnitHg = 0.029528 * X Else UnitHg = X
    End Function
    Public Function UnitBtu(ByVal X As Single) As Single
        If X <> -999 Then UnitBtu = 0.317 * X Else UnitBtu = X
    End Function
    ''' <summary>
    ''' Uses the same m rules as UnitMJm2m1 with factors 0.024 × dpm, 8.76 and 0.001; X = 100 with
    ''' dpm = 31 gives 74.4.
    ''' </summary>
    Public Function UnitkWh(ByVal X As Single, ByVal m As Int16, ByVal dpm As Int16) As Single
        If X <> -999 Then
            If m >= 0 And m < 12 Then '0.0864/3.6
                UnitkWh = X * 0.024 * dpm
            ElseIf m = 12 Then '8.76
                UnitkWh = X * 8.76
            ElseIf m < 0 Then '0.001
                UnitkWh = X * 0.001
            End If
        Else
            UnitkWh = X
        End If
    End Function
    ''' <summary>
    ''' Multiplies by 24 × dpm for months 0–11 (1000 times the UnitkWh factor) and by 8760 for m =
    ''' 12; negative m uses 0.001, the same as UnitkWh.
    ''' </summary>
    Public Function UnitWh(ByVal X As Single, ByVal m As Int16, ByVal dpm As Int16) As Single
        If X <> -999 Then
            If m >= 0 And m < 12 Then '24
                UnitWh = X * 24 * dpm
            ElseIf m = 12 Then '8760
                UnitWh = X * 8760
            ElseIf m < 0 Then '0.001
                UnitWh = X * 0.001
            End If
        Else
            UnitWh = X
        End If
    End Function
    Public Function Unit10m1(ByVal X As Single) As Single
        If X <> -999 Then Unit10m1 = X * 10 Else Unit10m1 = X
    End Function
    Public Function UnitF(ByVal X) As Single
        If X <> -999 Then UnitF = X * 1.8 + 32 Else UnitF = X
    End Function
    ''' <summary>
    ''' Formats with Y decimals (0–3, one otherwise), then turns the first comma into a dot so that
    ''' a comma-decimal locale still gives "12.5". The patterns have no thousands separator, so at
    ''' most one comma can appear.
    ''' </summary>
    Public Function KoTrm(ByVal X As Single, ByVal Y As Int16) As String
        Select Case Y
            Case 0
                KoTrm = Format(X, "0")
            Case 1
                KoTrm = Format(X, "0.0")
            Case 2
                KoTrm = Format(X, "0.00")
            Case 3
                KoTrm = Format(X, "0.000")
            Case Else
                KoTrm = Format(X, "0.0")
        End Select
        Dim z As Int16
        z = InStr(KoTrm, ",")
        If z > 0 Then
            KoTrm = Left(KoTrm, z - 1) + "." + Right(KoTrm, Len(KoTrm) - z)
        End If
    End Function
    ''' <summary>
    ''' Turns a decimal fraction into minutes: 7.25 becomes 7.15. A minute part from 0.595 upward
    ''' would round to 60, so it carries into the next whole unit: 7.999 gives 7.5994, which becomes
    ''' 8.
    ''' </summary>
    Public Function HMS(ByVal X As Single) As Single
        Dim maux
        maux = Round(Fix(X) + (X - Fix(X)) * 0.6, 2)
        If (X - Fix(X)) * 0.6 >= 0.595 Then
            maux = Fix(maux) + 1
        End If
        HMS = maux
    End Function
    ''' <summary>
    ''' Inverse of DegToRad: converts radians to degrees and writes the fraction as minutes × 0.01,
    ''' so 0.82903 rad ≈ 47.5° gives 47.30.
    ''' </summary>
    Public Function RadToDeg(ByVal A) As Single
        RadToDeg = (A * 57.29577951 - Fix(A * 57.29577951)) * 0.6 + Fix(A * 57.29577951)
    End Function
    ''' <summary>
    ''' Pads a number string with leading zeros to width Y, putting the zeros after a minus sign:
    ''' "-5" with Y = 4 gives "-005" and "42" with Y = 5 gives "00042". Y minus the trimmed length
    ''' must not exceed 6, the last index of z. Strings already Y characters or longer come back
    ''' only trimmed.
    ''' </summary>
    Function LnTrm0(ByVal X As String, ByVal Y As Int16) As String
        'Trim mit Leerzeichen auffüllen
        Static z(6) As String
        Dim wert As Int16

        z(0) = ""
        z(1) = "0"
        z(2) = "00"
        z(3) = "000"
        z(4) = "0000"
        z(5) = "00000"
        z(6) = "000000"
        X = Trim(X)
        wert = Len(X)
        If Val(X) >= 0 Then
            If wert < Y Then X = z(Y - wert) & X
        Else
            If wert < Y Then X = "-" & z(Y - wert) & Right(X, wert - 1)
        End If
        LnTrm0 = X
    End Function
    ''' <summary>
    ''' Reverses UniGX by dividing by the factor that UniGX multiplies by. Index 5 is the kWh
    ''' inverse divided by 1000, and index 6 multiplies by 41.6667 (≈ 1/0.024). Missing values print
    ''' with one decimal here.
    ''' </summary>
    Public Function UniGXInv(ByVal X As Single, ByVal m As Int16, ByVal StraInvIndexX As Int16, ByVal dpm As Int16) As String
        'Globalstrahlung in Joule/qm umrechnen
        If X <> -999 Then
            Select Case (StraInvIndexX + 1)
                Case 1
                    UniGXInv = Format(X, "0")
                Case 2
                    UniGXInv = Format(UnitMJm2m1Inv(X, m, dpm), "0")
                Case 3
                    UniGXInv = Format(UnitkJhInv(X), "0")
                Case 4
                    UniGXInv = Format(UnitBtuInv(X), "0")
                Case 5
                    UniGXInv = Format(UnitkWhInv(X, m, dpm), "0")
                Case 6
                    UniGXInv = Format(UnitkWhInv(X, m, dpm) / 1000, "0")
                Case 7
                    UniGXInv = Format(UnitkWhd_inv(X), "0.00")
                Case Else
                    UniGXInv = Format(X, "0")
            End Select
        Else
            UniGXInv = Format(X, "0.0")
        End If
    End Function
    ''' <summary>
    ''' Inverse of UniTX: index 1 divides by 10 and index 2 applies (X − 32) / 1.8 rounded to one
    ''' decimal, so 70.5 gives 21.4.
    ''' </summary>
    Public Function UniTXInv(ByVal X As Single, ByVal TempInvIndexX As Int16) As String
        If X <> -999 Then
            Select Case (TempInvIndexX + 1)
                Case 1
                    UniTXInv = Format(X, "0.0")
                Case 2
                    UniTXInv = Format(Unit10m1Inv(X), "0")
                Case 3
                    UniTXInv = Format(Round(UnitFInv(X), 1), "0.0")
                Case Else
                    UniTXInv = Format(X, "0.0")
            End Select
        Else
            UniTXInv = Format(X, "0.0")
        End If
    End Function
    ''' <summary>
    ''' Divides by the same m-dependent factor that UnitMJm2m1 multiplies by, so 259.2 with m in
    ''' 0–11 and dpm 30 returns 100.
    ''' </summary>
    Public Function UnitMJm2m1Inv(ByVal X As Single, ByVal m As Int16, ByVal dpm As Int16) As Single
        'Umrechnung in MJ/qm Monatswert rückrechnen
        If X <> -999 Then
            If m >= 0 And m < 12 Then '0.0864
                UnitMJm2m1Inv = X / (0.0864 * dpm)
            ElseIf m = 12 Then '31.5
                UnitMJm2m1Inv = X / 31.5
            ElseIf m < 0 Then '0.0036
                UnitMJm2m1Inv = X / 0.0036
            End If
        Else
            UnitMJm2m1Inv = X
        End If
    End Function
    Public Function UnitkJhInv(ByVal X As Single) As Single
        If X <> -999 Then UnitkJhInv = X / 3.6 Else UnitkJhInv = X
    End Function
    Public Function UnitBtuInv(ByVal X As Single) As Single
        If X <> -999 Then UnitBtuInv = X / 0.317 Else UnitBtuInv = X
    End Function
    Public Function UnitkWhInv(ByVal X As Single, ByVal m As Int16, ByVal dpm As Int16) As Single
        If X <> -999 Then
            If m >= 0 And m < 12 Then '0.024
                UnitkWhInv = X / (0.024 * dpm)
            ElseIf m = 12 Then '8.76
                UnitkWhInv = X / 8.76
            ElseIf m < 0 Then '0.001
                UnitkWhInv = X / 0.001
            End If
        Else
            UnitkWhInv = X
        End If
    End Function
    Public Function Unit10m1Inv(ByVal X As Single) As Single
        If X <> -999 Then Unit10m1Inv = X / 10 Else Unit10m1Inv = X
    End Function
    Public Function UnitFInv(ByVal X As Single) As Single
        If X <> -999 Then UnitFInv = (X - 32) / 1.8 Else UnitFInv = X
    End Function
    ''' <summary>
    ''' Returns 100 × ep(tdx) / ep(ttx). Equal inputs give 100, and tdx 10 with ttx 20 give 12.31 /
    ''' 23.46, about 52.5. Inputs outside the accepted ranges return -999.
    ''' </summary>
    Public Function rhcalc(ByVal tdx As Single, ByVal ttx As Single) As Single
        If tdx > -80 And tdx < 50 And ttx > -80 And ttx < 70 Then
            rhcalc = 100 * ep(tdx) / ep(ttx)
        Else
            rhcalc = -999
        End If
    End Function
    ''' <summary>
    ''' Multiplies by 41.6667, close to 1/0.024, which undoes Unitkwhd.
    ''' </summary>
    Public Function UnitkWhd_inv(ByVal X As Single) As Single
        'vs. 7.3.3.15289
        If X <> -999 Then
            UnitkWhd_inv = X * 41.6667
        End If
    End Function
    ''' <summary>
    ''' Hour-based reverse of UniGX: index 1 returns X × 1000 / 3.6 and index 4 returns X × 1000,
    ''' while indices 2 and 3 share the divisors used in UniGXInv. Any higher index prints the raw
    ''' value.
    ''' </summary>
    Public Function UniGX_hInv(ByVal X As Single, ByVal StraInvIndexX As Int16) As String
        'vs. 7.3.3.15289
        'Globalstrahlung in Joule/qm umrechnen
        If X <> -999 Then

            Select Case (StraInvIndexX + 1)
                Case 1
                    UniGX_hInv = Format(X, "0") 'W/m2
                Case 2
                    UniGX_hInv = Format(UnitMJm2m1_hInv(X), "0") ' MJ/qm
                Case 3
                    UniGX_hInv = Format(UnitkJhInv(X), "0") 'kJ/qm
                Case 4
                    UniGX_hInv = Format(UnitBtuInv(X), "0") 'BTU/qf
                Case 5
                    UniGX_hInv = Format(UnitkWh_hInv(X), "0") 'kWh norm 3600
                Case Else
                    UniGX_hInv = Format(X, "0")
            End Select
        Else
            UniGX_hInv = Format(X, "0.0")
        End If
    End Function
    Public Function UnitMJm2m1_hInv(ByVal X As Single) As Single
        If X <> -999 Then UnitMJm2m1_hInv = (X * 1000) / 3.6 Else UnitMJm2m1_hInv = X
    End Function
    Public Function UnitkWh_hInv(ByVal X As Single) As Single
        If X <> -999 Then UnitkWh_hInv = (X * 1000) Else UnitkWh_hInv = X
    End Function
    ''' <summary>
    ''' Approximate inverse of GeoKoord2. LaKoX and LaKoY, in the units GeoKoord2 leaves, are scaled
    ''' by 1000, offset by 600000 and 200000, and divided by 1000000. The polynomials give multiples
    ''' of 10000 arc-seconds, and × 100/36 turns these into degrees: LaKoX = 600, LaKoY = 200 give
    ''' latitude 46.95108 and longitude 7.43864. latrad and lonrad are refreshed to match.
    ''' </summary>
    Friend Sub chkoord2()
        Dim laux As Double
        Dim maux As Double
        maux = (LaKoX * 1000 - 600000) / 1000000
        laux = (LaKoY * 1000 - 200000) / 1000000
        Dim lonaux As Double = 2.6779094 + 4.728982 * maux + 0.791484 * maux * laux + 0.1306 * maux * (laux ^ 2) - 0.0436 * (maux ^ 3)
        Dim lataux As Double = 16.9023892 + 3.238272 * laux - 0.270978 * (maux ^ 2) - 0.002528 * (laux ^ 2) - 0.0447 * (maux ^ 2) * laux - 0.014 * (laux ^ 3)
        latitude = lataux * 100 / 36
        longitude = lonaux * 100 / 36
        latrad = latitude * 0.01745329
        lonrad = longitude * 0.01745329
    End Sub
    ''' <summary>
    ''' Right-aligns the trimmed text in width Y with leading spaces (a gap of at most 8) and then
    ''' turns the first comma into a dot.
    ''' </summary>
    Function LnTrm(ByVal X As String, ByVal Y As Int16) As String
        'Trim mit Leerzeichen auffüllen
        Static z(8) As String
        Dim wert As Int16
        Dim m As Int16
        z(0) = ""
        z(1) = " "
        z(2) = "  "
        z(3) = "   "
        z(4) = "    "
        z(5) = "     "
        z(6) = "      "
        z(7) = "       "
        z(8) = "        "
        X = Trim(X)
        wert = Len(X)
        If wert < Y Then X = z(Y - wert) & X
        LnTrm = X
        m = InStr(LnTrm, ",")
        If m > 0 Then
            LnTrm = Left(LnTrm, m - 1) + "." + Right(LnTrm, Len(LnTrm) - m)
        End If
    End Function
    ''' <summary>
    ''' Pads with up to 4 leading spaces to width Y and appends a dot only when padding took place,
    ''' giving Y + 1 characters; text already Y characters long gets no dot.
    ''' </summary>
    Function LnTrP(ByVal X As String, ByVal Y As Int16) As String
        'Trim mit Leerzeichen auffüllen
        Static z(4) As String
        Dim wert As Int16
        z(0) = ""
        z(1) = " "
        z(2) = "  "
        z(3) = "   "
        z(4) = "    "
        X = Trim(X)
        wert = Len(X)
        If wert < Y Then X = z(Y - wert) & X & "."
        LnTrP = X
    End Function
    Public Function Unitkn(ByVal X As Single) As Single
        If X <> -999 Then Unitkn = X * 1.944 Else Unitkn = X
    End Function
    ''' <summary>
    ''' Index 0 prints one decimal, 1 prints the value × 10 as an integer, 2 multiplies by 1.944 and
    ''' 3 by 3.6: 5 gives "9.7" and "18.0".
    ''' </summary>
    Public Function UniFX(ByVal X As Single, ByVal windindexX As Int16) As String
        'Ausgabe Windgeschwindigkeit
        If X <> -999 Then
            Select Case (windindexX + 1)
                Case 1
                    UniFX = Format(X, "0.0")
                Case 2
                    UniFX = Format(Unit10m1(X), "0")
                Case 3
                    UniFX = Format(Unitkn(X), "0.0")
                Case 4
                    UniFX = Format(Unitkmh(X), "0.0")
                Case Else
                    UniFX = Format(X, "0.0")
            End Select
        Else
            UniFX = Format(X, "0.0")
        End If
    End Function
    Public Function Unitkmh(ByVal X As Single) As Single
        If X <> -999 Then Unitkmh = 3.6 * X Else Unitkmh = X
    End Function
    ''' <summary>
    ''' Reads the shared DruckIndex instead of a parameter. A value of 1 prints UnitHg (× 0.029528)
    ''' with two decimals, other values print an integer, and -999 always prints unconverted.
    ''' </summary>
    Public Function UniPX(ByVal X As Single) As String
        'Ausgabe Luftdruck
        If DruckIndex = 0 Or X = -999 Then
            UniPX = Format(X, "0")
        ElseIf DruckIndex = 1 Then
            UniPX = Format(UnitHg(X), "0.00")
        Else
            UniPX = Format(X, "0")
        End If
    End Function
    ''' <summary>
    ''' Works like LnTrm but pads on the right, so the text is left-aligned; the gap to Y may be at
    ''' most 6.
    ''' </summary>
    Function LnTrmLeft(ByVal X As String, ByVal Y As Int16) As String
        'Trim mit Leerzeichen rechtsseitig auffüllen
        Static z(6) As String
        Dim wert As Int16
        Dim m As Int16
        z(0) = ""
        z(1) = " "
        z(2) = "  "
        z(3) = "   "
        z(4) = "    "
        z(5) = "     "
        z(6) = "      "
        X = Trim(X)
        wert = Len(X)
        If wert < Y Then X = X & z(Y - wert)
        LnTrmLeft = X
        m = InStr(LnTrmLeft, ",")
        If m > 0 Then
            LnTrmLeft = Left(LnTrmLeft, m - 1) + "." + Right(LnTrmLeft, Len(LnTrmLeft) - m)
        End If
    End Function
    ''' <summary>
    ''' Reads the shared hourly arrays ff and dd. It writes hourly components (FFE, FFN), hourly
    ''' direction shares (FFaNh, FFaSh, FFaEh, FFaWh) and monthly means in FFAN/FFAS/FFAE/FFAW and
    ''' ffei/ffni; dpm, dofm, dofy and hi are shared and overwritten.
    ''' </summary>
    Friend Sub winddir_proportion()
        'rechnet scheinbare Windrichtung zu jeder Tageszeit zu einem Kollektor bei einer Neigung
        'bezieht zur errechnung auch die Geschwindigkeit mit ein
        Dim a, b, j, k As Single

        Dim az As Int16
        Dim floBB As Int16

        ' Index 12 collects the annual value as the sum of the monthly means divided by 12 at the
        ' end, so every month counts equally whatever its length.
        ffei(12) = 0
        ffni(12) = 0
        FFAS(12) = 0 : FFAW(12) = 0 : FFAN(12) = 0 : FFAE(12) = 0
        For m As Int16 = 0 To 11
            dpm = DaysPerMonth(m)
            a = 0
            b = 0
            j = 0
            k = 0
            ffei(m) = 0
            ffni(m) = 0
            For dofm = 0 To dpm - 1
                ' The day index is dofm plus an offset taken from tnr for month m + 1, with sy(m +
                ' 1) as the second index.
                dofy = dofm + tnr(m + 1, sy(m + 1))
                For hi = 0 To 23
                    ' Splits the speed into components: ff·sin(dd) into FFE and ff·cos(dd) into
                    ' FFN, with dd in degrees.
                    FFE(dofy, hi) = ff(dofy, hi) * Sin(dd(dofy, hi) * 0.01745329)
                    FFN(dofy, hi) = ff(dofy, hi) * Cos(dd(dofy, hi) * 0.01745329)
                    If ff(dofy, hi) > 0 Then
                        ' az is a base share given to all four directions: 10 up to speed 5, 5
                        ' above 5 and 0 above 8. floBB = 100 − 4·az is shared by cos² and sin²
                        ' between the north/south and east/west sides the direction points to.
                        ' Since cos² + sin² = 1, the four shares sum to 100 in every hour: ff 6,
                        ' dd 90 gives az 5 and floBB 80, so east gets 85 and the other three about
                        ' 5.
                        az = 10
                        If ff(dofy, hi) > 5 Then az = 5
                        If ff(dofy, hi) > 8 Then az = 0
                        floBB = 100 - 4 * az

                        Dim cosinund, sinund As Single
                        sinund = Sin(dd(dofy, hi) * 0.01745329)
                        cosinund = Cos(dd(dofy, hi) * 0.01745329)

                        FFaNh(dofy, hi) = az
                        FFaSh(dofy, hi) = az
                        If cosinund >= 0 Then
                            FFaNh(dofy, hi) = FFaNh(dofy, hi) + floBB * cosinund ^ 2
                        Else
                            FFaSh(dofy, hi) = FFaSh(dofy, hi) + floBB * cosinund ^ 2

                        End If

                        FFaEh(dofy, hi) = az
                        FFaWh(dofy, hi) = az
                        If sinund >= 0 Then
                            FFaEh(dofy, hi) = FFaEh(dofy, hi) + floBB * sinund ^ 2
                        Else
                            FFaWh(dofy, hi) = FFaWh(dofy, hi) + floBB * sinund ^ 2
                        End If
                    Else
                        ' Calm hours (ff ≤ 0) are split evenly, 25 to each direction, which keeps
                        ' the sum at 100.
                        FFaWh(dofy, hi) = 25
                        FFaNh(dofy, hi) = 25
                        FFaEh(dofy, hi) = 25
                        FFaSh(dofy, hi) = 25
                    End If
                    a = a + FFaWh(dofy, hi)
                    b = b + FFaNh(dofy, hi)
                    k = k + FFaEh(dofy, hi)
                    j = j + FFaSh(dofy, hi)

                    ffei(m) += FFE(dofy, hi)
                    ffni(m) += FFN(dofy, hi)

                Next
            Next

            ' Averages over all dpm × 24 hours of the month; DaysPerMonth must give a nonzero dpm.
            FFAW(m) = a / (dpm * 24)
            FFAN(m) = b / (dpm * 24)
            FFAE(m) = k / (dpm * 24)
            FFAS(m) = j / (dpm * 24)

            FFAS(12) = FFAS(12) + FFAS(m)
            FFAW(12) = FFAW(12) + FFAW(m)
            FFAN(12) = FFAN(12) + FFAN(m)
            FFAE(12) = FFAE(12) + FFAE(m)

            ' Turns the component sums into monthly mean vector components.
            ffei(m) /= (dpm * 24)
            ffni(m) /= (dpm * 24)
            ffei(12) = ffei(12) + ffei(m)
            ffni(12) = ffni(12) + ffni(m)


        Next

        FFAS(12) = FFAS(12) / 12
        FFAW(12) = FFAW(12) / 12
        FFAN(12) = FFAN(12) / 12
        FFAE(12) = FFAE(12) / 12

        ffei(12) /= 12
        ffni(12) /= 12

    End Sub
    ''' <summary>
    ''' Magnus-type formula 6.11·exp(17.1x / (234.2 + x)): x = 0 gives 6.11 and x = 20 about 23.46.
    ''' Clamping x at -100 keeps the denominator at 134.2 or more, away from the pole at −234.2.
    ''' </summary>
    Public Function ep(ByVal X) As Single '----->6.11*Exp(17.1*X/(234.2+X))
        If X < -100 Then X = -100
        ep = 6.11 * Exp(17.1 * X / (234.2 + X))
    End Function
End Module
