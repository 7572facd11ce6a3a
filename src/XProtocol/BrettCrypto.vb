Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace AlviRio.XProtocol
    ''' <summary>
    ''' AES (CBC, PKCS7) with a key taken from the SHA-256 of the key text. The random IV leads the
    ''' encrypted bytes. The text forms carry those bytes as Base64.
    ''' </summary>
    Class BrettCrypto
        ''' <summary>
        ''' Set by DecryptFile when decryption fails, and cleared by ShowErrorMessage.
        ''' </summary>
        Private Shared mLastError As String

        Private Shared Function NewAes(key As String) As Aes
            Dim aes As Aes = Aes.Create()
            Using sha As SHA256 = SHA256.Create()
                ' SHA-256 always gives 32 bytes, so any key text becomes an AES-256 key.
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(key))
            End Using
            Return aes
        End Function

        Public Shared Function Encrypt0(text As String, key As String) As Byte()
            Using aes As Aes = NewAes(key), ms As New MemoryStream
                aes.GenerateIV()
                ' The 16-byte IV goes first so that Decrypt0 can read it back.
                ms.Write(aes.IV, 0, aes.IV.Length)
                ' The CryptoStream is closed before ToArray so that its last padded block is
                ' written. A 5-byte text gives 16 IV bytes plus one 16-byte block: 32 bytes, or 44
                ' Base64 characters.
                Using cs As New CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write)
                    Dim data = Encoding.UTF8.GetBytes(text)
                    cs.Write(data, 0, data.Length)
                End Using
                Return ms.ToArray()
            End Using
        End Function

        Public Shared Function Decrypt0(bytes As Byte(), key As String) As String
            Using aes As Aes = NewAes(key)
                Dim iv(15) As Byte
                ' Input under 16 bytes throws here. A wrong key usually fails the padding check in
                ' TransformFinalBlock and throws too.
                Array.Copy(bytes, iv, 16)
                aes.IV = iv
                Using dec = aes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(dec.TransformFinalBlock(bytes, 16, bytes.Length - 16))
                End Using
            End Using
        End Function

        Public Shared Function Encrypt(text As String, key As String) As String
            Return Convert.ToBase64String(Encrypt0(text, key))
        End Function

        Public Shared Function Decrypt(text As String, key As String) As String
            Return Decrypt0(Convert.FromBase64String(text), key)
        End Function

        ''' <summary>Reads a file that holds the text form of Encrypt. An empty file gives "".</summary>
        Public Shared Function DecryptFile(filepath As String, key As String) As String
            ' Trim drops a trailing newline. A missing file throws from ReadAllText, outside the
            ' Try, so mLastError stays unset.
            Dim text = File.ReadAllText(filepath).Trim()
            If text = "" Then Return ""
            Try
                Return Decrypt(text, key)
            Catch ex As Exception
                mLastError = "Can't read " & filepath & ": " & ex.Message
                ' The message is kept for ShowErrorMessage, and the exception still reaches the
                ' caller.
                Throw
            End Try
        End Function

        ''' <summary>Shows the last error of DecryptFile once.</summary>
        Public Shared Sub ShowErrorMessage()
            If mLastError = "" Then Exit Sub
            Dim msg = mLastError
            ' Cleared before showing, so a second call shows nothing. Nothing and "" both count as
            ' empty in the check above.
            mLastError = Nothing
            MessageBoxShow(msg, Nothing)
        End Sub
    End Class

    ''' <summary>Triple DES (CBC, PKCS7) with the key from the MD5 of the key text, IV in front, Base64.</summary>
    Class CynotiaCrypto
        Private Shared Function NewDes(key As String) As TripleDES
            Dim des As TripleDES = TripleDES.Create()
            Using md5 As MD5 = MD5.Create()
                ' MD5's 16 bytes make a two-key Triple DES key.
                des.Key = md5.ComputeHash(Encoding.UTF8.GetBytes(key))
            End Using
            Return des
        End Function

        Public Shared Function Encrypt(text As String, key As String) As String
            Using des = NewDes(key)
                des.GenerateIV()
                Dim data = Encoding.UTF8.GetBytes(text)
                Dim enc = des.CreateEncryptor().TransformFinalBlock(data, 0, data.Length)
                ' Triple DES has 8-byte blocks, so the IV in front is 8 bytes, not the 16 that
                ' BrettCrypto uses, and the two text forms differ.
                Return Convert.ToBase64String(des.IV.Concat(enc).ToArray())
            End Using
        End Function

        Public Shared Function Decrypt(text As String, key As String) As String
            Dim bytes = Convert.FromBase64String(text)
            Using des = NewDes(key)
                des.IV = bytes.Take(8).ToArray()
                Return Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(bytes, 8, bytes.Length - 8))
            End Using
        End Function
    End Class
End Namespace
