Imports System.IO
Imports System.Data.SQLite
Imports MinuteSplitter

''' <summary>
''' Month is 0 to 11 for one month and 12 for the annual mean. In annual mode each function writes
''' the twelve monthly values to indices 0 to 11 of its shared array (o3dbi, wvdbi, tli, aoti) and
''' the mean to index 12, so those arrays need at least 13 entries.
''' </summary>
Public Module Turbidity
    Public Function O3X(ByVal month, ByVal Lat, ByVal Lon) As Integer

        Dim Dobson As Integer
        Dim i, j, k, l As Short
        Dim ozonearray(360 - 1) As Int16

        i = FreeFile()
        Try
            ' Each 720-byte record is one row of 360 Int16 values at 1-degree spacing. The 12
            ' monthly blocks of 180 rows make record k + month * 180 row k of that month.
            FileOpen(i, datadir & "o3data.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 180 * 2 * 2)
            j = Int(Lon + 180) + 1 'the bounds are 1 to 360 for reading the random access file
            ' Int floors, so Lat -0.5 gives row 90, and Lat 90 gives 181, which is clamped to 180.
            k = Int(Lat) + 91
            If k > 180 Then k = 180
            If j < 1 Then j = j + 360 'just in case lon = 180 this will put it in range
            If j > 360 Then j = j - 360 'just in case lon = 180 this will put it in range
            If month = 12 Then
                Dobson = 0
                For l = 0 To 11
                    FileGet(i, ozonearray, k + l * 180)
                    Dobson = Dobson + Math.Round(ozonearray(j - 1), 0)
                    o3dbi(l) = Math.Round(ozonearray(j - 1), 0)
                Next l
                Dobson = Math.Round(Dobson / 12)
                o3dbi(l) = Dobson
            Else
                FileGet(i, ozonearray, k + month * 180)
                Dobson = Math.Round(ozonearray(j - 1), 0)
            End If
            'has some values near 160 ppmatm... probably missing data flag so set to lowest other values
            FileClose(i)
            ' Zero passes unchanged; only values from 1 to 169 are raised to 170.
            If Dobson < 170 And Dobson > 0 Then Dobson = 170
            If Dobson > 450 Then Dobson = 450
        Catch ex As Exception
            FileClose(i)
            ' The new exception carries only the message, not the original type or stack trace.
            Throw New Exception(ex.Message)
        End Try

        Return Dobson

    End Function
    Public Function WvX(ByVal month, ByVal Lat, ByVal Lon) As Integer
        Dim Water As Integer
        Dim i, j, k, l As Short
        Dim wvarray(360 - 1) As Int16
        Dim altd As Short = FreeFile()
        Dim topol As Int16
        Dim myAltitude As Short
        Dim fac As Object
        Try
            FileOpen(altd, datadir & "topo_100s5.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 180 * 2 * 2)
            j = Int(Lon + 180) + 1
            k = Int(Lat + 90) + 1
            If j < 1 Then j = j + 360 'just in case lon = 180 this will put it in range
            If j > 360 Then j = j - 360 'just in case lon = 180 this will put it in range
            FileGet(altd, wvarray, k)
            topol = wvarray(j - 1)
            If topol < 0 Then topol = 0
            myAltitude = Math.Round(altitude)
            ' A 4000 m scale height with the module-level altitude: a grid at 500 m and a site at
            ' 1300 m give exp(-0.2), about 0.82, so higher sites get less water.
            fac = Math.Exp(((topol - myAltitude)) / 4000)


            FileClose(altd)
        Catch ex As Exception
            FileClose(altd)
            Throw New Exception(ex.Message)
        End Try


        Try
            i = FreeFile()
            FileOpen(i, datadir & "wvdata.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 180 * 2 * 2)
            j = Int(Lon + 180) + 1 'the bounds are 1 to 360 for reading the random access file
            k = Int(Lat) + 90 + 1

            If j < 1 Then j = j + 360 'just in case lon = 180 this will put it in range
            If j > 360 Then j = j - 360 'just in case lon = 180 this will put it in range
            If month = 12 Then
                Water = 0
                For l = 0 To 11
                    FileGet(i, wvarray, k + l * 180)
                    Water = Water + Math.Round(wvarray(j - 1) * fac, 0)
                    wvdbi(l) = Math.Round(wvarray(j - 1) * fac, 0)
                Next l
                Water = Math.Round(Water / 12, 0)
                wvdbi(l) = Water
            Else
                FileGet(i, wvarray, k + month * 180)
                Water = Math.Round(wvarray(j - 1) * fac, 0)
            End If
            FileGet(i, wvarray, 1 * 100)
            FileGet(i, wvarray, 2 * 100)
            FileGet(i, wvarray, 5 * 100)
            FileClose(i)
            ' After altitude scaling, the result is held between 1 and 1000.
            If Water < 1 Then Water = 1
            If Water > 1000 Then Water = 1000

        Catch ex As Exception
            FileClose(i)
            Throw New Exception(ex.Message)
        End Try
        Return Water
    End Function

    Public Function wv_scs(datadirX As Object, ByVal month As Object, ByVal lat As Object, ByVal lon As Object, ByVal myAltitude As Double) As Single
        'fact is the scale height exponential term that corrects the grid value to the site altitude

        Dim i, j, k, l, m, o As Short
        Dim fact As Single
        Dim wvarray(720 - 1) As Single
        Dim wv1 As Single

        j = AltitudeX_mr(lat, lon, datadirX) 'get altitude of desired lat,lon from high resolution
        ' m is Short, so myAltitude is rounded to whole metres before fact is formed.
        m = myAltitude
        fact = Math.Exp(((j - m)) / 4000)

        i = FreeFile()
        Try
            ' Each 2880-byte record is 720 Single values, one half-degree row, and 12 monthly
            ' blocks of 360 rows follow each other.
            FileOpen(i, datadirX & "wvdata72.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, (2 * 360 * 2 * 2))
            ' Lon -180 gives column 1 and lon 0 gives 361; lon 180 gives 721, which wraps to 1.
            k = Int((lon + 180) * 2) + 1
            ' Rows start in the north: lat 90 gives row 1 and lat 0 gives 181. Anything south of
            ' -89.5 gives 361 and is clamped to 360.
            l = 360 - Int((90 + lat) * 2) + 1
            If k < 1 Then k = k + 720 'just in case lon = 180 this will put it in range
            If k > 720 Then k = k - 720 'just in case lon = 180 this will put it in range
            If l > 360 Then l = 360 'lat = -90
            If month = 12 Then
                wv_scs = 0.0
                For o = 0 To 11
                    FileGet(i, wvarray, l + o * 360)
                    wv1 = Math.Round(wvarray(k - 1) * fact, 3)
                    wvdbi(o) = wv1
                    wv_scs += wv1
                Next o
                wv_scs /= 12.0
                wvdbi(o) = wv_scs
            Else
                FileGet(i, wvarray, l + month * 360)
                wv1 = Math.Round(wvarray(k - 1) * fact, 3)
                wv_scs = wv1

            End If

            ' A result under 0.001 becomes 0.001, not the 1.0 used on failure.
            If wv_scs < 0.001 Then wv_scs = 0.001 'exception handler value is 1.0
            If wv_scs > 20.0 Then wv_scs = 20.0 'upper limit normal scs forms of wv
            FileClose(i)
        Catch
            FileClose(i)
            If month = 12 Then
                'fill with default value
                For o = 0 To 12
                    wvdbi(o) = 1
                Next o
            End If
            wv_scs = 1 'default
        Finally

        End Try
    End Function


    Public Function BeX(ByVal tl, ByVal W) As Single
        Dim IA, MR, Beta2, EXP_BA_BETA2 As Object
        'constants from Table 3 for BA, BETA 1 and 2 derived from A
        'constants from Table 2 for IA, MR

        If W > 0 And tl > 0 Then
            Dim expfac
            ' expfac comes from the module-level altitude and is about 0.89 at 1000 m; it moves
            ' every coefficient below.
            expfac = Math.Exp(-altitude / 8435.2)
            IA = 15.814 * expfac ^ -0.7174
            MR = 2.1435 * expfac ^ -0.4077
            Beta2 = 0.030617 + 0.0006 * expfac
            EXP_BA_BETA2 = 0.3523 - 0.1994 * expfac
            Dim EXP_MW_MR = MR * W ^ EXP_BA_BETA2
            Dim EXP_D_BETA2 = IA * W ^ Beta2
            Dim ROT = (1.8494 + 0.2425 * W - 0.0203 * W ^ 2)
            Dim RMT = (15.427 + 0.3153 * W - 0.0254 * (W ^ 2))
            BeX = (tl - ROT) / RMT
            ' At sea level expfac is 1, so MR is 2.1435 and IA is 15.814. With W = 1 and tl = 3
            ' the result is (3 - 2.1435) / 15.814, about 0.054.
            BeX = (tl - EXP_MW_MR) / EXP_D_BETA2 'as exp(s*y!)
        Else
            BeX = -999
        End If
        ' Non-positive tl or W keep the -999 flag; other results are held within 0.005 and 1.
        If BeX < 0.005 And BeX <> -999 Then BeX = 0.005
        If BeX > 1 Then BeX = 1
    End Function

    'Linke Turbidity from the low resolution file, corrected to the site altitude.
    Public Function TLxx_lr(datadirX As Object, ByVal month As Object, ByVal lat As Object, ByVal lon As Object, ByVal myAltitude As Double) As Single
        Dim i, j, l, m, o, r As Short
        Dim fact As Single
        Dim topo As Short
        Dim topoarray(360 - 1) As Int16
        Dim tlv(360 - 1) As Single
        Dim tlf As Single
        j = FreeFile()

        'read the terrain height of the grid cell from the topographical file
        Try
            FileOpen(j, (datadirX & "topo_100.rdm"), OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 180 * 2 * 2)
            ' Columns start at longitude 0, so lon -10 gives -9, which wraps to 351. Rows start in
            ' the north, with lat 90 as row 1.
            l = Int(lon) + 1 'the bounds are 1 to 360 for reading the random access file
            m = Int(90 - lat) + 1
            If l < 1 Then l = l + 360 'just in case lon = 180 this will put it in range
            If l > 360 Then l = l - 360 'just in case lon = 180 this will put it in range
            If m > 180 Then m = 180
            FileGet(j, topoarray, m)
            FileClose(j)
            topo = topoarray(l - 1)
            If topo < 0 Then topo = 0
        Catch
            FileClose(j)
            ' If the terrain file cannot be read, a grid height of 200 m is assumed and the
            ' turbidity lookup still runs.
            topo = 200 'Elevation
        Finally

        End Try

        'fact corrects the grid value for the difference between grid and site altitude
        o = myAltitude
        ' The scale height is 6000 m: a grid cell 600 m below the site scales turbidity by
        ' exp(-0.1), about 0.905.
        fact = Math.Exp(((topo - o)) / 6000)

        i = FreeFile()
        Try
            FileOpen(i, (datadirX & "tldata7.rdm"), OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 180 * 2 * 2 * 2)
            ' Here columns start at -180 and rows at the south pole. Each 1440-byte record is one
            ' row of 360 Single values, and 12 monthly blocks of 180 rows follow each other.
            l = Int(lon + 180) + 1 'the bounds are 1 to 360 for reading the random access file
            m = Int(90 + lat) + 1
            If l < 1 Then l = l + 360 'just in case lon = 180 this will put it in range
            If l > 360 Then l = l - 360 'just in case lon = 180 this will put it in range
            If m > 180 Then m = 180
            If month = 12 Then
                TLxx_lr = 0.0
                For r = 0 To 11
                    FileGet(i, tlv, m + r * 180)
                    tlf = Math.Round(tlv(l - 1) * fact, 3)
                    ' The factor falls linearly with turbidity and is held between 0.8 and 1.05.
                    ' It stays at 1.05 for tlf up to about 1.24 and at 0.8 from about 4.99. For
                    ' example, tlf = 3 gives 0.933, so 2.799 is stored. TL_reduction_factor is not
                    ' local and keeps the last value computed.
                    TL_reduction_factor = 1.133 - 0.0667 * tlf
                    TL_reduction_factor = Math.Max(TL_reduction_factor, 0.8)
                    TL_reduction_factor = Math.Min(TL_reduction_factor, 1.05)
                    tli(r) = tlf * TL_reduction_factor
                    TLxx_lr += tlf * TL_reduction_factor
                Next r
                TLxx_lr /= 12
                tli(r) = TLxx_lr
            Else
                FileGet(i, tlv, m + month * 180)
                tlf = Math.Round(tlv(l - 1) * fact, 3)
                TL_reduction_factor = 1.133 - 0.0667 * tlf
                TL_reduction_factor = Math.Max(TL_reduction_factor, 0.8)
                TL_reduction_factor = Math.Min(TL_reduction_factor, 1.05)
                TLxx_lr = tlf * TL_reduction_factor

            End If
            FileClose(i)

        Catch
            FileClose(i)
            If month = 12 Then
                'fill with default value
                For r = 0 To 12
                    tli(r) = 3
                Next r
            End If
            TLxx_lr = 3 'default
        Finally

        End Try
    End Function

    Public Function TLxx_scs(ByVal datadirX As Object, ByVal month As Object, ByVal lat As Object, ByVal lon As Object, ByVal myAltitude As Double) As Single
        'values above 8 are damped to half their excess over 8

        Dim i, j, k, l, m, o As Short
        Dim fact As Single
        Dim tlarray(720 - 1) As Single
        Dim tlf As Single

        j = AltitudeX_mr(lat, lon, datadirX) 'get altitude of desired lat,lon from high resolution
        m = myAltitude
        fact = Math.Exp(((j - m)) / 6000)

        i = FreeFile()
        Try
            FileOpen(i, datadirX & "tldata72.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, (2 * 360 * 2 * 2))

            k = Int((lon + 180) * 2) + 1
            l = 360 - Int((90 + lat) * 2) + 1

            If k < 1 Then k = k + 720 'just in case lon = 180 this will put it in range
            If k > 720 Then k = k - 720  'just in case lon = 180 this will put it in range
            If l > 360 Then l = 360 'in case lat = -90
            If month = 12 Then
                TLxx_scs = 0.0
                For o = 0 To 11
                    FileGet(i, tlarray, l + o * 360)
                    tlf = Math.Round(tlarray(k - 1) * fact, 3)
                    ' Only half of any excess over 8 is kept, so a value of 10 becomes 9.
                    If tlf > 8 Then tlf = 8 + (tlf - 8) * 0.5
                    tli(o) = tlf
                    TLxx_scs += tlf
                Next o
                TLxx_scs /= 12.0
                tli(o) = TLxx_scs
            Else
                FileGet(i, tlarray, l + month * 360)
                tlf = Math.Round(tlarray(k - 1) * fact, 3)
                If tlf > 8 Then tlf = 8 + (tlf - 8) * 0.5
                TLxx_scs = tlf

            End If
            FileClose(i)
        Catch
            ' On any error 3 is returned, and in annual mode tli(0) to tli(12) are set to 3.
            FileClose(i)
            If month = 12 Then
                'fill with default value
                For o = 0 To 12
                    tli(o) = 3
                Next o
            End If
            TLxx_scs = 3 'default
        Finally

        End Try
    End Function


    Public Function Get_Altitude(ByVal Lat, ByVal Lon) As Single
        Dim j, k, l, i As Short
        Dim TerrainArray(12 * 360 - 1) As Int16

        i = FreeFile() 'i is the file designator
        Try 'read elevation data file
            ' Each 8640-byte record holds 4320 Int16 heights, one row at 1/12-degree spacing.
            FileOpen(i, datadir & "topo_8d.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, (12 * 360 * 2))
            ' Columns start at longitude 0, so lon -0.5 gives -5, which wraps to 4315. Rows start
            ' at lat 90, and lat -90 gives 2161, clamped to 2160.
            k = Int(Lon * 12) + 1
            l = Int((90 - Lat) * 12) + 1
            If k < 1 Then k = k + 360 * 12 'just in case lon = 180 this will put it in range
            If k > 360 * 12 Then k = k - 360 * 12 'just in case lon = 180 this will put it in range
            If l > 180 * 12 Then l = 180 * 12 'just in case lat = -90 this will put it in range
            FileGet(i, TerrainArray, l)
            FileClose(i)
        Catch ex As Exception
            FileClose(i)
            Throw New Exception(ex.Message)
        End Try
        j = TerrainArray(k - 1)
        ' Negative heights are returned as 0.
        If j < 0 Then j = 0
        Return j


    End Function
    Public Function Get_altitude_srtm(ByVal lat, ByVal lon) As Single

        Get_altitude_srtm = get_xml_online_altitude(lat, lon)

    End Function

    Public Function aotxx(datadir As String, month As Short, Lat As Single, Lon As Single) As Single

        Dim j, l, m, o, i, r As Short
        Dim fact As Single
        Dim topoarray(360 - 1) As Int16
        Dim aotarray(360 - 1) As Single
        Dim aod_value As Single
        Dim topo As Int16
        Dim row_mean, corr1, corr2, corr3 As Single

        j = FreeFile()
        'read the terrain height of the grid cell to correct the aerosol depth for the site altitude
        Try
            FileOpen(j, datadir & "topo_100.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 180 * 2 * 2)

            ' Columns start at longitude 0, as in TLxx_lr: lon 10.5 gives column 11.
            l = Int(Lon) + 1
            m = Int(90 - Lat) + 1
            If l < 1 Then l = l + 360 'just in case lon = 180 this will put it in range
            If l > 360 Then l = l - 360 'just in case lon = 180 this will put it in range
            If m > 180 Then m = 180
            FileGet(j, topoarray, m)
            FileClose(j)
        Catch ex As Exception
            FileClose(j)
            Throw New Exception(ex.Message)
        End Try
        topo = topoarray(l - 1)
        If topo < 0 Then topo = 0
        o = altitude
        ' The scale height is chosen by the module-level altitude: 2700 m below 2000 m, 12000 m
        ' from 2000 m up. With the grid cell at 0 m and the site at 1000 m, fact is
        ' exp(-1000/2700), about 0.69.
        If altitude < 2000 Then
            fact = Math.Exp(((topo - o)) / 2700)
        Else
            fact = Math.Exp(((topo - o)) / 12000)
        End If
        i = FreeFile()
        Try

            FileOpen(i, datadir & "aotdata7.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, 180 * 2 * 2 * 2)
            l = Int(Lon + 180) + 1
            m = Int(90 + Lat) + 1
            If l < 1 Then l = l + 360 'just in case lon = 180 this will put it in range
            If l > 360 Then l = l - 360 'just in case lon = 180 this will put it in range
            If m > 180 Then m = 180
            If month = 12 Then
                aotxx = 0
                For r = 0 To 11
                    FileGet(i, aotarray, m + (r * 180))
                    aoti(r) = Math.Round(aotarray(l - 1) * fact, 3)

                    ' Only cells with l from 3 to 356 and m from 3 to 176 are interpolated. In the
                    ' annual path a zero at the grid edge stays zero, while the single-month path
                    ' still floors it at 0.005.
                    If aoti(r) = 0 Then
                        If l > 2 And l < 357 And m > 2 And m < 177 Then
                            'interpolate with neighbouring squares if they contain sufficient data -- otherwise let zero AOT stand
                            'interpolate using 3 rows of 3 grid points
                            row_mean = (aotarray((l - 1) - 1) + aotarray(l - 1) + aotarray((l - 1) + 1)) / 3
                            corr1 = Math.Round(row_mean * fact, 3)

                            ' m rises with latitude, so this is the row to the south, and only its
                            ' two side neighbours are averaged. These reads overwrite the buffer
                            ' that held row m.
                            FileGet(i, aotarray, m + (r * 180) - 1)
                            row_mean = (aotarray((l - 1) - 1) + aotarray((l - 1) + 1)) / 2
                            corr2 = Math.Round(row_mean * fact, 3)
                            FileGet(i, aotarray, m + (r * 180) + 1)
                            row_mean = (aotarray((l - 1) - 1) + aotarray(l - 1) + aotarray((l - 1) + 1)) / 3
                            corr3 = Math.Round(row_mean * fact, 3)
                            ' The result is the mean of the three row means, each already scaled
                            ' by fact.
                            aoti(r) = (corr1 + corr2 + corr3) / 3
                            If aoti(r) <= 0.005 Then aoti(r) = 0.005
                        End If
                    End If
                    aotxx = aotxx + aoti(r)
                Next r
                aotxx /= 12
                aoti(r) = aotxx
            Else
                FileGet(i, aotarray, m + (month * 180))

                aod_value = Math.Round(aotarray(l - 1) * fact, 3)

                If aod_value = 0 Then
                    If l > 2 And l < 357 And m > 2 And m < 177 Then
                        'interpolate with neighbouring squares if they contain sufficient data -- otherwise let zero AOT stand
                        'interpolate using 3 rows of 3 grid points
                        row_mean = (aotarray((l - 1) - 1) + aotarray(l - 1) + aotarray((l - 1) + 1)) / 3
                        corr1 = Math.Round(row_mean * fact, 3)

                        FileGet(i, aotarray, m + (month * 180) - 1)
                        row_mean = (aotarray((l - 1) - 1) + aotarray((l - 1) + 1)) / 2
                        corr2 = Math.Round(row_mean * fact, 3)
                        FileGet(i, aotarray, m + (month * 180) + 1)
                        row_mean = (aotarray((l - 1) - 1) + aotarray(l - 1) + aotarray((l - 1) + 1)) / 3
                        corr3 = Math.Round(row_mean * fact, 3)
                        aod_value = (corr1 + corr2 + corr3) / 3
                    End If
                End If

                If aod_value < 0.005 Then aod_value = 0.005
                aotxx = aod_value
            End If


            FileClose(i)
        Catch ex As Exception
            FileClose(i)
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function aot_scs(datadirX As Object, ByVal month As Object, ByVal lat As Object, ByVal lon As Object, ByVal myAltitude As Double) As Single
        'fact is the altitude correction applied to the aot taken from a cell in the scs mesh

        Dim j, k, l, m, o, i As Short
        Dim fact As Single
        Dim aotarray(720 - 1) As Single
        Dim aot As Single

        j = AltitudeX_mr(lat, lon, datadirX)
        m = myAltitude
        ' The 2700 or 12000 m scale height is picked from the module-level altitude, while the
        ' exponent uses the myAltitude argument.
        If altitude < 2000 Then
            fact = Math.Exp(((j - m)) / 2700)
        Else
            fact = Math.Exp(((j - m)) / 12000)
        End If

        i = FreeFile()
        Try
            FileOpen(i, datadirX & "aotdata72.rdm", OpenMode.Random, OpenAccess.Read, OpenShare.Shared, (2 * 360 * 2 * 2))

            k = Int((lon + 180) * 2) + 1
            l = 360 - Int((90 + lat) * 2) + 1

            If k < 1 Then k = k + 720 'just in case lon = 180 this will put it in range
            If k > 720 Then k = k - 720  'just in case lon = 180 this will put it in range
            If l > 360 Then l = 360 'in case lat = -90
            If month = 12 Then
                aot_scs = 0.0
                For o = 0 To 11
                    FileGet(i, aotarray, l + o * 360)
                    aot = Math.Round(aotarray(k - 1) * fact, 3)
                    aoti(o) = aot
                    aot_scs += aot
                Next o
                aot_scs /= 12.0
                aoti(o) = aot_scs
            Else
                FileGet(i, aotarray, l + month * 360)
                aot = Math.Round(aotarray(k - 1) * fact, 3)
                aot_scs = aot

            End If
            FileClose(i)
        Catch
            FileClose(i)
            If month = 12 Then
                'fill with default value
                For o = 0 To 12
                    aoti(o) = 0.05
                Next o
            End If
            aot_scs = 0.05 'default
        Finally

        End Try
    End Function

    ''' <summary>
    ''' With no declared return type the result is an Object holding an integer height or -999.
    ''' </summary>
    Public Function get_xml_online_altitude(ByVal lat As Single, ByVal lon As Single)
        Dim lat_s, lon_s As String

        lat_s = KoTrm(lat, 3)
        lon_s = KoTrm(lon, 3)


        Dim url As String
        Dim online_altitude_value As String

        url = data_service_url & "?key=YOUR_API_KEY&source=turbidity&service=meteonorm&action=legacyhorizon&lat=" & lat_s & "&lon=" & lon_s
        Dim coverage_value As String
        ' -999 is returned on any failure, on an empty value, or when coverage is "no".
        get_xml_online_altitude = -999
        Dim reader As System.Xml.XmlTextReader = Nothing

        Try
            reader = New System.Xml.XmlTextReader(url)
            reader.DtdProcessing = Xml.DtdProcessing.Ignore
            reader.WhitespaceHandling = Xml.WhitespaceHandling.Significant
            While reader.Read()

                If reader.Name = "value" Then
                    online_altitude_value = reader.ReadString
                    If online_altitude_value.Length > 0 Then
                        ' Val reads the leading number and CInt rounds it, so "1234.6" gives 1235.
                        get_xml_online_altitude = CInt(Val(online_altitude_value))
                    Else
                        get_xml_online_altitude = -999
                    End If
                End If
                ' The loop ends at the first coverage element, so a value element after it is
                ' never read, and coverage "no" overrides any value already taken.
                If reader.Name = "coverage" Then
                    coverage_value = reader.ReadString
                    If coverage_value = "no" Then
                        get_xml_online_altitude = -999 'no terrain values at this location
                    End If
                    Exit While
                End If
            End While

        Catch
            get_xml_online_altitude = -999
        Finally
            If reader IsNot Nothing Then reader.Close()

        End Try


    End Function
    Public Function active_key(ByVal keyX As String, ByVal lat As Single, ByVal lon As Single) As String

        Dim lat_s As String
        Dim lon_s As String

        lat_s = KoTrm(lat, 3)
        lon_s = KoTrm(lon, 3)
        Dim s_status As String
        s_status = ""

        Dim url As String
        url = data_service_url & "?key=" & keyX & "&service=meteonorm&action=altitude&lat=" & lat_s & "&lon=" & lon_s & "&format=xml"
        ' The String result is "-999" when no non-empty status is found.
        active_key = -999
        Dim reader As System.Xml.XmlTextReader = Nothing

        Try
            reader = New System.Xml.XmlTextReader(url)
            reader.DtdProcessing = Xml.DtdProcessing.Ignore
            reader.WhitespaceHandling = Xml.WhitespaceHandling.Significant
            ' Reading stops once a non-empty status element has been read.
            While (reader.Read() And s_status = "")

                If reader.Name = "status" Then
                    s_status = reader.ReadString
                    If s_status.Length > 0 Then
                        active_key = s_status
                    Else
                        active_key = -999
                    End If
                End If


            End While

        Catch ex As Exception
            ' A failure whose message contains 403 returns "error", and any other failure returns
            ' "-999".
            If InStr(ex.Message, "403") > 0 Then
                active_key = "error"
            Else
                active_key = -999
            End If


        Finally
            If reader IsNot Nothing Then reader.Close()

        End Try

    End Function


End Module
