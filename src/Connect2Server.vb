' Keeps one license-server client per license key, caches it in a shared dictionary, and decides
' whether each License may be used. Check is the main entry. It swaps in any messenger found by a
' port search, rates the license locally through license_Check, sends the license request, counts
' unanswered calls and starts a port search after set limits, and can show a modal wait form.
' Server replies reach mMessenger_NewMessageReceived, which sets License statuses, resets the
' request counter and closes the wait form. Licenses granted with a server-down allowance are
' stored encrypted in the config, so they stay usable offline for that many days after the last
' grant date (thatDate).
Namespace AlviRio
Friend Class Connect2Server

    Friend latestAttempt As Date
    ''' <summary>
    ''' Zero means no freeze. In this class only BlueBoxShown sets it, to 1, and IsInFrozenAttempt
    ''' resets values above 90 to 0.
    ''' </summary>
    Friend noserverAttempts As Integer
    Private mLicense_MY
    Private mConfig As LicenseConfig
    Friend ServerAddress As String
    Friend PortNumber As String

    ''' <summary>
    ''' Declared WithEvents, so the Handles clauses below follow whatever messenger is assigned
    ''' here, and setting it to Nothing detaches them.
    ''' </summary>
    Friend WithEvents mMessenger As Connect2ServerMessenger
    Friend Event NewPortFound()

    ''' <summary>
    ''' Seconds. Check multiplies it by 1000 for the wait form's CloseAfter in milliseconds, and
    ''' each disconnect while the form is open adds another 5000 ms.
    ''' </summary>
    Private Const const_waitingforConnect As Integer = 5
    ''' <summary>
    ''' With the license usable, Check starts a port search only after more than 2 seconds and more
    ''' than 10 unanswered calls. Without it, the limits are more than 1 second and more than 5
    ''' calls.
    ''' </summary>
    Private Const const_timetostartSearch1 As Integer = 2
    Private Const const_counttostartSearch1 As Integer = 10
    Private Const const_timetostartSearch0 As Integer = 1
    Private Const const_counttostartSearch0 As Integer = 5
    Private Const const_timebwtSearching As Integer = 5

    ''' <summary>
    ''' A VB Collection keyed by license code, whose item is the number of days (ServerDownAllow)
    ''' that license stays usable without the server, counted from thatDate.
    ''' </summary>
    Private starter_licenses As New Collection
    ''' <summary>
    ''' Set to Now on each grant from the server. It is saved as the first line of the stored
    ''' starter list.
    ''' </summary>
    Private thatDate As Date
    ''' <summary>
    ''' Nothing when no port search is running, and Check uses a non-Nothing value to keep the
    ''' search going.
    ''' </summary>
    Public mSearchersForPort As List(Of Connect2ServerMessenger)

    ''' <summary>
    ''' Keyed by the mLicense_MY object, or by the string "Default" when that is Nothing, because a
    ''' Dictionary rejects a Nothing key.
    ''' </summary>
    Public Shared mConnect2Servers As New Dictionary(Of Object, Connect2Server)

    ''' <summary>
    ''' Set by SearchingForPort_Found. Check moves it into mMessenger on its next call.
    ''' </summary>
    Private mFoundMessenger As Connect2ServerMessenger
    Friend Sub BlueBoxShown()
        latestAttempt = Now()
        noserverAttempts = 1
    End Sub
    ''' <summary>
    ''' Example: after BlueBoxShown, a call 300 seconds later returns True and a call 601 seconds
    ''' later returns False. A count above 90 is cleared to 0 so later calls stay False.
    ''' </summary>
    Friend Function IsInFrozenAttempt() As Boolean
        Dim freezeAttemptYes As Integer = 90
        If noserverAttempts > 0 AndAlso noserverAttempts <= freezeAttemptYes AndAlso Now.Subtract(latestAttempt).TotalSeconds < 600 Then
            Return True
        Else
            If noserverAttempts > freezeAttemptYes Then
                noserverAttempts = 0
            End If
            Return False
        End If

    End Function

    ''' <summary>
    ''' Each cached instance drops its connection and rereads its settings, but stays in the
    ''' dictionary.
    ''' </summary>
    Friend Shared Sub ResetConfigs()
        For Each c2s In mConnect2Servers.Values
            c2s._ResetConfigs()
        Next
    End Sub
    ''' <summary>
    ''' Replacing the dictionary makes the next GetConnect2Server build fresh instances.
    ''' </summary>
    Friend Shared Sub ResetAll()
        For Each c2s In mConnect2Servers.Values
            c2s._ResetAll()
        Next
        mConnect2Servers = New Dictionary(Of Object, Connect2Server)
    End Sub

    ''' <summary>
    ''' ReturnAllLicenses runs first, while mMessenger still exists, so the release message can go
    ''' out before the disconnect.
    ''' </summary>
    Private Sub _ResetAll()
        ReturnAllLicenses()
        If mMessenger IsNot Nothing Then
            mMessenger.Disconnect()
        End If
        starter_licenses = Nothing
        mMessenger = Nothing
        mLicense_MY = Nothing
        waitForm = Nothing
        waitLicense = Nothing
    End Sub
    Private Sub _ResetConfigs()
        If mMessenger IsNot Nothing Then
            mMessenger.Disconnect()
        End If
        mMessenger = Nothing

        ' Settings are reread before the port check and the starter list reload, which both read
        ' state that depends on the config.
        mConfig.pReadSettings(True)

        ' The port must be non-empty, not "0" and start with the prefix. Otherwise it falls back
        ' to the prefix followed by const_portnumber_maxRange as text.
        If PortNumber <> "" AndAlso PortNumber <> "0" AndAlso PortNumber Like MyPasswords.const_portnumber_prefix & "*" Then
        Else
            PortNumber = MyPasswords.const_portnumber_prefix & MyPasswords.const_portnumber_maxRange.ToString
        End If
        starter_licenses_load()
    End Sub

    Public Shared ReadOnly Property ActiveConnect2Server As Connect2Server
        Get
            Return GetConnect2Server(MyPasswords.mLicense_MY)
        End Get
    End Property

    ''' <summary>
    ''' Private, so instances come only from GetConnect2Server, one per key. SetDecimalSymbol runs
    ''' before starter_licenses_load parses day counts with Double.Parse.
    ''' </summary>
    Private Sub New(ByVal mLicense_MY)
        Me.mLicense_MY = mLicense_MY
        mConfig = LicenseConfig.GetConfig(mLicense_MY)

        ServerAddress = mConfig.Config_ServerAddress
        PortNumber = mConfig.Config_PortNumber

        SetDecimalSymbol()

        If PortNumber <> "" AndAlso PortNumber <> "0" AndAlso PortNumber Like MyPasswords.const_portnumber_prefix & "*" Then
        Else
            PortNumber = MyPasswords.const_portnumber_prefix & MyPasswords.const_portnumber_maxRange.ToString
        End If

        starter_licenses_load()
    End Sub
    Public Function mconst_Password() As String
        Return MyPasswords.Get_const_Password_WithoutSwitch(mLicense_MY)
    End Function
    Public Shared Function GetConnect2Server(ByVal License As License) As Connect2Server
        Return GetConnect2Server(License.My_mLicense_MY())
    End Function

    ''' <summary>
    ''' The first request for a key creates the instance and caches it. Later requests return the
    ''' same object.
    ''' </summary>
    Public Shared Function GetConnect2Server(ByVal mLicense_MY) As Connect2Server
        Dim result As Connect2Server
        If mLicense_MY Is Nothing Then
            If mConnect2Servers.ContainsKey("Default") Then
                Return mConnect2Servers("Default")
            End If
            result = New Connect2Server(mLicense_MY)
            mConnect2Servers.Add("Default", result)
            Return result
        End If

        If mConnect2Servers.ContainsKey(mLicense_MY) Then
            Return mConnect2Servers(mLicense_MY)
        End If

        result = New Connect2Server(mLicense_MY)
        mConnect2Servers.Add(mLicense_MY, result)
        Return result
    End Function
    Private Sub starter_licenses_load()
        starter_licenses.Clear()
        Try
            Dim lcode, str As String
            str = ""
            Dim thisLicenseA As String = ""
            str = mConfig.Config_starter_licenses
            ' Nothing stored means an empty list and no message.
            If str = "" Then Exit Sub
            str = XProtocol.CynotiaCrypto.Decrypt(str, "<ENCRYPTION_KEY>")

            Dim strarr() As String
            strarr = str.Split(New String() {vbCrLf}, StringSplitOptions.None)
            Dim lineText As String
            Dim thisLicense() As String
            Dim rs As String
            Dim rd As Double

            Dim ndate As Date = Now

            Dim ld As Long = Long.Parse(strarr(0))
            thatDate = Date.FromBinary(ld)
            ' Entries load only when the saved date is not later than now.
            If Not thatDate.CompareTo(ndate) > 0 Then
                For index As Integer = 1 To strarr.Length - 1
                    lineText = strarr(index)
                    thisLicense = lineText.Split("|")
                    lcode = thisLicense(0)
                    rs = thisLicense(1)
                    rd = Double.Parse(rs)
                    starter_licenses.Add(rd, lcode)
                    thisLicenseA = thisLicenseA & lcode & " for " & rd.ToString & " day; "
                Next
            End If
        Catch ex As Exception
            MessageBoxShow("Can not restore saved licenses.", Nothing)
        End Try
    End Sub
    ''' <summary>
    ''' Writes thatDate, then one line "iCode|days" per license that is LicenseOK or OldLicenseOK,
    ''' has no hour limit and has ServerDownAllow above 0. Days use format "0.#", so 3 becomes "3"
    ''' and 0.5 becomes "0.5".
    ''' </summary>
    Private Sub starter_licenses_save()
        Dim str As String = ""
        Dim rs As String
        str = thatDate.ToBinary().ToString()
        For Each lic As License In License.LicenseCollection(mLicense_MY)
            If lic.Status = License.ServerStatus.LicenseOK OrElse lic.Status = License.ServerStatus.OldLicenseOK Then
                If lic.MaxHoursToUse > 0 Then
                    'valid for limited in hours
                Else
                    rs = lic.mOptions.iCode & "|" & lic.ServerDownAllow.ToString("0.#")
                    If lic.ServerDownAllow > 0 Then
                        str = str & vbCrLf & rs
                    Else
                    End If
                End If
            Else
            End If
        Next
        str = XProtocol.CynotiaCrypto.Encrypt(str, "<ENCRYPTION_KEY>")
        mConfig.Config_starter_licenses = str
    End Sub

    ''' <summary>
    ''' Moves the license through its statuses and returns True only for LicenseOK or OldLicenseOK.
    ''' If the code is missing from the collection, the exception is swallowed, thisLicense stays
    ''' Nothing and the result is False.
    ''' </summary>
    Private Function license_Check(ByVal code As String) As Boolean
        Dim thisLicense As License = Nothing
        Try
            thisLicense = License.LicenseCollection(mLicense_MY)(code)
            ' An unanswered license falls back to the starter list. Example: thatDate Monday noon
            ' with 2 days gives OldLicenseOK until Wednesday noon, after which the entry is
            ' removed.
            If thisLicense.Status = License.ServerStatus.NotYetInit Then
                If starter_licenses.Contains(code) Then
                    Dim serverDownAllow As Double = starter_licenses.Item(code)
                    thisLicense.ServerDownAllow = serverDownAllow
                    Dim thatthatDate As Date = thatDate.AddDays(serverDownAllow)
                    If thatthatDate > Now Then
                        thisLicense.Status = License.ServerStatus.OldLicenseOK
                    Else
                        starter_licenses.Remove(code)
                        thisLicense.Status = License.ServerStatus.NoOldLicense
                    End If
                Else
                    thisLicense.Status = License.ServerStatus.NoOldLicense
                End If
            ElseIf thisLicense.Status = License.ServerStatus.OldLicenseOK Then
                ' An offline license is rechecked on every call, so it expires at the same point
                ' even without a server.
                Dim thatthatDate As Date = thatDate.AddDays(thisLicense.ServerDownAllow)
                If Not thatthatDate.CompareTo(Now) < 0 Then
                    thisLicense.Status = License.ServerStatus.OldLicenseOK
                Else
                    If starter_licenses.Contains(code) Then
                        starter_licenses.Remove(code)
                    End If
                    thisLicense.Status = License.ServerStatus.NoOldLicense
                End If
            ElseIf thisLicense.Status = License.ServerStatus.LicenseOK Then
                If thisLicense.MaxHoursToUse > 0 Then
                    Dim used As TimeSpan
                    used = Now.Subtract(thisLicense.StartUsageTime)
                    ' Example: with MaxHoursToUse 8 and a start 9 hours ago, the first three
                    ' checks raise RunCountAfter to 3 and stay OK, and the fourth gives
                    ' RunOutOfLicense.
                    If used.TotalHours > thisLicense.MaxHoursToUse Then
                        If thisLicense.RunCountAfter < 3 Then
                            thisLicense.RunCountAfter += 1
                            thisLicense.Status = License.ServerStatus.LicenseOK
                        Else
                            thisLicense.Status = License.ServerStatus.RunOutOfLicense
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        If thisLicense Is Nothing Then
            Return False
        End If
        Return (thisLicense.Status = License.ServerStatus.LicenseOK OrElse thisLicense.Status = License.ServerStatus.OldLicenseOK)
    End Function
    ''' <summary>
    ''' The starter list is rewritten only when a messenger exists and reports a server. Otherwise
    ''' the previously stored list stays in the config, while address and port are always saved.
    ''' </summary>
    Public Sub Save()
        If mMessenger Is Nothing Then
        Else
            If mMessenger.NoServer Then
                'no connection
            Else
                starter_licenses_save()
            End If
        End If
        mConfig.Config_ServerAddress = ServerAddress
        mConfig.Config_PortNumber = PortNumber
        mConfig.Config_Save()
    End Sub
    ''' <summary>
    ''' Saves when the messenger raises Finalized.
    ''' </summary>
    Private Sub FinalizeEvent() Handles mMessenger.Finalized
        Save()
    End Sub

    ''' <summary>
    ''' The reply key from the last grant, used to address the release message in ReturnAllLicenses.
    ''' </summary>
    Private mExitReplyKey As KeyValuePair(Of Integer, String)

    ''' <summary>
    ''' Clears the in-memory offline list and marks every license NoOldLicense, so none stays usable
    ''' until the server grants it again. The release message is sent only over a connected
    ''' messenger.
    ''' </summary>
    Public Sub ReturnAllLicenses()
        starter_licenses.Clear()

        If License.LicenseCollection(mLicense_MY) IsNot Nothing Then
            For Each lic As License In License.LicenseCollection(mLicense_MY)
                lic.Status = License.ServerStatus.NoOldLicense
            Next
        End If

        If mMessenger IsNot Nothing Then
            If mMessenger.Connected Then
                mMessenger.Send("09AWE4638435safa3ew409AUWEFJ", mExitReplyKey)
            End If
        End If
        License.networkLicenseChangedRaise("All licenses returned to " & "server.", Nothing)

    End Sub

    Private lastSearchTime As Date

    ''' <summary>
    ''' Throttled to one run per 5 seconds. LicenseOK becomes OldLicenseOK, so it is then judged by
    ''' thatDate plus ServerDownAllow. OldLicenseOK and NotYetInit stay as they are, and every other
    ''' status becomes NoOldLicense.
    ''' </summary>
    Public Sub SearchingForPort()
        If (Now - lastSearchTime).TotalSeconds < const_timebwtSearching Then Exit Sub
        SearchingForPort_Clear()

        For Each lic As License In License.LicenseCollection(mLicense_MY)
            If lic.Status = License.ServerStatus.LicenseOK Then
                lic.Status = License.ServerStatus.OldLicenseOK
            ElseIf lic.Status = License.ServerStatus.OldLicenseOK Then
                Continue For
            ElseIf lic.Status = License.ServerStatus.NotYetInit Then
                Continue For
            Else
                lic.Status = License.ServerStatus.NoOldLicense
            End If
        Next
        lastSearchTime = Now
        mSearchersForPort = New List(Of Connect2ServerMessenger)


        Dim mymsg As String = "6545666y54434se354gser54ge454"
        ' Opens one messenger per port suffix from 1 to maxRange, formatted "0#" so 1 gives "01",
        ' and sends each the same fixed probe.
        For portcnt As Integer = 1 To MyPasswords.const_portnumber_maxRange
            Dim nPort_RequestControl As String = MyPasswords.const_portnumber_prefix & portcnt.ToString("0#")

            ' The current port is skipped, so a search never reconnects to the same port.
            If nPort_RequestControl = PortNumber Then
                'cannot switch to the same server again!
            Else
                Dim newcon As New Connect2ServerMessenger(Me)
                newcon.Connect(nPort_RequestControl)
                mSearchersForPort.Add(newcon)
                newcon.Send(mymsg, Nothing)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adopts the port and keeps the messenger in mFoundMessenger rather than mMessenger. That
    ''' field is not WithEvents, so the reply handler is attached by hand. The pending wait license
    ''' is resent first, then every other stored RequestMsg.
    ''' </summary>
    Public Sub SearchingForPort_Found(ByVal searchMessenger As Connect2ServerMessenger)
        'have not received license response server yet
        PortNumber = searchMessenger.mPortNumber
        mFoundMessenger = searchMessenger
        AddHandler mFoundMessenger.NewMessageReceived, AddressOf mMessenger_NewMessageReceived
        'current request license
        If waitLicense Is Nothing Then
        Else
            mFoundMessenger.Send(waitLicense.RequestMsg, Nothing)
        End If

        For Each lic As License In License.LicenseCollection(mLicense_MY)
            ' Every status returns to NotYetInit, so until replies arrive license_Check falls back
            ' to the starter list.
            lic.Status = License.ServerStatus.NotYetInit
            If lic Is waitLicense Then
                ' waitLicense.RequestMsg was already sent above
            Else
                If lic.RequestMsg <> "" Then
                    mFoundMessenger.Send(lic.RequestMsg, Nothing)
                End If
            End If
        Next
        requestCount = 0

        ' mFoundMessenger is already set here, so the clear disconnects every searcher except the
        ' one found.
        SearchingForPort_Clear()
        RaiseEvent NewPortFound()
    End Sub
    ''' <summary>
    ''' Disconnects all searchers but mFoundMessenger and sets the list to Nothing, which tells
    ''' Check that no search is running.
    ''' </summary>
    Private Sub SearchingForPort_Clear()
        If mSearchersForPort Is Nothing Then Exit Sub
        For Each nmsg As Connect2ServerMessenger In mSearchersForPort
            If nmsg Is mFoundMessenger Then
            Else
                nmsg.Disconnect()
            End If
        Next
        mSearchersForPort.Clear()
        mSearchersForPort = Nothing
    End Sub

    Private requestCount As Integer
    Private requestTime As Date

    ''' <summary>
    ''' When set, these replace the machine and user names in new request messages.
    ''' </summary>
    Friend Shared mdebugComputerName As String
    Friend Shared mdebugUserName As String
    Friend Shared mdebugWindowIndex As Integer

    Public Function Check(ByVal License As License, Optional ByVal showConnecting As Boolean = False) As Boolean
        Dim LO As LicenseOptions = License.mOptions

        ' While a search is running, each call tries again, and the 5-second throttle limits real
        ' restarts.
        If mSearchersForPort IsNot Nothing Then
            SearchingForPort()
        End If

        If mFoundMessenger IsNot Nothing Then
            'cut off the older messenger connection
            If mMessenger IsNot Nothing Then
                mMessenger.Disconnect()
            End If
            mMessenger = mFoundMessenger
            ' Once assigned to mMessenger, the Handles clause delivers replies, so the manual
            ' handler is removed to avoid handling each message twice.
            RemoveHandler mFoundMessenger.NewMessageReceived, AddressOf mMessenger_NewMessageReceived

            mFoundMessenger = Nothing
        ElseIf mMessenger Is Nothing Then
            mMessenger = New Connect2ServerMessenger(Me)
        Else
            'OK
        End If

        Dim result As Boolean

            ' The first local rating picks the search limits below, before any request is sent.
            result = license_Check(LO.iCode)


        ' A new counting window starts whenever a reply, a search or the first call has set the
        ' count to zero.
        If requestCount = 0 Then
            requestTime = Now
        End If

        ' Example: with requestTime 3 seconds ago, a usable license and requestCount 11, a search
        ' starts and the count returns to 0. Any server reply also resets the count, so searches
        ' follow only unanswered calls.
        Dim penSeconds As Integer = CInt((Now - requestTime).TotalSeconds)
        If result Then
            'wait until const_timetostartSearch1 seconds and const_counttostartSearch1 times elapsed
            If penSeconds > const_timetostartSearch1 AndAlso requestCount > const_counttostartSearch1 Then
                requestCount = 0
                SearchingForPort()
            Else
                requestCount += 1
            End If
        Else
            'wait until const_timetostartSearch0 seconds and const_counttostartSearch0 times elapsed
            If penSeconds > const_timetostartSearch0 AndAlso requestCount > const_counttostartSearch0 Then
                requestCount = 0
                SearchingForPort()
            Else
                requestCount += 1
            End If
        End If


        ' After more than 5 unanswered calls, live statuses are downgraded to their offline forms,
        ' and a notice is raised only if one changed.
        If requestCount > const_counttostartSearch0 Then
            Dim changed As Boolean = False
            Select Case License.Status
                Case AlviRio.License.ServerStatus.LicenseOK
                    License.Status = AlviRio.License.ServerStatus.OldLicenseOK
                    changed = True
                Case AlviRio.License.ServerStatus.NoLicense
                    License.Status = AlviRio.License.ServerStatus.NoOldLicense
                    changed = True
                Case AlviRio.License.ServerStatus.NoOldLicense
                Case AlviRio.License.ServerStatus.OldLicenseOK
                Case AlviRio.License.ServerStatus.RunOutOfLicense
                    License.Status = AlviRio.License.ServerStatus.NoOldLicense
                    changed = True
                Case AlviRio.License.ServerStatus.NotYetInit
                Case AlviRio.License.ServerStatus.LicensesAreLocked
                    License.Status = AlviRio.License.ServerStatus.RunOutOfLicense
                    License.lockedTimePending = 0
                    changed = True
            End Select
            If changed Then AlviRio.License.networkLicenseChangedRaise(Nothing, License)
        End If
        mMessenger.Connect(PortNumber)
        Dim uname As String
        If mdebugComputerName Is Nothing Then
            uname = Environment.MachineName
        Else
            uname = mdebugComputerName
        End If


        Dim uuser As String
        If mdebugUserName Is Nothing Then
            uuser = Environment.UserName
        Else
            uuser = mdebugUserName
        End If

        ' Built once and cached on the License as five CRLF lines: product name, code, product
        ' version, machine and user. Example: code "ABC" with version 2 gives "ABC.2", and the
        ' reply handler strips the ".2" again.
        If License.RequestMsg = "" Then
            Dim LicenseCodeOption As String = LO.iCode
            If LO.iCode_Version = Nothing Then
            Else
                LicenseCodeOption &= "." & LO.iCode_Version.ToString
            End If

            License.RequestMsg = LO.ProductName & vbCrLf &
                LicenseCodeOption & vbCrLf &
                LO.ProductVersion.ToString & vbCrLf &
                uname & vbCrLf &
                uuser
        End If

        mMessenger.Send(License.RequestMsg, Nothing)

        ' Rated again after sending, because a reply may already have changed the status.
        result = license_Check(LO.iCode)

        If License.NetworkStatus = AlviRio.License.ServerStatus.LicenseOK Then
            Return result
        Else
            'show waiting msg
            If showConnecting Then
                freezeNotification = True
                waitForm = New frmConnecting
                waitForm.mConnect2Server = Me
                waitForm.CloseAfter = const_waitingforConnect * 1000
                waitLicense = License
                waitForm.ShowDialog()
                freezeNotification = False
                BlueBoxShown()
                result = license_Check(LO.iCode)
                Return result
            Else
                Return result
            End If
        End If
    End Function

    Private waitForm As frmConnecting
    Private waitLicense As License


    ''' <summary>
    ''' A fixed command returns all licenses, and "New Port: N" switches ports. Any other message is
    ''' read as product, license code (with optional ".version") and status lines. A grant carries
    ''' two more lines, the hour limit and the server-down days, while any other status is a number.
    ''' </summary>
    Private Sub mMessenger_NewMessageReceived(ByVal Msg As String, ByVal key2reply As KeyValuePair(Of Integer, String)) Handles mMessenger.NewMessageReceived
        Dim msgA As String() = Msg.Split(New String() {vbCrLf}, StringSplitOptions.None)
        Dim productCode As String = ""
        Dim newStatus As String
        Dim masterLicenseCode As String = ""
        If Msg = "82354SDKIHE09235se340965" Then
            ReturnAllLicenses()
            Exit Sub
        End If
        If Msg Like "New Port: *" Then
            ReturnAllLicenses()
            ' Example: "New Port: 07" gives the prefix followed by "07". IsSwitchingPort keeps the
            ' Disconnected handler from starting a search.
            PortNumber = MyPasswords.const_portnumber_prefix & Msg.Substring(Msg.IndexOf(": ") + 2).Trim
            IsSwitchingPort = True
            mMessenger.Disconnect()
            Exit Sub
        End If
        productCode = msgA(0)
        masterLicenseCode = msgA(1)
        newStatus = msgA(2)
        ' Any normal reply resets the unanswered count and stops a running search.
        requestCount = 0

        SearchingForPort_Clear()

        If masterLicenseCode.Contains(".") Then
            masterLicenseCode = masterLicenseCode.Substring(0, masterLicenseCode.IndexOf("."))
        End If

        Dim hisLicense As License = Nothing
        Try
            ' A reply for a code not in the collection is ignored.
            hisLicense = License.LicenseCollection(mLicense_MY).Item(masterLicenseCode)
        Catch ex As Exception
            Exit Sub
        End Try

        hisLicense.lockedTimePending = 0

        SetDecimalSymbol()
        Dim newServerStatus As License.ServerStatus

        Dim oldStatus As License.ServerStatus
        oldStatus = hisLicense.Status

        If newStatus = "A1003264Db93434fA410" Then
            Dim myLockStatus As Double
            Dim maxServerDownAllow As Double
            ' If parsing fails, the value left at 0 means no hour limit and no offline allowance.
            Try
                myLockStatus = Double.Parse(msgA(3))
                maxServerDownAllow = Double.Parse(msgA(4))
            Catch ex As Exception
            End Try
            hisLicense.Status = License.ServerStatus.LicenseOK
            hisLicense.ServerDownAllow = maxServerDownAllow
            hisLicense.MaxHoursToUse = myLockStatus
            ' Each grant with an hour limit restarts the usage clock and the post-expiry count.
            If myLockStatus > 0 Then
                hisLicense.StartUsageTime = Now
                hisLicense.RunCountAfter = 0
            End If
            ' The offline window in license_Check always counts from the latest grant.
            thatDate = Now
            mExitReplyKey = key2reply
        Else
            Dim myLockStatus As Double = Double.Parse(newStatus)
            ' Negative values -4 and -5 have their own statuses, and any other negative value
            ' means NoLicense. A positive value is kept as lockedTimePending, and zero means
            ' RunOutOfLicense.
            If myLockStatus = -4 Then
                hisLicense.Status = License.ServerStatus.LicenseAreLockedByUserAtOtherPC
            ElseIf myLockStatus = -5 Then
                hisLicense.Status = License.ServerStatus.OldLevelLicenseFound
            ElseIf myLockStatus < 0 Then
                hisLicense.Status = License.ServerStatus.NoLicense
            ElseIf myLockStatus > 0 Then
                hisLicense.Status = License.ServerStatus.LicensesAreLocked
                hisLicense.lockedTimePending = myLockStatus
            ElseIf myLockStatus = 0 Then
                hisLicense.Status = License.ServerStatus.RunOutOfLicense
            End If
        End If

        If oldStatus <> hisLicense.Status Then
            License.networkLicenseChangedRaise(hisLicense.mOptions.ProductName & ": " & hisLicense.NetworkStatus2Text, hisLicense)
        Else
            'cannot show here check was back, waitdialog was displayed
        End If
        ' Closes the wait form only when the reply concerns the license being waited for.
        If waitLicense IsNot Nothing Then
            If waitLicense.mOptions.iCode = masterLicenseCode Then
                close_frmWait_CrossThread()
            End If
        End If
    End Sub

    Private IsSwitchingPort As Boolean

    ''' <summary>
    ''' A disconnect caused by a port switch just clears the flag. Otherwise, with the wait form
    ''' open, a port search starts and the form's timeout grows by 5000 ms.
    ''' </summary>
    Private Sub mMessenger_Disconnected() Handles mMessenger.Disconnected
        If IsSwitchingPort Then
            IsSwitchingPort = False
            Exit Sub
        End If
        If waitForm Is Nothing Then
        Else
            SearchingForPort()
            waitForm.DefaultMessage = "Searching for Port at "
            waitForm.mConnect2Server = Me
            waitForm.CloseAfter += const_waitingforConnect * 1000
        End If

    End Sub
    Friend Property freezeNotification As Boolean
    ''' <summary>
    ''' Replies may arrive on another thread. Invoke reruns this method on the form's thread, where
    ''' the else branch checks Visible again before closing.
    ''' </summary>
    Private Sub close_frmWait_CrossThread()
        'to make work cross thread
        If waitForm Is Nothing Then Exit Sub
        If waitForm.Visible Then
            If waitForm.InvokeRequired Then
                Dim d As New RaiseEvent1Callback(AddressOf close_frmWait_CrossThread)
                waitForm.Invoke(d)
            Else
                If waitForm.Visible Then
                    waitLicense = Nothing
                    waitForm.Close()
                    waitForm = Nothing
                End If
            End If
        End If
    End Sub

    Private Delegate Sub RaiseEvent1Callback()

End Class
End Namespace
