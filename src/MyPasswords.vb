Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports AlviRio.XProtocol
Namespace AlviRio
Class MyPasswords
    ''' <summary>
    ''' Constant password that CheckPass compares against and that Load_License_MY_1 hands to each
    ''' loaded license object's GetMy call.
    ''' </summary>
    Public Const yourPass As String = "YOUR_PLUGIN_PASSWORD"
    Public Shared Function CheckPass(pass As String) As Boolean
        If pass = yourPass Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' mAssemblies caches one license object per lowercase DLL file name, mAssemblies2 maps each
    ''' license's password to the path it was loaded from (first path wins), and mLicense_MYs maps
    ''' passwords to license objects so Switch_License_My can swap between them.
    ''' </summary>
    Private Shared mAssemblies As Dictionary(Of String, Object)
    Private Shared mAssemblies2 As Dictionary(Of String, String)
    Friend Shared mLicense_MYs As Dictionary(Of String, Object)
    Friend Shared mLicense_MY As Object = Nothing
    ''' <summary>
    ''' Drops every cached license object and path, then rebuilds everything from the DLLs currently
    ''' on disk, leaving the last one loaded active.
    ''' </summary>
    Friend Shared Sub ResetAll()
        mAssemblies = Nothing
        mLicense_MYs = Nothing
        mLicense_MY = Nothing
        mAssemblies2 = Nothing
        LoadAllCurrentLicenseMYs()
    End Sub
    ''' <summary>
    ''' Runs once before the class is first used, so the properties below already reflect any
    ''' license DLLs found next to this assembly.
    ''' </summary>
    Shared Sub New()
        LoadAllCurrentLicenseMYs()
    End Sub

    ''' <summary>
    ''' Registers the no-license state first, under the built-in default passwords. Then it loads
    ''' each "License MY*.dll" found beside the executing assembly in turn. The last file that loads
    ''' successfully stays active.
    ''' </summary>
    Private Shared Sub LoadAllCurrentLicenseMYs()
        mAssemblies = New Dictionary(Of String, Object)
        mAssemblies2 = New Dictionary(Of String, String)
        mLicense_MYs = New Dictionary(Of String, Object)
        mLicense_MY = Nothing
        Load_License_MY(mLicense_MY)
        Dim folder = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
        Dim arr As String()
        arr = {}
        ' A missing or unreadable folder leaves arr empty, so only the default entry is
        ' registered.
        Try
            arr = Directory.GetFiles(folder, "License MY*.dll")
        Catch ex As Exception
        End Try


        For Each filepath As String In arr
            Load_License_MY_FromFile(filepath)
        Next
    End Sub

    ''' <summary>
    ''' Reverse lookup by reference identity: returns the first password key whose stored object is
    ''' this exact instance. It returns Nothing when no key matches, and passing Nothing matches the
    ''' default entry registered with no license object.
    ''' </summary>
    Shared Function Get_const_Password_WithoutSwitch(mLicense_MY As Object) As Object

        For Each key In mLicense_MYs.Keys
            If mLicense_MYs.Item(key) Is mLicense_MY Then
                Return key
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' An empty path reverts to built-in defaults. A path without a drive separator is resolved
    ''' against this assembly's directory. A file name already in the cache reuses its existing
    ''' instance instead of loading the assembly again.
    ''' </summary>
    Shared Function Load_License_MY_FromFile(filepath As String) As Boolean
        If filepath = "" Then
            Load_License_MY(Nothing)
            Return True
        End If
        Dim mytype = ""
        Dim mCodePath = ""
        Try
            Dim onlyfilename = Path.GetFileName(filepath).ToLower()
            If filepath.Contains(":/") OrElse filepath.Contains(":\") Then
            Else
                Dim ap = New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
                filepath = Path.Combine(ap.DirectoryPath, filepath)
            End If
            If mAssemblies.ContainsKey(onlyfilename) Then
                mLicense_MY = mAssemblies.Item(onlyfilename)
            Else
                ' mCodePath records which step was running, so the error message can say whether
                ' loading the assembly or finding the type failed.
                mCodePath = "Code line: ass = System.Reflection.Assembly.UnsafeLoadFrom(filepath)"
                Dim ass = System.Reflection.Assembly.UnsafeLoadFrom(filepath)

                mytype = "License_MY.MyPasswords"
                mCodePath = "Code line: T = ass.GetType(" & mytype & ")"
                Dim t = ass.GetType(mytype)
                ' A DLL without the expected type switches to the defaults, so the Load_License_MY
                ' call below runs again with mLicense_MY already Nothing.
                If t Is Nothing Then
                    Load_License_MY(Nothing)
                Else
                    mLicense_MY = Activator.CreateInstance(t)
                    mAssemblies.Add(onlyfilename, mLicense_MY)
                End If
            End If
            Load_License_MY(mLicense_MY)

            ' const_Password now reflects the license just loaded, so each license password is
            ' linked to the file that supplied it.
            If Not mAssemblies2.ContainsKey(const_Password) Then
                mAssemblies2.Add(const_Password, filepath)
            End If
            Return True
        Catch ex As Exception
            md_Commons.MessageBoxShow("Error loading License MY dll file: " & ex.Message & vbCrLf & mCodePath & vbCrLf & vbCrLf & filepath, Nothing)
            Load_License_MY(Nothing)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Without an argument, this looks up the file of the currently active license. An unknown
    ''' password or the default state without a file gives Nothing.
    ''' </summary>
    Friend Shared Function GetLicenseMYFilePath(Optional pass As String = Nothing) As String
        If pass Is Nothing Then
            pass = const_Password
        End If
        If mAssemblies2.ContainsKey(pass) Then
            Return mAssemblies2.Item(pass)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Makes LicenseMY active and decodes its values. It then registers it under the password those
    ''' values produce, and also under the AutoLisp password when that differs. A password that is
    ''' already registered keeps its earlier object.
    ''' </summary>
    Shared Sub Load_License_MY(LicenseMY As Object)
        mLicense_MY = LicenseMY
        Load_License_MY_1()
        Dim key = const_Password
        If mLicense_MYs.ContainsKey(key) Then
            Exit Sub
        Else
            mLicense_MYs.Add(key, mLicense_MY)
            If key <> const_Password_AutoLisp Then
                mLicense_MYs.Add(const_Password_AutoLisp, mLicense_MY)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when key already names the active license. An unknown key makes the Item lookup
    ''' throw, which drops back to the built-in defaults.
    ''' </summary>
    Shared Sub Switch_License_My(key As String)
        If key = MyPasswords.const_Password Then
            Exit Sub
        End If
        Try
            Load_License_MY(mLicense_MYs.Item(key))
        Catch ex As Exception
            Load_License_MY(Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the shared fields from the active license object through a late-bound GetMy call that
    ''' returns a positional list. Indexes 0, 1, 8, 9, 15, 16 and 19 hold encrypted text. The other
    ''' indexes are used as they are. Any failure clears mLicense_MY, so every property falls back
    ''' to its default.
    ''' </summary>
    Private Shared Sub Load_License_MY_1()

        If mLicense_MY Is Nothing Then
        Else

            Dim ls As New List(Of Object)

            Try
                Try
                    ' When GetMy itself throws, the method returns at once, without reaching
                    ' After_License_MY_Loaded at the end.
                    mLicense_MY.GetMy(yourPass, ls)
                Catch ex As Exception
                    mLicense_MY = Nothing
                    Exit Sub
                End Try

                Dim k0 As String = ls(0)
                Dim k1 As String = ls(1)

                mLogo = ls(2)
                mconst_portnumber_prefix = ls(3)
                mconst_portnumber_maxRange = ls(4)
                mconst_portnumber_fordashboard_maxRange = ls(5)
                mconst_portnumber_fordashboard_minRange = ls(6)
                mLicenseServer_PublicDocumentFolderName = ls(7)

                Dim k8 As String = ls(8)
                Dim k9 As String = ls(9)
                mComputerID = ls(10)
                mLicenseConfigPath = ls(11)
                mAlviRio_Name = ls(12)
                mAlviRio_Email = ls(13)
                mComputerID_SingleLicense = ls(14)

                Dim k15 As String = ls(15)
                Dim k16 As String = ls(16)
                mconst_Package_CompanyDetail_Wildcard = ls(17)
                mconst_Activate_Apps_CommandName = ls(18)

                Dim key As String

                ' Index 19 is optional: a shorter list leaves k19 unset, its decryption below
                ' fails silently, and the previous download link is kept.
                Dim k19 As String
                Try
                    k19 = ls(19)
                Catch ex As Exception

                End Try

                key = "YOUR_DECRYPT_KEY"
                mconst_Password_Lisp = BrettCrypto.Decrypt(k16, key)
                mconst_Licensed_Lisp = BrettCrypto.Decrypt(k15, key)
                mconst_Licensed = BrettCrypto.Decrypt(k0, key)
                mconst_Password = BrettCrypto.Decrypt(k1, key)

                mRegistryKeyGroupName = BrettCrypto.Decrypt(k9, key)
                mRegistryPath = BrettCrypto.Decrypt(k8, key)

                Try
                    mAllAppTxtDownloadLink = BrettCrypto.Decrypt(k19, key)
                Catch ex As Exception

                End Try
                ' %appdata% and %programdata% are replaced case-insensitively with the current
                ' user's and the machine-wide application data folders.
                If mAllAppTxtDownloadLink <> "" Then
                    mAllAppTxtDownloadLink = Replace(mAllAppTxtDownloadLink, "%appdata%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), , , CompareMethod.Text)
                    mAllAppTxtDownloadLink = Replace(mAllAppTxtDownloadLink, "%programdata%", System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), , , CompareMethod.Text)
                End If

            Catch ex As Exception
                mLicense_MY = Nothing
            End Try
        End If

        License.After_License_MY_Loaded()

    End Sub
    ''' <summary>
    ''' Backing values decoded from the active license. Each public property below returns a
    ''' built-in default while no license object is loaded, and most also do so when the stored
    ''' value is empty.
    ''' </summary>
    Private Shared mLogo As Bitmap
    Private Shared mconst_portnumber_prefix As String
    Private Shared mconst_portnumber_maxRange As String
    Private Shared mconst_portnumber_fordashboard_maxRange As Integer
    Private Shared mconst_portnumber_fordashboard_minRange As Integer
    Private Shared mLicenseServer_PublicDocumentFolderName As String
    Private Shared mRegistryPath As String
    Private Shared mRegistryKeyGroupName As String
    Private Shared mComputerID As String
    Private Shared mLicenseConfigPath As String
    Private Shared mAlviRio_Name As String
    Private Shared mAlviRio_Email As String
    Private Shared mComputerID_SingleLicense As String
    Private Shared mAllAppTxtDownloadLink As String = "https://alvirio.com/All%20Apps.txt"
    Private Shared mconst_Licensed As String
    Private Shared mconst_Password As String
    Private Shared mconst_Licensed_Lisp As String
    Private Shared mconst_Password_Lisp As String
    Private Shared mconst_Package_CompanyDetail_Wildcard As String
    Private Shared mconst_Activate_Apps_CommandName As String

    ''' <summary>
    ''' Returns a built-in text only while the default branding is in effect. With a licensed name,
    ''' it returns an empty string.
    ''' </summary>
    Friend Shared ReadOnly Property MatchAppsNameShouldOmitThisText As String
        Get
            If mLicense_MY Is Nothing OrElse mAlviRio_Name = "" Then
                Return "FENROTOR"
            Else
                Return ""
            End If
        End Get
    End Property
    Public Shared ReadOnly Property AlviRio_Name As String
        Get
            If mLicense_MY Is Nothing OrElse mAlviRio_Name = "" Then
                Return "FENROTOR World"
            Else
                Return mAlviRio_Name
            End If
        End Get
    End Property
    ''' <summary>
    ''' Acts only in the unlicensed state. It opens the site derived from the contact email through
    ''' the shell, and any failure to launch is ignored.
    ''' </summary>
    Shared Sub LogoClick()
        If mLicense_MY Is Nothing Then
            Try
                Dim url As String = WebPageFromEmail()
                Dim psi As New ProcessStartInfo
                psi.FileName = url
                psi.UseShellExecute = True
                Process.Start(psi)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Shared Function WebPageFromEmail() As String
        Dim email = AlviRio_Email
        Try
            Return "https://" & email.Substring(email.IndexOf("@") + 1)
        Catch ex As Exception
        End Try
        Return ""
    End Function
    Public Shared ReadOnly Property AlviRio_Email As String
        Get
            If mLicense_MY Is Nothing OrElse mAlviRio_Email = "" Then
                Return "info@alvirio.com"
            Else
                Return mAlviRio_Email
            End If
        End Get
    End Property
    Public Shared ReadOnly Property AllAppsTxtDownloadLink As String
        Get
            If mLicense_MY Is Nothing Then
                Return "https://alvirio.com/All%20Apps.txt"
            Else
                Return mAllAppTxtDownloadLink
            End If
        End Get
    End Property
    Public Shared ReadOnly Property const_Licensed As String
        Get
            If mLicense_MY Is Nothing OrElse mconst_Licensed = "" Then
                Return "YOUR_LICENSED_CODE"
            Else
                Return mconst_Licensed
            End If
        End Get
    End Property
    Public Shared ReadOnly Property const_Password As String
        Get
            If mLicense_MY Is Nothing OrElse mconst_Password = "" Then
                Return "YOUR_DEFAULT_PASSWORD"
            Else
                Return mconst_Password
            End If
        End Get
    End Property
    Public Shared ReadOnly Property const_Password_AutoLisp As String
        Get
            If mLicense_MY Is Nothing OrElse mconst_Password_Lisp = "" Then
                Return "YOUR_AUTOLISP_PASSWORD"
            Else
                Return mconst_Password_Lisp
            End If
        End Get
    End Property
    Public Shared ReadOnly Property const_Package_CompanyDetail_Wildcard As String
        Get
            If mLicense_MY Is Nothing OrElse mconst_Package_CompanyDetail_Wildcard = "" Then
                Return "*fenrotor world*"
            Else
                Return mconst_Package_CompanyDetail_Wildcard
            End If
        End Get
    End Property
    Public Shared ReadOnly Property const_portnumber_prefix As String
        Get
            If mLicense_MY Is Nothing OrElse mconst_portnumber_prefix = "" Then
                Return "567"
            Else
                Return mconst_portnumber_prefix
            End If
        End Get
    End Property
    ''' <summary>
    ''' The stored value is text and is converted to Integer here. Unlike the string properties, an
    ''' empty stored value does not fall back to 50.
    ''' </summary>
    Public Shared ReadOnly Property const_portnumber_maxRange As Integer
        Get
            If mLicense_MY Is Nothing Then
                Return 50
            Else
                Return mconst_portnumber_maxRange
            End If
        End Get
    End Property
    Public Shared ReadOnly Property LicenseServer_PublicDocumentFolderName As String
        Get
            If mLicense_MY Is Nothing OrElse mLicenseServer_PublicDocumentFolderName = "" Then
                Return "JTBW License Server"
            Else
                Return mLicenseServer_PublicDocumentFolderName
            End If
        End Get
    End Property
    Public Shared ReadOnly Property const_portnumber_fordashboard_maxRange As Integer
        Get
            If mLicense_MY Is Nothing Then
                Return 99
            Else
                Return mconst_portnumber_fordashboard_maxRange
            End If
        End Get
    End Property
    Public Shared ReadOnly Property const_portnumber_fordashboard_minRange As Integer
        Get
            If mLicense_MY Is Nothing Then
                Return 90
            Else
                Return mconst_portnumber_fordashboard_minRange
            End If
        End Get
    End Property

    ''' <summary>
    ''' Falls back to a file named after this assembly plus ".dll", inside a shared-files folder
    ''' under the machine-wide application data folder, when no license supplies a path.
    ''' </summary>
    Public Shared ReadOnly Property LicenseConfigPath As String
        Get
            Dim v = ""
            If mLicense_MY IsNot Nothing Then v = mLicenseConfigPath
            If v = "" Then
                v = Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData), _
                                   "FENROTOR World", "Shared Files", GetType(MyPasswords).Assembly.GetName.Name & ".dll")
            End If
            Return v
        End Get
    End Property

    Public Shared ReadOnly Property Logo As Bitmap
        Get
            If mLicense_MY Is Nothing OrElse mLogo Is Nothing Then
                Return My.Resources.alvirio64x64_transparent
            Else
                Return mLogo
            End If
        End Get
    End Property
    ''' <summary>
    ''' Rewrites the label's built-in email, name and site into the current values, then marks each
    ''' value found as a link. Both the email and the name links carry "email" as their data, and
    ''' the site link carries "webpage".
    ''' </summary>
    Public Shared Sub SetLinks(lb As LinkLabel)
        Dim s = "info@alvirio.com"
        Dim w = "https://alvirio.com"
        Dim s2 = AlviRio_Email
        Dim w2 = AlviRio_Name
        Dim w3 = WebPageFromEmail()
        lb.Links.Clear()
        lb.Text = lb.Text.Replace(s, s2)
        lb.Text = lb.Text.Replace("FENROTOR World", w2)
        lb.Text = lb.Text.Replace(w, w3)
        Dim p As Integer
        ' On runtimes other than .NET Framework, when the text starts with the default name and
        ' spans lines, the link starts below are shifted left: by 2 for the email and by 1 for the
        ' name and site.
        Dim notframeworkString As Boolean = Not RuntimeInformation.FrameworkDescription.StartsWith(".NET Framework")

        p = lb.Text.IndexOf(s2)
        If notframeworkString And lb.Text.StartsWith("FENROTOR") And lb.Text.Contains(vbCrLf) Then
            p -= 2
        End If
        If Not p < 0 Then
            lb.Links.Add(p, s2.Length, "email")
        End If

        ' Searching for the name with spaces on both sides avoids matching it inside longer words.
        ' The link then starts at p + 1 to skip the leading space.
        p = lb.Text.IndexOf(" " & w2 & " ")
        If notframeworkString And lb.Text.StartsWith("FENROTOR") And lb.Text.Contains(vbCrLf) Then
            p -= 1
        End If
        If Not p < 0 Then
            lb.Links.Add(p + 1, w2.Length, "email")
        End If

        p = lb.Text.IndexOf(w3)
        If notframeworkString And lb.Text.StartsWith("FENROTOR") And lb.Text.Contains(vbCrLf) Then
            p -= 1
        End If
        If Not p < 0 Then
            lb.Links.Add(p, w3.Length, "webpage")
        End If

    End Sub
    Public Shared ReadOnly Property RegistryPath As String
        Get
            ' For a String, "= Nothing" is also true for an empty string, so an empty decoded
            ' value uses the default here too.
            If mLicense_MY Is Nothing OrElse mRegistryPath = Nothing Then
                Return "SOFTWARE\\" & "CLASSES"
            Else
                Return mRegistryPath
            End If
        End Get
    End Property

    Public Shared ReadOnly Property RegistryKeyGroupName As String
        Get
            If mLicense_MY Is Nothing OrElse mRegistryKeyGroupName = Nothing Then
                Return "AutoLispFile"
            Else
                Return mRegistryKeyGroupName
            End If
        End Get
    End Property


    ''' <summary>
    ''' The activation key decrypts to computer ID followed by app code and an optional "." plus
    ''' version. Example: ID "PC-123", code "AB", decrypted "PC-123AB.3" leaves ".3", so ver is 3
    ''' and the result is 3 &gt;= versionnumber. An empty key, a prefix that does not match, or a
    ''' decryption error returns False.
    ''' </summary>
    Friend Shared Function CheckKeyGen(actKey As String, AppCode As String, versionnumber As Integer, Optional targetComputerID As String = Nothing) As Boolean

        Dim skeygen = ""
        Dim ver As Integer

        If actKey = "" Then
            Return False
        End If

        ' Without an explicit target, the key is checked against this machine's ComputerID.
        If targetComputerID Is Nothing Then
            targetComputerID = ComputerID()
        End If

        If skeygen = "" Then
            Dim KEYGENScrambler = "YOUR_KEYGEN_KEY"
            Try
                sKeyGen = BrettCrypto.Decrypt(actKey, KEYGENScrambler)
                If sKeyGen.StartsWith(targetComputerID & AppCode) Then
                    Dim versionString = sKeyGen.Substring((targetComputerID & AppCode).Length)
                    ' No suffix counts as version 0. A suffix that does not start with "." also
                    ' leaves ver at 0.
                    If versionString = "" Then
                        ver = 0
                    ElseIf versionString.StartsWith(".") Then
                        ver = versionString.Trim("."c)
                    End If
                    Return ver >= versionnumber
                Else
                    Return False
                End If

            Catch ex As Exception
                Return False
            End Try
        Else
            Return sKeyGen = actKey
        End If


    End Function
    ''' <summary>
    ''' Lets the active license object produce the key from its own password, ignoring
    ''' versionnumber. An empty result or a failure falls back to KeyGen0. A nonzero version is
    ''' appended as in CheckKeyGen: code "AB" with version 3 becomes "AB.3".
    ''' </summary>
    Public Shared Function KeyGen(ComputerID As String, Code As String, versionnumber As Integer) As String
        Dim res = ""
        If mLicense_MY Is Nothing Then
        Else
            Try
                res = mLicense_MY.KeyGen(ComputerID, Code, mconst_Password)
            Catch ex As Exception
            End Try
        End If
        If res = "" Then
            If versionnumber = 0 Then
                Return md_Commons.KeyGen0(ComputerID, Code)
            Else

                Return md_Commons.KeyGen0(ComputerID, Code & "." & versionnumber.ToString)
            End If

        Else
            Return res
        End If
    End Function


    ''' <summary>
    ''' Same fallback order as KeyGen, without a version. The fallback also upper-cases the computer
    ''' ID before calling KeyGen0_Old.
    ''' </summary>
    Public Shared Function KeyGen_Old(ComputerID As String, Code As String) As String
        Dim res = ""
        If mLicense_MY Is Nothing Then
        Else
            Try
                res = mLicense_MY.KeyGen(ComputerID, Code, mconst_Password)
            Catch ex As Exception
            End Try
        End If
        If res = "" Then
            Return md_Commons.KeyGen0_Old(UCase(ComputerID), Code)
        Else
            Return res
        End If
    End Function

    ''' <summary>
    ''' Without a licensed ID, this is the upper-cased machine name, a hyphen and the drive serial
    ''' number. CheckKeyGen expects this value at the start of a decrypted key.
    ''' </summary>
    Public Shared Function ComputerID() As String
        If mLicense_MY Is Nothing OrElse mComputerID = "" Then
            Return System.Environment.MachineName.ToUpper & "-" & md_Commons.DriveSerialNumber("").ToString
        Else
            Return mComputerID
        End If
    End Function
    Public Shared Function ComputerID_Old() As String
        If mLicense_MY Is Nothing OrElse mComputerID = "" Then
            Return md_Commons.DriveSerialNumber("").ToString
        Else
            Return mComputerID
        End If
    End Function
    ''' <summary>
    ''' UsePCNAme returns the plain machine name even when a license is loaded. Otherwise the
    ''' fallback is the first seven hex digits of the drive serial number.
    ''' </summary>
    Public Shared Function ComputerID_SingleLicense_Old(Optional UsePCNAme As Boolean = False) As String
        If UsePCNAme Then Return System.Environment.MachineName
        If mLicense_MY Is Nothing OrElse mComputerID_SingleLicense = "" Then
            Return Left(Hex(md_Commons.DriveSerialNumber("")), 7)
        Else
            Return mComputerID_SingleLicense
        End If
    End Function
End Class
End Namespace
