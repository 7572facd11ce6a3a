Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Namespace AlviRio.XProtocol
    Class XMessage
#Region "constants"
        'some control characters for better parsing of start and end of messages
        Const SOH As Byte = &H1
        Const EOF As Byte = &H4
#End Region


#Region "members"
        Public Property Element As XElement
        Public NoEncryptWithSharedKey As Boolean
        'just string to be put between the two encryption keys.
        '  We detect if we encrypted with separator or with some shared key
        Private Const mSeparator As String = vbCrLf
        Private Const mHeader As String = "OIPAE09I233R0IASEFKLAW"
#End Region

#Region "static parts - incoming messages and encryption keys"
        Public Shared Function IsMessageComplete(ByVal data As IEnumerable(Of Byte), Optional ByRef fixeddata As List(Of Byte) = Nothing, Optional ByRef dataleft As List(Of Byte) = Nothing) As Boolean
            'data has to contain: SOH 4 bytes lenght of data EOF
            Dim lo As Integer = data.Count
            'less than total message len=1+4+1 and first element is not SOH and last is not EOF -> ignore the data
            If lo <= 5 Then Return False
            If data(0) <> SOH OrElse data(lo - 1) <> EOF Then
                Return False
            End If

            Dim len As Integer = BitConverter.ToInt32(data.ToArray(), 1)
            'SOH + 4 + data.len + EOF = 1+4+len+1 = len+6
            If len = lo - 6 Then
                'length is correct and the big and end markers are all present
                Return True
            Else
                'len > lo - 6 : we have more data to come
                'len < lo - 6 : we already have more data than needed, and nothing else to come

                'first check that we have enough data to even fix
                If len + 6 > lo - 1 Then
                    'definitely incomplete 
                    Return False
                End If

                'data.count >= len+6
                'we do this to fix a not finished previous message ( possible because of the way we read
                'from underlying network stream
                'first lets see if we can fix it
                If data(4 + len + 1) = EOF And data(4 + len + 2) = SOH Then
                    'might be it
                    'means at position data(4+len +1) we actually have a complete message.
                    'but is the length the same? for everything but the last
                    'message it should be not the same.
                    If Not fixeddata Is Nothing Then
                        fixeddata.AddRange(data.Take(5 + len + 1))
                    End If
                    If Not dataleft Is Nothing Then
                        dataleft.AddRange(data)
                        dataleft.RemoveRange(0, 6 + len)
                    End If

                    Return True
                End If
                'if the length is the same then it means all data is present but the chunked message just has more messages following


                Return len = lo - 6
            End If

        End Function

        'expects message, that's correct, starting with SOH ending with EOF
        Public Shared Function FromByteArray(ByVal data As Byte()) As XMessage
            Return New XMessage(XElement.Parse(Encoding.UTF8.GetString(data, 5, data.Length - 6)))
        End Function

        Public Function ToByteArray() As Byte()
            Dim lst As New List(Of Byte)
            Dim data = Encoding.UTF8.GetBytes(Element.ToString())
            lst.Add(SOH)
            lst.AddRange(BitConverter.GetBytes(data.Length))
            lst.AddRange(data)
            lst.Add(EOF)

            Return lst.ToArray()
        End Function

#Region "key storing - if key is stored then we expect controlled message, if key is not stored then no match was found and we get dangerous message"
        'we actually store Key - ProcessID pair here. It should work.. but on QNX seems like for each process we have just one thread
        'and when we start new process thread id - which gets called from different threads for each message
        'was always the same, so basically we're keeping track on only one key since now. So we need to process id which is unique
        'for each thread even QNX.
        Private Shared mKeys As New Dictionary(Of Integer, KeyValuePair(Of Integer, String))
        'just used for next key generation
        Private Shared mNextKey As Long = 0
#End Region
#End Region


#Region "must be"

        Public Sub New(ByVal xml As XElement)
            Element = xml
        End Sub


#Region "enctryption of outgoing small messages"

        'we could improve security here too - we could use key storage here too with key limited validity
        'but I do not consider this too important, because I expect that client processes should not be
        'able to record the reply traffic to be able to decrypt it offline
        '(they will not have access to the logging file disks)
        '(results in : dangerous process configuration instead of pretending to be someone else)
        Public Shared ReadOnly Property sharedKey As String
            Get
                Return "YOUR_SHARED_KEY"
            End Get
        End Property

        'if enckey=pair(-1,"") then use default sharedkey
        'WARNING: just user the pair returned from Decrypt... as those two parameters! 
        'SO NO: XMessage.Encrypt (mesage,KP (89,"key"))  !!!!
        '(this issue will be maybe addressed in future)
        'currently allowed: KP reply = Decrypt(ref enckey)
        '                   Encrypt (message,index,reply)
        ''' <summary>
        ''' Encrypts the message with particular key, or uses sharedkey
        ''' </summary>
        ''' <param name="text">message body</param>
        ''' <param name="enckey">if value is sharedkey then just sends the text in sharedKey, otherwise with respective key and adds header to use this key in reply (short header)</param>
        ''' <param name="Index"></param>
        ''' <returns></returns>
        Public Shared Function Encrypt(ByVal text As String, Optional enckey As KeyValuePair(Of Integer, String) = Nothing, Optional Index As Integer = Nothing) As XMessage
            Dim ReplyKey As Integer = mNextKey + 1
            mNextKey += 1
            Dim KeyStr As String = Guid.NewGuid().ToString()

            mKeys.Add(ReplyKey, New KeyValuePair(Of Integer, String)(ReplyKey, KeyStr))

            Dim encKeyStr As String = enckey.Value
            Dim encKeyInt As Integer = enckey.Key

            'if not available use Shared
            If encKeyStr = "" Then
                encKeyStr = sharedKey
                encKeyInt = -1
            End If

            Dim encline As String = mHeader + text + mSeparator + ReplyKey.ToString() + "|" + KeyStr

            'if the message is too long then Crypt procedure will raise error - make change
            Try

                encline = encKeyInt.ToString() + mSeparator + Convert.ToBase64String(BrettCrypto.Encrypt0(encline, encKeyStr))

            Catch ex As Exception
                'nothing readable leaves without encryption; the reply key is dropped as well
                encline = ""
                mKeys.Remove(ReplyKey)
            End Try

            Dim e As New XElement("TextMessage")
            e.Add(New XAttribute("text1", encline))
            e.Add(New XAttribute("index", Index))

            Return New XMessage(e)
        End Function
        
        'we decrypt with given key, but if that is shared key then we use concat last mkeys key
        'so in last row there is also the returned key.
        '
        '@text1 text to be decrypted
        'returns null if the message cannot be decrypted
        'returns empty string if the message is decrypted but has different content (fraud, usually)
        Public Function Decrypt(Optional ByRef keyforreply As KeyValuePair(Of Integer, String) = Nothing) As String
            Dim txt As String = ""
            Dim gotval As Boolean = False
            Dim keyy As String = ""
            txt = Element.@text1
            Try

                'the part1 format is here
                'keystorage system : detect if this message was encrypted with ENCKEY or with sharedkey
                ' txt (encrypted) = keyrec + enckey + key + sharedkey in case of previously requested answer
                ' or
                ' txt (encrypted) = -1 + enckey + key + sharedkey : short message without keys but using shared public key
                Dim ky0 As Integer = Integer.Parse(txt.Substring(0, txt.IndexOf(mSeparator)))
                If ky0 = -1 Then
                    'we get this info directly
                    keyy = sharedKey
                Else
                    'we get info from storage
                    keyy = mKeys(ky0).Value
                    mKeys.Remove(ky0)
                End If

                txt = txt.Substring(txt.IndexOf(mSeparator) + mSeparator.Length)
                If keyy <> "" Then txt = BrettCrypto.Decrypt0(Convert.FromBase64String(txt), keyy)

                'if the header does not match after decryption, the message did not come from a trusted client
                If txt.Substring(0, mHeader.Length) = mHeader Then
                    txt = txt.Substring(mHeader.Length)

                    'rest contains SEPARATOR + rnd maxkeys + "|" + keystring
                    Dim ky As Integer = txt.LastIndexOf(mSeparator)
                    keyy = txt.Substring(ky + mSeparator.Length)

                    Dim pos As Integer = keyy.IndexOf("|")
                    ky0 = Integer.Parse(keyy.Substring(0, pos))
                    keyy = keyy.Substring(pos + 1)
                    keyforreply = New KeyValuePair(Of Integer, String)(ky0, keyy)

                    txt = txt.Substring(0, ky)
                    Return txt
                Else
                    'fraud detected
                    Return Nothing
                End If


            Catch
                'unable to decrypt .. do not answer. 
                Return Nothing

            End Try

        End Function

#End Region

#End Region


    End Class

End Namespace
