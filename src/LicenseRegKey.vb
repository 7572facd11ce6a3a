' Keeps license values in two registry keys, one under LocalMachine and one under CurrentUser,
' both named from the license code, a version part and the drive serial number. The constructor
' builds both keys through pGenRegistryKey, which first tries to open a writable group key and
' then falls back to a read-only one. SetValue and DelValue act on whichever keys are open and
' writable. GetValue reads from only one of them, and ElevateValue copies a CurrentUser value into
' the LocalMachine key.
Option Explicit On
Imports Microsoft.Win32
Namespace AlviRio

    Class LicenseRegKey
        Public ReadOnly Property mLicense As License

        ''' <summary>
        ''' Machine-wide key; the flag is True when it could only be opened for reading.
        ''' </summary>
        Friend regkey As RegistryKey = Nothing
        Friend mregkeyIsReadOnly As Boolean
        Friend regkey_cu As RegistryKey = Nothing
        Friend mregkey_cuIsReadOnly As Boolean

        ''' <summary>
        ''' Only the LocalMachine key is written, with the value read back from the CurrentUser key;
        ''' any exception is ignored without a message.
        ''' </summary>
        Public Sub ElevateValue(ByVal keyname As String)
            Try
                If regkey IsNot Nothing AndAlso Not mregkeyIsReadOnly Then
                    regkey.SetValue(keyname, GetValue(keyname, True))
                End If
            Catch ex As Exception
            End Try
        End Sub
        ''' <summary>
        ''' The two writes share one Try, so if the LocalMachine write throws, the CurrentUser write
        ''' is not attempted.
        ''' </summary>
        Public Sub SetValue(ByVal keyname As String, ByVal value As String)
            Try
                If regkey IsNot Nothing AndAlso Not mregkeyIsReadOnly Then
                    regkey.SetValue(keyname, value)
                End If

                If regkey_cu IsNot Nothing AndAlso Not mregkey_cuIsReadOnly Then
                    regkey_cu.SetValue(keyname, value)
                End If

            Catch ex As Exception
                MessageBoxShow("Can't save license information to the PC", Nothing)
            End Try
        End Sub
        Public Sub DelValue(keyname)
            Try
                If regkey IsNot Nothing AndAlso Not mregkeyIsReadOnly Then
                    ' The False argument makes a missing value a no-op instead of an exception.
                    regkey.DeleteValue(keyname, False)
                End If
                If regkey_cu IsNot Nothing AndAlso Not mregkey_cuIsReadOnly Then
                    regkey_cu.DeleteValue(keyname, False)
                End If

            Catch ex As Exception
                MessageBoxShow("Can't save license information to the PC", Nothing)
            End Try
        End Sub
        Public Sub New(ByVal Lic As License, Optional icodeversion As Integer = -1)
            ' A custom version is kept only when it differs from the options' version; passing the
            ' options' own version, or -1 when that is the options' version, leaves the standard
            ' key name.
            If icodeversion <> Lic.mOptions.iCode_Version Then
                custom_icodeversion = icodeversion
            End If
            mLicense = Lic
            GenRegistryKeys()
            ' AdminElevated is True only when the LocalMachine key opened writable; a free license
            ' or a read-only key gives False.
            If (regkey IsNot Nothing) AndAlso (Not mregkeyIsReadOnly) Then
                ' si podemos leer escribir nuestras clave LocalMachine canDo
                mLicense.AdminElevated = True
            Else
                mLicense.AdminElevated = False
            End If
        End Sub

        ''' <summary>
        ''' Reads from the CurrentUser key when currentUser is True, otherwise from LocalMachine; a
        ''' missing key or any exception yields Nothing.
        ''' </summary>
        Function GetValue(ByVal keyname As String, ByVal currentUser As Boolean) As String
            Try
                If currentUser Then
                    If regkey_cu IsNot Nothing Then Return CStr(regkey_cu.GetValue(keyname))
                    Return Nothing
                Else
                    If regkey IsNot Nothing Then Return CStr(regkey.GetValue(keyname))
                    Return Nothing
                End If

            Catch ex As Exception
                GetValue = Nothing
            End Try
        End Function
        Private Sub GenRegistryKeys()
            Dim op As LicenseOptions = mLicense.mOptions

            ' Free licenses get no keys, so both stay Nothing, writes are skipped and reads return
            ' Nothing.
            If op.Free Then
                Exit Sub
            End If


            pGenRegistryKey(regkey, mregkeyIsReadOnly, True)

            pGenRegistryKey(regkey_cu, mregkey_cuIsReadOnly, False)


        End Sub


        Private custom_icodeversion As Integer = -1
        ''' <summary>
        ''' The ByRef parameters are the class fields passed in, so this fills regkey or regkey_cu
        ''' and its flag directly.
        ''' </summary>
        Private Sub pGenRegistryKey(ByRef regkey As RegistryKey, ByRef isReadOnly As Boolean, ByVal UseLocalMachine As Boolean)
            Dim regKeySoft As RegistryKey = Nothing
            isReadOnly = False
            regkey = Nothing

            Try
                regKeySoft = pGetRegistryGroupKey(UseLocalMachine, True)
            Catch
            End Try


            ' Write access failed, so the group key is reopened read-only and the flag marks it.
            If (regKeySoft Is Nothing) Then
                isReadOnly = True
                Try
                    regKeySoft = pGetRegistryGroupKey(UseLocalMachine, False)
                Catch
                End Try
            End If

            If (regKeySoft Is Nothing) Then
                Exit Sub
            End If
            Dim mName As String = ""
            Dim icodeandversion As String
            ' Custom 0 gives iCode alone; custom 2 with iCode "AB" and serial 31 gives
            ' "{AB-2-1F}"; negative uses the options' naming method.
            If custom_icodeversion >= 0 Then
                If custom_icodeversion = 0 Then
                    icodeandversion = mLicense.mOptions.iCode
                Else
                    icodeandversion = mLicense.mOptions.iCode & "-" & custom_icodeversion.ToString & "-"
                End If
            Else
                icodeandversion = mLicense.mOptions.iCodeAndVersion_ForRegistryKeyname()
            End If

            mName = "{" & icodeandversion & Hex(DriveSerialNumber("")) & "}"

            Try
                ' The subkey is created only with write access and the standard name, so opening a
                ' custom-version key never creates it.
                If Not isReadOnly AndAlso custom_icodeversion < 0 Then
                    regKeySoft.CreateSubKey(mName)
                End If
            Catch
            End Try

            Try
                isReadOnly = False
                regkey = regKeySoft.OpenSubKey(mName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch
            End Try


            ' If the read-write open failed or found nothing, try read-only; a key that does not
            ' exist leaves regkey Nothing.
            If regkey Is Nothing Then
                Try
                    isReadOnly = True
                    regkey = regKeySoft.OpenSubKey(mName, RegistryKeyPermissionCheck.ReadSubTree)
                Catch
                    regkey = Nothing
                End Try
            End If
        End Sub
        ''' <summary>
        ''' Opens MyPasswords.RegistryPath and then RegistryKeyGroupName below the chosen hive, with
        ''' read or read-write permission; any failed open returns Nothing.
        ''' </summary>
        Private Shared Function pGetRegistryGroupKey(Optional ByVal UseLocalMachineRegKey As Boolean = False, Optional ByVal ForWrite As Boolean = False) As Microsoft.Win32.RegistryKey
            Dim mPermissionCheck As RegistryKeyPermissionCheck
            Dim regkey As RegistryKey

            If ForWrite Then
                mPermissionCheck = RegistryKeyPermissionCheck.ReadWriteSubTree
            Else
                mPermissionCheck = RegistryKeyPermissionCheck.ReadSubTree
            End If

            If UseLocalMachineRegKey Then
                Try
                    regkey = Registry.LocalMachine
                Catch ex As Exception
                    Return Nothing
                End Try
            Else
                Try
                    regkey = Registry.CurrentUser
                Catch
                    Return Nothing
                End Try
            End If
            Try
                ' Creation is attempted even for read access and its failure is ignored, so an
                ' existing path can still be opened.
                regkey.CreateSubKey(MyPasswords.RegistryPath, mPermissionCheck)
            Catch
            End Try

            Try

                regkey = regkey.OpenSubKey(MyPasswords.RegistryPath, mPermissionCheck)
            Catch
                Return Nothing
            End Try
            Try
                regkey.CreateSubKey(MyPasswords.RegistryKeyGroupName)
            Catch ex As Exception
            End Try

            Try
                regkey = regkey.OpenSubKey(MyPasswords.RegistryKeyGroupName, mPermissionCheck)
            Catch ex As Exception
                Return Nothing
            End Try
            Return regkey
        End Function
    End Class
End Namespace
