' Drives the licence activation dialog, which has a single-licence tab at index 0 and a
' network-licence tab at index 1. On load it fills the labels from the License options and the
' current licence state, and subscribes to port-change and network-licence events. cmdOK_Click
' acts on the selected tab: on tab 0 it activates, extends or deactivates with a typed key, and on
' tab 1 it sends a network licence request. Both IfLicensed and UpdateNetworkStatus branch on
' tabControl.SelectedIndex, so they must run after the right tab is selected. The network-licence
' handler is detached when the form closes.
Namespace AlviRio
Friend Class frmActivate
    Public LApp As LicenseManagerApp 'Determines the app from which frmActivate opens. 
    Public mLicense As License
    ''' <summary>
    ''' Set to True by NewPortFound after the server connection reports a new port.
    ''' </summary>
    Private NewPortF As Boolean
    Private Sub frmActivate_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        XProtocol.BrettCrypto.ShowErrorMessage()
        Me.Text = MyPasswords.AlviRio_Name & " App License Activation"

        Me.picLogo.Image = MyPasswords.Logo

        Me.lbPort.Text = MyPasswords.const_portnumber_prefix
        lbDesc.Text = ""
        ' Shows the version of the executing assembly, which can differ from the application
        ' version shown in lbVersion.
        Me.lbAssemblyVer.Text = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()

        ' When network licences are disabled, the network tab is removed, so SelectedIndex can
        ' never be 1 and every network branch below is skipped.
        If mLicense.mOptions.NoNetworkLicense Then
            tabControl.TabPages.RemoveAt(1)
        ElseIf mLicense.IsNetworkLicense Then
            tabControl.SelectTab(1)
        Else
            tabControl.SelectTab(0)
        End If

        If mLicense.mOptions.AlternativeMessage1 <> "" Then
            lbMessage1.Text = mLicense.mOptions.AlternativeMessage1
            lbMessage1.Text += Environment.NewLine
            lbMessage1.Text += mLicense.mOptions.AlternativeMessage2
        Else

            ' In registry trial mode, the "30" in the designer text is replaced by the configured
            ' limit; for example, a TrialLimit of 14 turns "30" into "14".
            If mLicense.mOptions.TrialMode = License.TrialMode.RegistryRead Then
                lbMessage1.Visible = False
                lbMessage30days.Visible = True

                lbMessage30days.Text = lbMessage30days.Text.Replace("30", mLicense.mOptions.TrialLimit.ToString)
            Else
                If mLicense.mOptions.AcadAppCOM Is Nothing Then
                    lbMessage1.Text = "Your Device is not licensed. You can use this trial license for evaluation purpose only. "
                    lbMessage1.Text += "Please refer to the application documents for more information."

                Else
                    ' Replaces the "700" placeholder in the designer text with the configured
                    ' trial limit.
                    lbMessage1.Text = lbMessage1.Text.Replace("700", mLicense.mOptions.TrialLimit.ToString)
                End If

            End If
        End If

        If mLicense.mOptions.AlternativeMessage3 <> "" Then
            lbMessage2.Text = mLicense.mOptions.AlternativeMessage3
        End If

        MyPasswords.SetLinks(lbMessage2)
        MyPasswords.SetLinks(lbMessage2_Network)

        ' Swaps the placeholder product name in the designer text for the configured one.
        Label8.Text = Label8.Text.Replace("FENROTOR World", MyPasswords.AlviRio_Name)

        txComNumber.Text = MyPasswords.ComputerID()

        Dim s As String
        ' Without a calling application, the name and version come from the licence itself;
        ' iCode_Version is appended only when positive, e.g. "2.1 - 3".
        If Not LApp Is Nothing Then
            lbAppName.Text = LApp.Name
            lbVersion.Text = LApp.CurrentVersion.ToString
            If mLicense.mOptions.iCode_Version > 0 Then
                lbVersion.Text += " - " & mLicense.mOptions.iCode_Version.ToString
            End If

        Else
            lbAppName.Text = mLicense.mOptions.ProductName
            s = mLicense.Version.ToString
            If mLicense.mOptions.iCode_Version > 0 Then
                s += " - " & mLicense.mOptions.iCode_Version.ToString
            End If

            lbVersion.Text = s
        End If
        txtServer.Text = Connect2Server.ActiveConnect2Server.ServerAddress
        Dim i As Integer

        ' The "0#" format pads to two digits, so 5 becomes "05" and 12 stays "12", matching the
        ' two-digit suffix read back below.
        For i = 1 To MyPasswords.const_portnumber_maxRange
            cbPortNumber.Items.Add(i.ToString("0#"))
        Next
        ' Selects the last two characters of the full port, i.e. the part after
        ' const_portnumber_prefix; updatePortNumber rebuilds the full value by prefixing it again.
        cbPortNumber.Text = Connect2Server.ActiveConnect2Server.PortNumber.Substring(Connect2Server.ActiveConnect2Server.PortNumber.Length - 2)
        AddHandler Connect2Server.ActiveConnect2Server.NewPortFound, AddressOf NewPortFound
        ' This handler is detached in frmActivate_Closed.
        AddHandler License.NetworkLicenseChanged2, AddressOf NewNetworkLicenseComes
        ' Only an exact match with const_Licensed counts as licensed.
        Dim lic As Boolean = mLicense.Licensed(False, False, False) = MyPasswords.const_Licensed
        lbStatus.Text = "Trial License."
        If lic Then
            IfLicensed()
            If mLicense.IsNetworkLicense Then
                UpdateNetworkStatus()
            End If
        Else
            If mLicense.IsNetworkLicense Then
                UpdateNetworkStatus()
            Else
                lbStatus.Text = TrialStatus()

            End If
        End If

        ' When the licence reports admin elevation, cmdOK shows the admin icon.
        If mLicense.AdminElevated Then
            cmdOK.Image = My.Resources.Admin
            cmdOK.ImageAlign = ContentAlignment.MiddleLeft
        End If

    End Sub

    ''' <summary>
    ''' Reacts to a network licence change only for this form's licence, and only when it is a
    ''' network licence. It marshals the update onto the UI thread through lbMessage4. When the
    ''' event is already raised on the UI thread, nothing is done.
    ''' </summary>
    Private Sub NewNetworkLicenseComes(lic As License)
        If lic Is mLicense Then
            If mLicense.IsNetworkLicense Then
                If Me.lbMessage4.InvokeRequired Then
                    Try

                        Me.lbMessage4.Invoke(New MethodInvoker(Sub()
                                                                   ' Only a received licence is added; any other status
                                                                   ' is shown as UpdateNetworkStatus shows it.
                                                                   ' This skips the work when the OK network status is
                                                                   ' already shown, so repeated events do not replay
                                                                   ' the sound.
                                                                   If mLicense.NetworkStatus <> License.ServerStatus.LicenseOK Then
                                                                       UpdateNetworkStatus()
                                                                   ElseIf lbMessage4.Text <> mLicense.NetworkStatus2Text(License.ServerStatus.LicenseOK) Then
                                                                       IfLicensed()  'auto add license when network license received
                                                                       My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Asterisk)
                                                                   End If

                                                               End Sub))
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
    End Sub

    Private Sub NewNetworkLiceseComes2()
    End Sub

    ''' <summary>
    ''' Builds the short status text. For registry trials it also rewrites lbMessage30days when
    ''' TrialOK reports the trial as expired. Other trial modes always return the fixed "Trial
    ''' License".
    ''' </summary>
    Private Function TrialStatus() As String
        If mLicense.mOptions.TrialMode = License.TrialMode.RegistryRead Then
            Dim iTrialDaysLeft As Integer = 0
            Dim mTrialExpired As Boolean
            mLicense.TrialOK(iTrialDaysLeft, mTrialExpired)
            If mTrialExpired Then
                lbMessage30days.Text = "Your Device is not fully licensed. "
                ' A negative day count means the trial has run out; zero or more still counts as a
                ' running trial.
                If iTrialDaysLeft < 0 Then
                    lbMessage30days.Text += "Your trial license is expired"
                Else

                    lbMessage30days.Text += " You can use this trial license for evaluation purpose only. Trial license will expire in " + iTrialDaysLeft.ToString + " day" + IIf(iTrialDaysLeft > 1, "s", "").ToString

                End If
            End If

            ' Worked example: -2 gives "Trial - Expired", 3 gives "Trial - 3 days left", and both
            ' 1 and 0 give "day" without the "s".
            If iTrialDaysLeft < 0 Then
                Return "Trial - Expired"
            Else
                Return "Trial - " + iTrialDaysLeft.ToString + " day" + IIf(iTrialDaysLeft > 1, "s", "").ToString + " left"
            End If

        Else
            Return "Trial License"
        End If
    End Function

    Private Delegate Sub RaiseEvent1Callback()

    ''' <summary>
    ''' The port event can arrive on another thread, so the method re-invokes itself through the
    ''' delegate on the UI thread before touching the combo box.
    ''' </summary>
    Private Sub NewPortFound()
        If Me.cbPortNumber.InvokeRequired Then
            Dim d As New RaiseEvent1Callback(AddressOf NewPortFound)
            Me.cbPortNumber.Invoke(d, New Object() {})
        Else
            Me.cbPortNumber.Text = Connect2Server.ActiveConnect2Server.PortNumber.Substring(Connect2Server.ActiveConnect2Server.PortNumber.Length - 2)
            NewPortF = True
        End If
    End Sub

    ''' <summary>
    ''' Does nothing unless the network tab is selected. Otherwise it sets lbStatus from the server
    ''' status and lbMessage4 from the connection state. Both OK statuses count as activated; any
    ''' other status appends the trial text.
    ''' </summary>
    Private Sub UpdateNetworkStatus()
        If tabControl.SelectedIndex = 1 Then
            Dim ServerStatus As License.ServerStatus = mLicense.NetworkStatus
            If ServerStatus = License.ServerStatus.LicenseOK OrElse ServerStatus = License.ServerStatus.OldLicenseOK Then
                lbStatus.Text = "Network License Activated"
            Else
                lbStatus.Text = "No Network License received" & Environment.NewLine & TrialStatus()
            End If

            ' A missing messenger is checked first, so NoServer is never called on Nothing.
            If Connect2Server.ActiveConnect2Server.mMessenger Is Nothing Then
                lbMessage4.Text = "Connection is not created. Unknown error."
            Else

                If Connect2Server.ActiveConnect2Server.mMessenger.NoServer() Then
                    lbMessage4.Text = "Server not found, or Port Number is invalid."
                Else
                    lbMessage4.Text = mLicense.NetworkStatus2Text(ServerStatus)
                End If

                ' The firewall hint is added for the old-licence statuses only, and only when a
                ' messenger exists.
                If ServerStatus = License.ServerStatus.OldLicenseOK OrElse ServerStatus = License.ServerStatus.NoOldLicense Then
                    lbMessage4.Text += Environment.NewLine & "If the server name and port number are correct, check that there is no firewall blocking the communication with the license server."
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Puts the form into the licensed state for the selected tab. The single-licence branch makes
    ''' the key read-only and turns cmdOK into "Deactivate", which cmdOK_Click and
    ''' tabControl_SelectedIndexChanged both key on.
    ''' </summary>
    Private Sub IfLicensed()

        If Me.tabControl.SelectedIndex = 1 Then
            lbStatus.Text = "Network License Activated"
            lbMessage4.Text = mLicense.NetworkStatus2Text(mLicense.NetworkStatus)

        Else
            If txAK.Text = "" Then
                txAK.Text = mLicense.mActivationKey
            End If

            lbStatus.Text = "Single License Activated"
            lbMessage1.Text = "Your Device is licensed."
            lbMessage30days.Text = lbMessage1.Text
            lbMessage2.Visible = False
            txAK.ReadOnly = True
            cmdOK.Text = "Deactivate"
        End If

        If mLicense.IsNetworkLicense Then

        Else

            ' For a non-network licence, the network tab is disabled, and
            ' tabControl_SelectedIndexChanged copies this state to cmdOK.
            TabPage2.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' On tab 0, a read-only key box means already licensed, so the button deactivates; otherwise
    ''' it tries the typed key.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        If Me.tabControl.SelectedIndex = 0 Then
            If Not txAK.ReadOnly Then
                Dim s As String = txAK.Text
                ' Removes line breaks so that a key pasted across several lines is checked as one
                ' string.
                While s.Contains(Environment.NewLine)
                    s = s.Replace(Environment.NewLine, "")
                End While
                s = s.Trim()
                mLicense.ActivationKey = s

                If mLicense.Licensed(False, False, False) = MyPasswords.const_Licensed Then
                    lbDesc.Text = "Congratulation! Your Device is now fully licensed."
                    IfLicensed()
                    txAK.Text = s
                    My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Asterisk)
                Else
                    txAK.SelectAll()
                    ' When the key does not fully license the device, it is tried as a trial
                    ' extension; a non-empty result means the extension was accepted.
                    If mLicense.LicenseExtendedTo(s) <> "" Then
                        lbDesc.Text = "New Trial period is activated."
                        My.Computer.Audio.PlaySystemSound(System.Media.SystemSounds.Asterisk)
                    Else
                        lbDesc.Text = "Invalid Activation Key."
                    End If
                End If

                ' Runs on every activation attempt, including a failed one, so the status always
                ' reflects the current trial.
                lbStatus.Text = TrialStatus()

            Else
                Dim answ As DialogResult = MessageBox.Show("Do you really want to remove license from this Device?", MessageBoxTitle, MessageBoxButtons.OKCancel)
                If answ = DialogResult.OK Then
                    mLicense.Deactivate()
                    ' The form closes only after the user confirms and Deactivate has run.
                    Me.Close()

                End If

            End If
        Else
            ' The address and port are updated before the request, so the request uses the values
            ' currently typed in.
            updatePortNumber()
            Dim s As String = "Network License"
            mLicense.ActivationKey = s

            ' The return value is not used; the result is read back from NetworkStatus by
            ' UpdateNetworkStatus.
            mLicense.Licensed(True, True, False)
            UpdateNetworkStatus()

        End If
    End Sub

    Private Sub updatePortNumber()
        ' The address is changed only when the prefixed port or the trimmed server name differs,
        ' which avoids resetting an unchanged connection.
        If Connect2Server.ActiveConnect2Server.PortNumber <> MyPasswords.const_portnumber_prefix & Me.cbPortNumber.Text OrElse Connect2Server.ActiveConnect2Server.ServerAddress <> Me.txtServer.Text.Trim Then

            License.SetNetworkLicenseAddress(Me.txtServer.Text.Trim, MyPasswords.const_portnumber_prefix & Me.cbPortNumber.Text)
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub tabControl_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabControl.SelectedIndexChanged
        ' cmdOK text and state follow the tab: on tab 0 it reflects the read-only key box, and on
        ' tab 1 it follows TabPage2.Enabled.
        If Me.tabControl.SelectedIndex = 0 Then
            If txAK.ReadOnly Then
                cmdOK.Text = "Deactivate"
            Else
                cmdOK.Text = "Activate"
            End If

            cmdOK.Enabled = True
        Else
            cmdOK.Enabled = TabPage2.Enabled
            cmdOK.Text = "Send Request"
        End If

    End Sub

    Private Sub lbMessage2_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lbMessage2.LinkClicked

        Try
            Dim mail As New ProcessStartInfo
            ' Spaces in the product name become %20 so the mailto subject stays a valid URI; the
            ' device code from txComNumber goes into the body.
            mail.FileName = "mailto:" & MyPasswords.AlviRio_Email & "?subject=" & mLicense.mOptions.ProductName.Replace(" ", "%20") & "%20%28request%20for%20single%20license%20activation%20key%29&body=Device%20Code%3A%20" & txComNumber.Text
            mail.UseShellExecute = True

            ' Shell execute hands the mailto URI to the default mail handler, and any failure is
            ' shown as a message box.
            Process.Start(mail)

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


    End Sub

    Private Sub lbMessage2_Network_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lbMessage2_Network.LinkClicked
        Try
            Dim mail As New ProcessStartInfo
            ' Same mailto construction as the single-licence link, but with an empty body and no
            ' device code.
            mail.FileName = "mailto:" & MyPasswords.AlviRio_Email & "?subject=" & mLicense.mOptions.ProductName.Replace(" ", "%20") & "%20%28Inquiry%20about%20network%20license%29&body="
            mail.UseShellExecute = True

            Process.Start(mail)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtServer_TextChanged(sender As Object, e As EventArgs) Handles txtServer.TextChanged
        ' The default-server hint is shown only while the server box is empty.
        Me.lbDefaultServer.Visible = Me.txtServer.Text = ""
    End Sub

    Private Sub cmdCopy_Click(sender As Object, e As EventArgs) Handles cmdCopy.Click
        My.Computer.Clipboard.Clear()
        Dim s As String = mLicense.Version.ToString
        If mLicense.mOptions.iCode_Version > 0 Then
            s += " - " & mLicense.mOptions.iCode_Version.ToString
        End If

        ' Builds the same version string as Load's fallback branch, so the copied request names
        ' the licence version rather than the calling application's.
        My.Computer.Clipboard.SetText("Please send an Activation Key for " & mLicense.mOptions.ProductName & " " & s & ". My Device Code: " & txComNumber.Text)

    End Sub

    Private Sub frmActivate_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        ' Detaching the handler stops licence events from reaching a closed form.
        RemoveHandler License.NetworkLicenseChanged2, AddressOf NewNetworkLicenseComes
    End Sub

    Private Sub picLogo_Click(sender As Object, e As EventArgs) Handles picLogo.Click
        MyPasswords.LogoClick()
    End Sub


End Class
End Namespace
