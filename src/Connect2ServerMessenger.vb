' Keeps one TCP connection to the parent's server address and port, reads it asynchronously,
' assembles the incoming bytes into XMessage frames and raises an event for each decrypted text
' message. Connect starts a BeginConnect. Its callback posts the first read and sends any texts
' that Send queued while the connection was down. Each read callback adds bytes to the shared
' received buffer and extracts every complete message. It then calls the connect callback again to
' post the next read. Failures, zero-byte reads and closes all end in Disconnect, which drops the
' client and raises Disconnected.
Imports System.Runtime.Remoting.Messaging
Imports AlviRio.XProtocol
Imports System.Net.Sockets


Namespace AlviRio
Friend Class Connect2ServerMessenger
    Private client As TcpClient
    ''' <summary>
    ''' Holds bytes that do not yet form a complete message. It is cleared when a message is parsed
    ''' and then replaced by any overflow bytes that belong to the next message.
    ''' </summary>
    Private received As New List(Of Byte)
    Private mTextMsg As String

    Public Event NewMessageReceived(ByVal Msg As String, ByVal key2reply As KeyValuePair(Of Integer, String))
    Public Event Disconnected()
    Public Event Finalized()

    Private mParent As Connect2Server
    ''' <summary>
    ''' Set true when connecting throws or the socket is not connected in the callback, and false on
    ''' a successful connect. NoServer reports its value.
    ''' </summary>
    Private mNoServer As Boolean
    Public mPortNumber As String

    Public ReadOnly Property TcpClient() As TcpClient
        Get
            Return client
        End Get
    End Property

    Public Sub New(ByVal parent As Connect2Server)
        mParent = parent
    End Sub

    Public ReadOnly Property LatestMessageReceived() As String
        Get
            Return mTextMsg
        End Get
    End Property

    ''' <summary>
    ''' Holds texts passed to Send while disconnected. callback_Connect sends them, without an
    ''' explicit key, and clears the list once the socket is connected.
    ''' </summary>
    Private mPendingMessages As New List(Of String)
    Public Sub Connect(Optional ByVal customPort As String = "")
        ' An empty customPort falls back to the parent's port, and an empty server address becomes
        ' this machine's name.
        If customPort = "" Then
            customPort = mParent.PortNumber
        End If
        If mParent.ServerAddress = "" Then mParent.ServerAddress = System.Environment.MachineName
        ' Only one attempt can run per client. Disconnect sets client to Nothing, so Connect works
        ' again after it.
        If client Is Nothing Then
            client = New TcpClient()
            Try
                mPortNumber = customPort
                ' CInt throws on a non-numeric port. The Catch then marks no server and
                ' disconnects. Completion is handled only in callback_Connect.
                Dim t As IAsyncResult = client.BeginConnect(mParent.ServerAddress, CInt(mPortNumber), New AsyncCallback(AddressOf callback_Connect), Nothing)
            Catch ex As Exception
                mNoServer = True
                Disconnect()
            End Try
        Else
            System.Diagnostics.Debug.Print("Aborting connect attempt, reason = client already exists")
        End If
    End Sub

    Private Sub callback_Connect(ByVal ar As IAsyncResult)
        ' A Nothing client means Disconnect ran before the connect finished, so the result is
        ' ignored.
        If client Is Nothing Then
            ' ignore
        ElseIf client.Connected Then
            mNoServer = False
            Try
                Dim stream As System.Net.Sockets.NetworkStream = client.GetStream
                ' The buffer travels as the async state so callback_Read can get it back. A fresh
                ' buffer is made on every entry.
                Dim buffer(client.ReceiveBufferSize - 1) As Byte
                Dim t As IAsyncResult = stream.BeginRead(buffer, 0, buffer.Length, New AsyncCallback(AddressOf callback_Read), buffer)
                ' if any pending messages, send them
                If mPendingMessages.Count > 0 Then
                    For Each m In mPendingMessages
                        Send(m)
                    Next
                    mPendingMessages.Clear()
                End If
            Catch ex As ObjectDisposedException
                Disconnect()
            Catch ex As Exception
                Disconnect()
            End Try
        Else
            mNoServer = True
            Disconnect()
        End If
    End Sub

    Private Sub callback_Read(ByVal ar As IAsyncResult)
        Dim bytesRead As Integer
        Dim buffer() As Byte = Nothing
        If client Is Nothing Then
            Disconnect()
        Else
            Try
                Dim stream As System.Net.Sockets.NetworkStream = client.GetStream
                buffer = TryCast(ar.AsyncState, Byte())
                If buffer Is Nothing Then
                    callback_Connect(Nothing)
                    Exit Sub
                Else
                    bytesRead = stream.EndRead(ar)
                End If
                If bytesRead > 0 Then
                    Dim isComplete As Boolean
                    Dim xm As XMessage
                    Dim MoreData As List(Of Byte)

                    ' Only the first bytesRead bytes are valid; the rest of the buffer is left
                    ' over from earlier.
                    received.AddRange(buffer.Take(bytesRead))
                    Do
                        MoreData = New List(Of Byte)
                        Dim Overflow As New List(Of Byte)
                        ' The code treats a non-empty MoreData as the bytes of one complete
                        ' message. An empty MoreData means all of received is the message.
                        ' Overflow holds any bytes after it.
                        isComplete = XMessage.IsMessageComplete(received, MoreData, Overflow)
                        If isComplete Then
                            Try
                                If MoreData.Count = 0 Then
                                    xm = XMessage.FromByteArray(received.ToArray)
                                Else
                                    xm = XMessage.FromByteArray(MoreData.ToArray)
                                End If
                            Catch ex As Exception
                                ' corruption?  Drop this message
                                received.Clear()
                                ' A frame that fails to parse is dropped, but the jump still
                                ' reaches the overflow handling, so later messages in the same
                                ' read are not lost.
                                GoTo 1
                            End Try
                            received.Clear() ' Clear ASAP
                            ' Only TextMessage elements raise anything. Other element names are
                            ' consumed and discarded.
                            Select Case xm.Element.Name
                                Case "TextMessage"
                                    Dim key2reply As New KeyValuePair(Of Integer, String)

                                    ' key2reply goes through Decrypt and is then raised with the
                                    ' text, so handlers get the key to reply with.
                                    mTextMsg = xm.Decrypt(key2reply)
                                    ' While this messenger is in the parent's port search list,
                                    ' the fixed marker text reports the port as found instead of
                                    ' reaching handlers.
                                    If mParent.mSearchersForPort IsNot Nothing AndAlso mParent.mSearchersForPort.Contains(Me) Then
                                        If mTextMsg = "A1003264Db93434fA410" Then
                                            ' ignore - handled elsewhere
                                            mParent.SearchingForPort_Found(Me)
                                        Else
                                            RaiseEvent NewMessageReceived(mTextMsg, key2reply)
                                        End If
                                    Else
                                        RaiseEvent NewMessageReceived(mTextMsg, key2reply)
                                    End If
                            End Select
                        Else
                            Exit Do
                        End If
1:
                        ' continue from where last left off
                        If Overflow Is Nothing OrElse Overflow.Count = 0 Then Exit Do
                        ' The overflow becomes the new buffer, and the loop tries to parse another
                        ' message from it.
                        received = Overflow
                    Loop
                    ' Re-entering callback_Connect posts the next BeginRead. Without it, no
                    ' further data would be read.
                    callback_Connect(Nothing)
                Else
                    ' when socket gracefully closed per design
                    Disconnect()
                End If
            Catch ex As Exception
                Disconnect()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Errors from Close are swallowed. Disconnected is raised on every call, even when already
    ''' disconnected.
    ''' </summary>
    Public Sub Disconnect()
        Try
            If client IsNot Nothing Then
                client.Close()
                client = Nothing
            End If
        Catch ex As Exception
        End Try
        RaiseEvent Disconnected()

    End Sub

    Public ReadOnly Property Connected() As Boolean
        Get
            Return client IsNot Nothing AndAlso client.Connected
        End Get
    End Property

    Public Sub Send(ByVal TextMsg As String, Optional ByVal encKey As KeyValuePair(Of Integer, String) = Nothing)
        If Connected Then
            Dim stream As System.Net.Sockets.NetworkStream = client.GetStream
            ' The parent's password constant is prefixed to the text before encryption. The write
            ' is fire-and-forget, and its errors are ignored.
            Dim xm As XMessage = XMessage.Encrypt(mParent.mconst_Password & TextMsg, encKey, Nothing)
            Dim buffer() As Byte = xm.ToByteArray
            Try
                stream.BeginWrite(buffer, 0, buffer.Length, Nothing, Nothing)
            Catch ex As System.IO.IOException
            Catch ex As ObjectDisposedException
            Catch ex As Exception
            End Try
        Else
            mPendingMessages.Add(TextMsg)
        End If
    End Sub

    Public Function NoServer() As Boolean
        NoServer = mNoServer
    End Function
End Class
End Namespace
