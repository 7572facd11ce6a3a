' Stand-in for the vendor's network licence server, which Connect2Server reaches over TCP. It speaks
' XMessage as Connect2ServerMessenger does, answers the port search, and answers every licence
' request with a refusal ("-1"): it always refuses and grants nothing.
' Arguments: the port (56750 by default) and the client's password (YOUR_DEFAULT_PASSWORD, the one
' used with no License MY).
Module LicenseServer
    Private mPassword As String = "YOUR_DEFAULT_PASSWORD"
    Private ReadOnly mLock As New Object

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 56750)
        If args.Length > 1 Then mPassword = args(1)
        Dim listener As New TcpListener(IPAddress.Any, port)
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    ''' <summary>Frames the client's bytes into messages as Connect2ServerMessenger.callback_Read does.</summary>
    Private Sub Serve(client As TcpClient)
        Dim received As New List(Of Byte)
        Dim buffer(client.ReceiveBufferSize - 1) As Byte
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream
                Do
                    Dim bytesRead As Integer = stream.Read(buffer, 0, buffer.Length)
                    If bytesRead <= 0 Then Exit Do
                    received.AddRange(buffer.Take(bytesRead))
                    Do
                        Dim MoreData As New List(Of Byte)
                        Dim Overflow As New List(Of Byte)
                        If Not XMessage.IsMessageComplete(received, MoreData, Overflow) Then Exit Do
                        Answer(stream, If(MoreData.Count = 0, received.ToArray, MoreData.ToArray))
                        received.Clear()
                        If Overflow.Count = 0 Then Exit Do
                        received = Overflow
                    Loop
                Loop
            End Using
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Answer(stream As NetworkStream, data As Byte())
        Dim keyforreply As New KeyValuePair(Of Integer, String)
        Dim text As String
        Try
            Dim xm As XMessage = XMessage.FromByteArray(data)
            If xm.Element.Name <> "TextMessage" Then Exit Sub
            text = xm.Decrypt(keyforreply)
        Catch ex As Exception
            Exit Sub ' a corrupt message is dropped, as the client drops one
        End Try
        If text Is Nothing OrElse Not text.StartsWith(mPassword) Then Exit Sub
        text = text.Substring(mPassword.Length)
        Dim reply As String
        Dim lines() As String = text.Split({vbCrLf}, StringSplitOptions.None)
        If text = "6545666y54434se354gser54ge454" Then
            reply = "A1003264Db93434fA410" ' the port search: this port has a server
        ElseIf lines.Length = 5 Then
            reply = lines(0) & vbCrLf & lines(1) & vbCrLf & "-1" ' ProductName, iCode[.version], refused
        Else
            Exit Sub ' "return all" (09AWE4638435safa3ew409AUWEFJ) and anything else: nothing to answer
        End If
        Dim bytes() As Byte
        SyncLock mLock ' XMessage keeps its reply keys in a shared dictionary
            bytes = XMessage.Encrypt(reply, keyforreply).ToByteArray
        End SyncLock
        stream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
