' Stand-in for the Autodesk app store's update service, which AppBundle.GetUpdateInfo posts to at
' http://apps.autodesk.com/apps/v1/updates. The library reaches it through http_proxy, so the
' request line carries the absolute URL. For each App of the request it looks the upgrade code up in
' catalogue.txt beside this program (upgrade code, current version, app page; tab-separated)
' and answers as the store does, with no whitespace between elements: not found in feed, client has
' current version, or update available.
' Usage: mono AppStore.exe PORT
Module Program
    Private Const IdPrefix As String = "appstore.exchange.autodesk.com:"

    Sub Main(args As String())
        Dim catalogue = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "catalogue.txt")).
            Select(Function(l) l.Split(ControlChars.Tab)).Where(Function(f) f.Length >= 3).ToList()
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("App store stand-in listening on 127.0.0.1:" & args(0))
        Do
            Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                Try
                    Serve(stream, catalogue)
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try
            End Using
        Loop
    End Sub

    Private Sub Serve(stream As NetworkStream, catalogue As List(Of String()))
        ' The head, up to the empty line, then Content-Length bytes of body.
        Dim data As New List(Of Byte)
        Dim ends = Function() data.Count >= 4 AndAlso Encoding.ASCII.GetString(data.Skip(data.Count - 4).ToArray()) = vbCrLf & vbCrLf
        Do Until ends()
            Dim b = stream.ReadByte()
            If b < 0 Then Exit Sub
            data.Add(CByte(b))
        Loop
        Dim head = Encoding.ASCII.GetString(data.ToArray()).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim header = Function(name As String) head.Skip(1).Where(Function(h) h.ToLower().StartsWith(name & ":")).
            Select(Function(h) h.Substring(name.Length + 1).Trim()).FirstOrDefault()
        If header("expect") = "100-continue" Then Send(stream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
        Dim body(CInt(If(header("content-length"), "0")) - 1) As Byte
        Dim read = 0
        Do While read < body.Length
            Dim n = stream.Read(body, read, body.Length - read)
            If n = 0 Then Exit Do
            read += n
        Loop
        Dim requestLine = head(0).Split(" "c)
        If requestLine(0) <> "POST" OrElse New Uri(New Uri("http://apps.autodesk.com"), requestLine(1)).AbsolutePath <> "/apps/v1/updates" Then
            Send(stream, "HTTP/1.1 404 Not Found" & vbCrLf & "Content-Length: 0" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            Exit Sub
        End If
        Dim reply As New XElement("Response", New XElement("Apps",
            From app In XElement.Parse(Encoding.UTF8.GetString(body, 0, read)).Descendants("App")
            Select Answer(app.Element("id").Value, app.Element("version").Value, catalogue)))
        Dim xml = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""UTF-8""?>" & reply.ToString(SaveOptions.DisableFormatting))
        Send(stream, "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: application/xml; charset=UTF-8" & vbCrLf &
             "Content-Length: " & xml.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(xml, 0, xml.Length)
    End Sub

    ''' <summary>One App of the answer.</summary>
    Private Function Answer(id As String, version As String, catalogue As List(Of String())) As XElement
        Dim upgradeCode = id.Substring(id.IndexOf(":") + 1)
        Dim entry = catalogue.FirstOrDefault(Function(f) f(0).Equals(upgradeCode, StringComparison.OrdinalIgnoreCase))
        Dim app As New XElement("App", New XElement("id", id), New XElement("version", version))
        If entry Is Nothing Then
            app.Add(New XElement("updateStatus", "status for version " & version & " not found in feed"), New XElement("updateAvailable", "false"))
        ElseIf entry(1).Equals(version, StringComparison.OrdinalIgnoreCase) Then
            app.Add(New XElement("updateStatus", "client has current version"), New XElement("updateAvailable", "false"), New XElement("via", entry(2)))
        Else
            app.Add(New XElement("updateStatus", "update available"), New XElement("updateAvailable", "true"), New XElement("via", entry(2)))
        End If
        Return app
    End Function

    Private Sub Send(stream As NetworkStream, text As String)
        Dim bytes = Encoding.ASCII.GetBytes(text)
        stream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
