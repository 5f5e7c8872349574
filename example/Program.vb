''' <summary>
''' One use of each library for a site and a day: sun position and tilted-plane irradiance
''' (mn7_general); sky view factor, sunrise and sunset behind the horizon and sunshine hours (mnd_70).
''' Arguments: latitude longitude altitude yyyy-mm-dd [file.hor]
''' </summary>
Module Program
    ''' <summary>
    ''' Reads latitude, longitude, altitude and date from the arguments, each with a default, and
    ''' turns the date into a day of year counted from 0: the days before the month from
    ''' SunPosition.tnx plus the day minus 1. sun_pos is asked at five UTC hours and its radian
    ''' results printed in degrees, and calc_rad_inclined turns 500 W/m² on the horizontal at noon
    ''' into the value on a 30° south-facing plane. The site has to be in SharedState before
    ''' HoriChoose, which leaves rdiso, SAU and AnzSAu there; without a file argument a flat
    ''' two-point horizon file is written, and SunShine summed at each hour's midpoint gives the
    ''' sunshine hours.
    ''' </summary>
    Sub Main(args As String())
        Dim lat As Single = If(args.Length > 0, Val(args(0)), 46.5)
        Dim lon As Single = If(args.Length > 1, Val(args(1)), 7.5)
        Dim alt As Single = If(args.Length > 2, Val(args(2)), 500)
        Dim day As Date = If(args.Length > 3, Date.Parse(args(3), Globalization.CultureInfo.InvariantCulture), New Date(2026, 6, 21))
        Dim dofy As Short = SunPosition.tnx(day.Month - 1) + day.Day - 1

        Console.WriteLine($"Site {lat} N {lon} E, {alt} m, {day:yyyy-MM-dd}")
        For Each hour As Single In {6, 9, 12, 15, 18}
            Dim sun = SunPosition.sun_pos(day.Year, dofy, hour, 0, lon, lat, 0)
            Console.WriteLine($"{hour,2}:00 UTC  sun elevation {sun.fd(0) * 57.29578:0.0}°  azimuth {sun.fd(1) * 57.29578:0.0}° (from south, west positive)")
        Next
        Dim tilted As Single = Radiation.calc_rad_inclined(day.Year, day.Month, day.Day, 12, 500, 500, 500, 1, -999, 0, lon, lat, alt, 30, 0)
        Console.WriteLine($"500 W/m² on the horizontal at 12:00 UTC gives {tilted:0} W/m² on a 30° south-facing plane")

        SharedState.latitude = lat : SharedState.longitude = lon : SharedState.altitude = alt
        Dim horFile As String
        If args.Length > 4 Then
            horFile = args(4)
        Else
            horFile = IO.Path.GetTempFileName()
            IO.File.WriteAllLines(horFile, {"-180 0", "180 0"})
        End If
        horizont.HoriChoose(horFile)
        Console.WriteLine($"Sky view factor rdiso {SharedState.rdiso:0.000}")
        For k As Integer = 0 To SharedState.AnzSAu(dofy) - 1
            Console.WriteLine($"{If(k Mod 2 = 0, "Sunrise", "Sunset ")} behind the horizon at {SharedState.SAU(k, dofy):0.00} h true solar time")
        Next
        Dim hours As Single = 0
        For h As Integer = 0 To 23
            hours += horizont.SunShine(h + 0.5F, dofy)
        Next
        Console.WriteLine($"Sunshine {hours:0.0} h")
    End Sub
End Module
