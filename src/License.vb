Imports System.Globalization
Imports AlviRio.XProtocol

Namespace AlviRio
''' <summary>
''' One licence of a plug-in: its activation key, its trial and its network status. The licences of
''' each License MY are kept in a collection under their iCodes.
''' </summary>
Friend Class License
    Enum ServerStatus
        NotYetInit
        LicenseOK
        OldLicenseOK
        NoOldLicense
        NoLicense
        RunOutOfLicense
        LicensesAreLocked
        LicenseAreLockedByUserAtOtherPC
        OldLevelLicenseFound
    End Enum

    Enum TrialMode
        ''' <summary>TrialLimit days from the first use, kept in the registry.</summary>
        RegistryRead
        ''' <summary>While the drawing holds fewer than TrialLimit objects in model space.</summary>
        ModelSpaceCount
    End Enum

    Private Const const_NetworkKey As String = "Network License"
    Friend Const const_KeyName As String = "ActivationKey"
    Private Const const_TrialStartName As String = "TrialStart"
    Private Const const_TrialEndName As String = "TrialEnd"

    Public mOptions As LicenseOptions
    Private mLicense_MY As Object
    Private mRegKey As LicenseRegKey
    Public mActivationKey As String = ""
    Public AdminElevated As Boolean
    Public IsAutomaticallyCreatedByLicenseExtension As Boolean

    Public Status As ServerStatus = ServerStatus.NotYetInit
    Public RequestMsg As String = ""
    Public ServerDownAllow As Double
    Public MaxHoursToUse As Double
    Public StartUsageTime As Date
    Public RunCountAfter As Integer
    Public lockedTimePending As Double

    Public Shared mCollection As Collection
    Private Shared mCollections As New Dictionary(Of String, Collection)
    Public Shared frmActivateApps_Is_On_Suppress_Notification As Boolean

    Public Shared Event NetworkLicenseChanged2(lic As License)
    Public Shared Event MapWithLicenseManagerAppsDone2(fromLicenseClass As Boolean)

    Shared Sub New()
        AddHandler LicenseManagerApp.GenerateDone, Sub() MapWithLicenseManagerApps2(False)
    End Sub

    Sub New(options As LicenseOptions)
        mOptions = options
        mLicense_MY = MyPasswords.mLicense_MY
        Dim col = LicenseCollection(mLicense_MY)
        If Not options.Free Then
            If col.Contains(options.iCode) Then col.Remove(options.iCode)
            col.Add(Me, options.iCode)
        Else
            col.Add(Me)
        End If
        ReInitElevatedLicense()
    End Sub

    ''' <summary>The licences of a License MY, keyed by iCode.</summary>
    Shared Function LicenseCollection(mLicense_MY As Object) As Collection
        Dim pass = MyPasswords.Get_const_Password_WithoutSwitch(mLicense_MY)
        If pass Is Nothing Then pass = MyPasswords.const_Password
        Return CollectionFor(pass)
    End Function

    Private Shared Function CollectionFor(pass As String) As Collection
        If Not mCollections.ContainsKey(pass) Then mCollections.Add(pass, New Collection)
        Return mCollections(pass)
    End Function

    Shared Sub After_License_MY_Loaded()
        mCollection = CollectionFor(MyPasswords.const_Password)
        LicenseManagerApp.LicenseMYSwitched()
        AppBundle.LicenseMYSwitched()
    End Sub

    Function My_mLicense_MY() As Object
        Return mLicense_MY
    End Function

    ReadOnly Property Name As String
        Get
            Return mOptions.ProductName
        End Get
    End Property

    ReadOnly Property Version As Version
        Get
            Return mOptions.ProductVersion
        End Get
    End Property

    Property ActivationKey As String
        Get
            Return mActivationKey
        End Get
        Set(value As String)
            mActivationKey = value
            mRegKey.SetValue(const_KeyName, value)
        End Set
    End Property

    ReadOnly Property IsNetworkLicense As Boolean
        Get
            Return mActivationKey = const_NetworkKey
        End Get
    End Property

    ''' <summary>The key stands in the machine hive, for all users.</summary>
    ReadOnly Property ForAllUser As Boolean
        Get
            Return mRegKey.GetValue(const_KeyName, False) <> ""
        End Get
    End Property

    Sub ReInitElevatedLicense()
        mRegKey = New LicenseRegKey(Me)
        mActivationKey = RegValue(const_KeyName)
        If mActivationKey Is Nothing Then mActivationKey = ""
    End Sub

    Private Function RegValue(keyname As String) As String
        Dim v = mRegKey.GetValue(keyname, True)
        If v = "" Then v = mRegKey.GetValue(keyname, False)
        Return v
    End Function

    ''' <summary>
    ''' const_Licensed when licensed. checkServer asks the licence server for a network licence,
    ''' showConnecting shows the connecting box meanwhile, and showActivation offers the activation
    ''' dialog when not licensed.
    ''' </summary>
    Function Licensed(checkServer As Boolean, showConnecting As Boolean, showActivation As Boolean) As String
        If mOptions.Free Then Return MyPasswords.const_Licensed
        Dim ok As Boolean
        If IsNetworkLicense Then
            If checkServer Then
                Dim c2s = Connect2Server.GetConnect2Server(Me)
                ok = c2s.Check(Me, showConnecting AndAlso Not c2s.IsInFrozenAttempt())
            Else
                ok = Status = ServerStatus.LicenseOK OrElse Status = ServerStatus.OldLicenseOK
            End If
        Else
            ok = MyPasswords.CheckKeyGen(ActivationKey, mOptions.iCode, mOptions.iCode_Version)
        End If
        If ok Then Return MyPasswords.const_Licensed
        If showActivation Then
            EnterActivationKey("", 0)
            Return Licensed(False, False, False)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' const_Licensed while the trial holds. daysLeft is below 0 once a day trial has expired, and
    ''' elapsed tells that its first use was recorded before this call.
    ''' </summary>
    Function TrialOK(ByRef daysLeft As Integer, ByRef elapsed As Boolean) As String
        If mOptions.TrialMode = TrialMode.ModelSpaceCount Then
            ' Without the host's application object there is no drawing to count.
            If mOptions.AcadAppCOM Is Nothing OrElse mOptions.AcadAppCOM.ActiveDocument.ModelSpace.Count < mOptions.TrialLimit Then Return MyPasswords.const_Licensed
            Return ""
        End If
        Dim start = RegValue(const_TrialStartName)
        elapsed = start <> ""
        If Not elapsed Then
            start = Now.ToBinary.ToString
            mRegKey.SetValue(const_TrialStartName, start)
        End If
        daysLeft = mOptions.TrialLimit - (Now - Date.FromBinary(Long.Parse(start))).Days
        Dim extended = RegValue(const_TrialEndName)
        If extended <> "" Then daysLeft = Math.Max(daysLeft, (Date.FromBinary(Long.Parse(extended)) - Now.Date).Days)
        If daysLeft < 0 Then Return ""
        Return MyPasswords.const_Licensed
    End Function

    ''' <summary>
    ''' A trial extension key holds the new end (yyyy-MM-dd), then "|", this device and the iCode,
    ''' decrypted as CheckKeyGen decrypts activation keys. With the end first, CheckKeyGen refuses it as
    ''' an activation key. Returns the new end, or "".
    ''' </summary>
    Function LicenseExtendedTo(key As String) As String
        Try
            Dim text = BrettCrypto.Decrypt(key, "YOUR_KEYGEN_KEY")
            If text.Substring(10) <> "|" & MyPasswords.ComputerID() & mOptions.iCode Then Return ""
            Dim newEnd = Date.ParseExact(text.Substring(0, 10), "yyyy-MM-dd", CultureInfo.InvariantCulture)
            mRegKey.SetValue(const_TrialEndName, newEnd.ToBinary.ToString)
            Return newEnd.ToString("yyyy-MM-dd")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Sub Deactivate()
        mRegKey.DelValue(const_KeyName)
        mActivationKey = ""
    End Sub

    ReadOnly Property NetworkStatus As ServerStatus
        Get
            Return Status
        End Get
    End Property

    ''' <summary>The user's text for a status; the current one when none is given.</summary>
    Function NetworkStatus2Text(Optional status As ServerStatus? = Nothing) As String
        If Not status.HasValue Then status = Me.Status
        Select Case status.Value
            Case ServerStatus.NotYetInit
                Return "Waiting for the license server."
            Case ServerStatus.LicenseOK
                Return "Network license received."
            Case ServerStatus.OldLicenseOK
                Return "Network license kept from the last connection to the server."
            Case ServerStatus.NoOldLicense
                Return "No answer from the license server, and no license kept from an earlier connection."
            Case ServerStatus.NoLicense
                Return "The license server has no license for this app."
            Case ServerStatus.RunOutOfLicense
                Return "All network licenses of this app are in use."
            Case ServerStatus.LicensesAreLocked
                Return "The licenses are locked for " & lockedTimePending.ToString & " more minutes."
            Case ServerStatus.LicenseAreLockedByUserAtOtherPC
                Return "The license is locked by this user at another PC."
            Case Else
                Return "The license server holds a license of an older version of this app."
        End Select
    End Function

    Sub EnterActivationKey(key As String, hwnd As Long)
        EnterActivationKey(Nothing, key, hwnd)
    End Sub

    Sub EnterActivationKey(LApp As LicenseManagerApp, key As String, hwnd As Long)
        Using f As New frmActivate
            f.LApp = LApp
            f.mLicense = Me
            If key <> "" Then f.txAK.Text = key
            If hwnd = 0 Then f.ShowDialog() Else f.ShowDialog(New HwndOwner(hwnd))
        End Using
    End Sub

    Private Class HwndOwner
        Implements IWin32Window
        Private hwnd As IntPtr
        Sub New(hwnd As Long)
            Me.hwnd = New IntPtr(hwnd)
        End Sub
        ReadOnly Property Handle As IntPtr Implements IWin32Window.Handle
            Get
                Return hwnd
            End Get
        End Property
    End Class

    Shared Sub networkLicenseChangedRaise(msg As String, lic As License)
        RaiseEvent NetworkLicenseChanged2(lic)
        If msg <> "" AndAlso Not frmActivateApps_Is_On_Suppress_Notification AndAlso Not Connect2Server.ActiveConnect2Server.freezeNotification Then
            MessageBoxShow(msg, Nothing)
        End If
    End Sub

    ''' <summary>Reads the apps list again; MapWithLicenseManagerAppsDone2 comes when the apps are linked.</summary>
    Shared Sub MapWithLicenseManagerApps(Optional RunAsync As Boolean = False, Optional ForceRefresh As Boolean = False)
        LicenseManagerApp.Generate(RunAsync, ForceRefresh)
    End Sub

    ''' <summary>
    ''' Links each licence with its apps and its bundle, and each app with its bundle, by name.
    ''' fromMapDone is True when the apps dialog asks; then no event is raised.
    ''' </summary>
    Shared Sub MapWithLicenseManagerApps2(fromMapDone As Boolean)
        Dim apps As New List(Of LicenseManagerApp)
        If LicenseManagerApp.mCollection IsNot Nothing Then apps = LicenseManagerApp.mCollection
        Dim bundles As New List(Of AppBundle)
        If AppBundle.Collection IsNot Nothing Then bundles = AppBundle.Collection
        For Each app In apps
            Dim lic As License = BestMatch(app.Name, mCollection)
            If lic IsNot Nothing Then
                app.AssocLicense = lic
                If Not lic.mOptions.AssocLicenseManagerApp.Contains(app) Then lic.mOptions.AssocLicenseManagerApp.Add(app)
            End If
        Next
        For Each bundle In bundles
            Dim lic As License = BestMatch(bundle.AppName, mCollection)
            If lic IsNot Nothing Then
                lic.mOptions.AssocBundle = bundle
                bundle.AssocLicense = lic
            End If
            Dim app As LicenseManagerApp = BestMatch(bundle.AppName, apps)
            If app IsNot Nothing Then
                app.AssocBundle = bundle
                bundle.AssocLicenseManagerApp = app
            End If
        Next
        If Not fromMapDone Then RaiseEvent MapWithLicenseManagerAppsDone2(True)
    End Sub

    ''' <summary>The licence or app whose Name matches best, at 80 or more as MapWithInstalledApps asks.</summary>
    Private Shared Function BestMatch(name As String, items As IEnumerable) As Object
        Dim maxMatch As Double = -1
        Dim best As Object = Nothing
        For Each item In items
            Dim match As Double = MatchTexts(name, item.Name, False, {MatchAppsNameShouldOmitThisText})
            If match >= 80 AndAlso match > maxMatch Then
                maxMatch = match
                best = item
            End If
        Next
        Return best
    End Function

    ''' <summary>Returns all licences, then points the active Connect2Server at the new address and saves it.</summary>
    Shared Sub SetNetworkLicenseAddress(server As String, port As String)
        Dim c2s = Connect2Server.ActiveConnect2Server
        c2s.ReturnAllLicenses()
        If c2s.mMessenger IsNot Nothing Then c2s.mMessenger.Disconnect()
        c2s.ServerAddress = server
        c2s.PortNumber = port
        c2s.Save()
    End Sub

    Shared Function CheckLicenseForApps_Version(minVersion As String, exePath As String) As Boolean
        Return New Version(FileVersionInfo.GetVersionInfo(exePath).FileVersion) >= New Version(minVersion)
    End Function
End Class
End Namespace
