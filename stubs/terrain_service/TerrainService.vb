''' <summary>
''' Stand-in for the online terrain service that mnd_70 asks (get_xml_online_altitude,
''' get_xml_online_file, active_key); not the real service. It serves the sites of a plain file,
''' one site a line: latitude, longitude, altitude, then azimuth and elevation pairs in degrees.
''' action=legacyhorizon answers the altitude, the coverage and the horizon of the site whose
''' three-decimal coordinates match; every other action, the key check among them, is refused
''' with HTTP 403.
''' </summary>
Public Class TerrainService

    Private ReadOnly sites As New Dictionary(Of String, String())
    Private ReadOnly listener As New HttpListener()

    ''' <param name="address">a loopback prefix ending with a slash, e.g. http://127.0.0.1:8765/</param>
    Public Sub New(sitesFile As String, address As String)
        For Each line As String In IO.File.ReadAllLines(sitesFile)
            Dim fields() As String = line.Split({" "c, ","c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If fields.Length >= 3 Then sites(SiteKey(fields(0), fields(1))) = fields
        Next
        listener.Prefixes.Add(address)
    End Sub

    Private Shared Function SiteKey(lat As String, lon As String) As String
        Return Format(Val(lat), "0.000") & " " & Format(Val(lon), "0.000")
    End Function

    Public Sub Start()
        listener.Start()
        Task.Run(AddressOf Serve)
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch
                Exit Do 'stopped
            End Try
            Dim query = context.Request.QueryString
            Dim site() As String = Nothing
            If query("action") = "legacyhorizon" Then
                Dim xml As New Text.StringBuilder("<?xml version=""1.0""?><terrain>")
                If sites.TryGetValue(SiteKey(query("lat"), query("lon")), site) Then
                    xml.Append("<value>" & site(2) & "</value><coverage>yes</coverage>")
                    For i As Integer = 3 To site.Length - 2 Step 2
                        xml.Append("<value_azimuth>" & site(i) & "</value_azimuth><value_elevation>" & site(i + 1) & "</value_elevation>")
                    Next
                Else
                    xml.Append("<coverage>no</coverage>")
                End If
                Dim body() As Byte = Text.Encoding.UTF8.GetBytes(xml.Append("</terrain>").ToString())
                context.Response.ContentType = "text/xml"
                context.Response.OutputStream.Write(body, 0, body.Length)
            Else
                context.Response.StatusCode = 403 'key checks are licence checks: always refused
            End If
            context.Response.Close()
        Loop
    End Sub

End Class

Module Program
    ''' <summary>terrain_service sitesfile address: serves until the process is stopped.</summary>
    Sub Main(args As String())
        Dim service As New TerrainService(args(0), args(1))
        service.Start()
        Console.WriteLine("terrain service stand-in at " & args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
