' Shows a list of apps built by merging local licenses with apps from the license manager app
' catalog, and lets the user activate a license, open an app's folder, follow update or store
' links, or run an elevated helper. Load suppresses notifications, fills the list once and
' subscribes to mapping-done and network-license events. Closed clears the flags and removes the
' network handler. Rows are keyed by their Tag: a license's iCode when it has no catalog app,
' otherwise the catalog app Name. GetLic, GetLApp and GetItem all resolve rows through that Tag.
' Subitems sit in a fixed order: name, version, status, license type, update status, then an
' optional store column at index 5.
Imports System.IO
Imports System.Reflection

Namespace AlviRio
Friend Class frmActivateApps

    ''' <summary>
    ''' Created lazily by updateLvItem the first time a bundle has a store web page, and removed by
    ''' cmdUpdate_Click so a refresh can rebuild it; Nothing means the column is not shown.
    ''' </summary>
    Dim colAppStore As ColumnHeader = Nothing
    ''' <summary>
    ''' Loaded once at form load; the option menu handlers fetch their own config instead of using
    ''' this field.
    ''' </summary>
    Dim config As LicenseConfig

    ''' <summary>
    ''' True while the note label has been raised and the list shortened by 36 pixels to make room
    ''' for the multi-line error text. This lets MapDone apply and undo the shift exactly once per
    ''' change of error state.
    ''' </summary>
    Private lbNoteMoved As Boolean = False
    ''' <summary>
    ''' Set to True once MapDone is called with fromLicenseClass; nothing in this form resets it.
    ''' </summary>
    Private mMapDoneFromLicense As Boolean

    ''' <summary>
    ''' The first MapDone call below fills the list from data already loaded; later mapping
    ''' completions call MapDone again through the event handler added afterwards. If the form is
    ''' already elevated, the Elevate button is hidden and its image is moved onto Activate.
    ''' </summary>
    Private Sub frmActivateApps_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        config = LicenseConfig.GetConfig(Nothing)

        lbNote.SendToBack()
        ' Reset to False in the Closed handler.
        License.frmActivateApps_Is_On_Suppress_Notification = True

        picLogo.Image = MyPasswords.Logo

        Call MyPasswords.SetLinks(lbLogo)


        ' Runs before the event subscription, so this first fill uses whatever catalog state
        ' exists now.
        MapDone()

        AddHandler lvApps.MouseMove, AddressOf lvApps_MouseMove
        ' Mapping may finish on a background thread, which is why MapDone checks InvokeRequired
        ' and marshals itself.
        AddHandler License.MapWithLicenseManagerAppsDone2, AddressOf MapDone

        If LicenseManagerApp.IsGenerating Then
            lbNote.Text = "Connecting ... "
        End If

        ' Cleared again in frmActivateApps_Closed.
        Connect2Server.ActiveConnect2Server.freezeNotification = True

        If IsAdminElevated() Then
            cmdElevate.Visible = False
            cmdActivate.Image = cmdElevate.Image
            cmdActivate.ImageAlign = ContentAlignment.MiddleLeft
        Else
            cmdElevate.Visible = True
        End If


        ' Removed again in frmActivateApps_Closed.
        AddHandler License.NetworkLicenseChanged2, AddressOf NewNetworkLicenseComes
    End Sub

    ''' <summary>
    ''' Refreshes the rows of a license whose network status changed by invoking updateLic on the
    ''' list's UI thread. It acts only when the call comes from another thread. Exceptions from
    ''' Invoke, for example while the form is closing, are swallowed.
    ''' </summary>
    Private Sub NewNetworkLicenseComes(lic As License)


        If lvApps.InvokeRequired Then
            Try
                lvApps.Invoke(Sub()
                                  updateLic(lic)
                              End Sub)
            Catch ex As Exception

            End Try
        End If

    End Sub
    ''' <summary>
    ''' The title is built from the product name, the mode and the row count; debug user and
    ''' computer names are prepended when set. When either name is set, the window is narrowed to
    ''' 300 pixels and tiled on a six-column grid by mdebugWindowIndex.
    ''' </summary>
    Private Sub SetTitleText()

        If ShowUpdateAvailOnly Then
            Me.Text = MyPasswords.AlviRio_Name & " Update Available Apps"
        Else
            Me.Text = MyPasswords.AlviRio_Name & " Apps"
        End If

        Me.Text = Me.Text & " | " & lvApps.Items.Count.ToString & " apps found"

        Dim UserNameOrComputer As Boolean = False
        If Connect2Server.mdebugComputerName <> "" Then
            Me.Text = Connect2Server.mdebugComputerName & " | " & Me.Text
            UserNameOrComputer = True
        End If

        If Connect2Server.mdebugUserName <> "" Then
            Me.Text = Connect2Server.mdebugUserName & " | " & Me.Text
            UserNameOrComputer = True
        End If

        Dim rowIndex As Integer = 0
        ' Worked example: index 8 gives column (7 Mod 6) = 1 and row 7 \ 6 = 1, so the window is
        ' placed at x = 300, y = one window height.
        Dim colIndex As Integer = (Connect2Server.mdebugWindowIndex - 1) Mod 6
        rowIndex = (Connect2Server.mdebugWindowIndex - 1) \ 6

        If UserNameOrComputer Then
            Me.MinimumSize = New Size(300, Me.MinimumSize.Height)
            Me.Size = Me.MinimumSize
            Me.Location = New Point(colIndex * 300, rowIndex * Me.Height)
        End If
    End Sub

    ''' <summary>
    ''' Makes only the 10-character "Click here" text a link. In "Can't download apps information.
    ''' Click here..." IndexOf returns 33, giving LinkArea(33, 10). Version-only text has no match,
    ''' so the LinkArea is set to its default value instead.
    ''' </summary>
    Private Sub Setup_lbNote_Click()
        Dim linkAddress As Integer = lbNote.Text.IndexOf("Click here")
        If linkAddress >= 0 Then
            lbNote.LinkArea = New LinkArea(linkAddress, 10)
        Else
            lbNote.LinkArea = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the list in four steps. First it sets the note text and layout from the catalog
    ''' error state. Then it adds or refreshes rows for licenses. Then it adds or refreshes rows for
    ''' catalog apps that have an associated license. Finally it drops rows that resolve to no
    ''' license, picks the selection, enables buttons, sets the title, sorts, and prompts activation
    ''' for AppName2Activate. Existing rows are reused rather than recreated.
    ''' </summary>
    Friend Sub MapDone(Optional fromLicenseClass As Boolean = False)
        If fromLicenseClass Then
            mMapDoneFromLicense = True
        End If

        If lvApps.InvokeRequired Then
            ' Invoke passes no argument, so the re-entered call on the UI thread gets
            ' fromLicenseClass = False; the flag was already recorded on the calling thread above.
            Dim d As New LicenseManagerApp.GenerateDoneEventHandler(AddressOf MapDone)
            lvApps.Invoke(d)
        Else

            If LicenseManagerApp.mError IsNot Nothing Then
                If Not lbNoteMoved Then

                    With lbNote
                        ' The label moves up by the same 36 pixels the list loses, so the two
                        ' controls do not overlap.
                        .Top -= 36
                    End With

                    With lvApps
                        .Height -= 36
                    End With

                    lbNoteMoved = True
                End If

                ' Exact message comparison chooses between the "update" and the plain wording.
                If LicenseManagerApp.mError.Message = "Saved download used" Then
                    lbNote.Text = "Can't download update app information. Click here to try it again"
                Else
                    lbNote.Text = "Can't download apps information. Click here to try it again"
                End If


                ' The version is appended after the link text, so the "Click here" index found by
                ' Setup_lbNote_Click is unaffected.
                lbNote.Text = lbNote.Text & vbCrLf & vbCrLf & Assembly.GetExecutingAssembly().GetName().Version.ToString

            Else

                If lbNoteMoved Then
                    With lbNote
                        .Top += 36
                    End With

                    With lvApps
                        .Height += 36
                    End With
                    lbNoteMoved = False
                End If


                lbNote.Text = Assembly.GetExecutingAssembly().GetName().Version.ToString

            End If

            Call Setup_lbNote_Click()


            ' First pass: licenses. A license tied to catalog apps gets its row in the second
            ' pass, not here.
            For Each lic As License In License.LicenseCollection(MyPasswords.mLicense_MY)
                Dim lvItem As ListViewItem = GetItem(lic)

                Dim lOption As LicenseOptions = lic.mOptions

                Dim LItem As ListViewItem = Nothing

                ' A new row is created only when none exists and the license has no catalog app;
                ' its Tag is the iCode. In update-only mode these rows are never added, because
                ' they cannot have an update status.
                If lvItem Is Nothing AndAlso lic.mOptions.AssocLicenseManagerApp.Count = 0 Then
                    If ShowUpdateAvailOnly Then
                        Continue For
                    End If
                    LItem = lvApps.Items.Add(lOption.ProductName)

                    LItem.Tag = lOption.iCode
                    If lOption.ProductVersion.Revision < 0 Then
                        LItem.SubItems.Add(lOption.ProductVersion.ToString(2))
                    Else
                        LItem.SubItems.Add(lOption.ProductVersion.ToString(3))
                    End If

                    ' Three empty subitems make indices 2 to 4 exist before updateLvItem writes
                    ' status, type and update cells.
                    LItem.SubItems.Add("")
                    LItem.SubItems.Add("")
                    LItem.SubItems.Add("")

                    updateLvItem(LItem, lic)
                Else
                    LItem = lvItem
                End If

                ' An existing row whose license has since gained a catalog app is retagged with
                ' the app Name and shows the app's version. This lets the second pass find it
                ' through GetItem(LApp) instead of adding a duplicate.
                If lvItem Is Nothing Then
                Else
                    If LItem IsNot Nothing Then
                        If lic.mOptions.AssocLicenseManagerApp.Count > 0 Then
                            LItem.Tag = lic.mOptions.AssocLicenseManagerApp(0).Name
                            If lic.mOptions.AssocLicenseManagerApp(0).CurrentVersion.Revision < 0 Then
                                LItem.SubItems(1).Text = lic.mOptions.AssocLicenseManagerApp(0).CurrentVersion.ToString(2)
                            Else
                                LItem.SubItems(1).Text = lic.mOptions.AssocLicenseManagerApp(0).CurrentVersion.ToString(3)
                            End If
                        Else
                            updateLvItem(LItem, lic)
                        End If
                    End If
                End If
            Next

            ' Second pass: catalog apps, run only when the catalog has entries.
            If LicenseManagerApp.mCollection IsNot Nothing AndAlso LicenseManagerApp.mCollection.Count > 0 Then

                ' Runs the license-to-app mapping with True before the loop reads each app's
                ' AssocLicense.
                License.MapWithLicenseManagerApps2(True)

                For Each LicApp As LicenseManagerApp In LicenseManagerApp.mCollection
                    ' Catalog apps with no associated license get no row.
                    If LicApp.AssocLicense IsNot Nothing Then
                        Dim lvItem As ListViewItem = GetItem(LicApp)

                        Dim lOption As LicenseOptions = LicApp.AssocLicense.mOptions

                        Dim LItem As ListViewItem = Nothing

                        If lvItem Is Nothing Then
                            Dim updateStatus As LicenseManagerApp.UpdateStatus
                            ' The status is computed only in update-only mode; otherwise
                            ' updateStatus is never compared.
                            If ShowUpdateAvailOnly Then
                                updateStatus = CheckUpdateStatus(LicApp.AssocLicense, LicApp)
                            End If

                            If ShowUpdateAvailOnly AndAlso updateStatus <> LicenseManagerApp.UpdateStatus.UpdateAvailable Then
                                Continue For
                            End If

                            LItem = lvApps.Items.Add(LicApp.Name)
                            LItem.Tag = LicApp.Name
                            ' Picks one, two or three version parts depending on which components
                            ' are defined.
                            If LicApp.CurrentVersion.Minor < 0 Then
                                LItem.SubItems.Add(LicApp.CurrentVersion.ToString(1))
                            ElseIf LicApp.CurrentVersion.Revision < 0 Then
                                LItem.SubItems.Add(LicApp.CurrentVersion.ToString(2))
                            Else
                                LItem.SubItems.Add(LicApp.CurrentVersion.ToString(3))
                            End If

                            LItem.SubItems.Add("")
                            LItem.SubItems.Add("")
                            LItem.SubItems.Add("")
                        Else
                            LItem = lvItem
                            ' A row first created under the product name takes the catalog app
                            ' name.
                            LItem.Text = LicApp.Name
                        End If

                        If LItem IsNot Nothing Then
                            updateLvItem(LItem, LicApp.AssocLicense, LicApp)
                        End If

                    End If
                Next
            End If

            ' Rows are collected first and removed after the loop, because removing from Items
            ' while enumerating it would break the For Each.
            Dim deleteItems As New List(Of ListViewItem)
            For Each lvItem As ListViewItem In lvApps.Items
                Dim Lic As License = GetLic(lvItem)

                If Lic Is Nothing Then
                    deleteItems.Add(lvItem)
                Else
                    ' The match is case-insensitive; the matching row is selected and scrolled
                    ' into view.
                    If AppName2Activate <> "" Then
                        If AppName2Activate.ToLower = Lic.Name.ToLower Then
                            lvItem.Selected = True
                            lvItem.EnsureVisible()
                        End If
                    End If
                End If
            Next

            For Each lvItem As ListViewItem In deleteItems
                lvApps.Items.Remove(lvItem)

            Next

            ' With no target app, the first row is selected by default.
            If lvApps.Items.Count > 0 AndAlso AppName2Activate = "" Then
                lvApps.Items(0).Selected = True

            End If
            ' Activate and Open are usable only when the list has rows.
            cmdActivate.Enabled = lvApps.Items.Count > 0
            cmdOpen.Enabled = cmdActivate.Enabled

            Call SetTitleText()


            lvApps.Sort()

            ' Runs on every MapDone call while AppName2Activate is set, opening activation for
            ' each license whose name matches case-insensitively.
            If AppName2Activate <> "" Then
                For Each Lic As License In License.LicenseCollection(MyPasswords.mLicense_MY)
                    If Lic.Name.ToLower = AppName2Activate.ToLower Then
                        Lic.EnterActivationKey("", 0)
                    End If
                Next
            End If


        End If
    End Sub

    ''' <summary>
    ''' Without a catalog app, the result is NotOnStore when the catalog loaded cleanly and
    ''' CantConnect when it reported an error. With an app, UpdateVersion is parsed and compared
    ''' component by component, for example "2.1.0" against 2.0.5 gives UpdateAvailable. Undefined
    ''' parts count as lower, so "2.0" against 2.0.0 gives UpToDate. An empty, Nothing or malformed
    ''' UpdateVersion makes the Version constructor throw, which yields Unknown.
    ''' </summary>
    Public Function CheckUpdateStatus(Lic As License, Optional LApp As LicenseManagerApp = Nothing) As LicenseManagerApp.UpdateStatus
        If LApp Is Nothing Then
            If LicenseManagerApp.mError Is Nothing Then
                Return LicenseManagerApp.UpdateStatus.NotOnStore
            Else
                Return LicenseManagerApp.UpdateStatus.CantConnect
            End If
        Else
            Try
                Dim v As Version = New Version(LApp.UpdateVersion)
                If v > LApp.CurrentVersion Then
                    Return LicenseManagerApp.UpdateStatus.UpdateAvailable
                Else
                    Return LicenseManagerApp.UpdateStatus.UpToDate
                End If
            Catch ex As Exception
                Return LicenseManagerApp.UpdateStatus.Unknown
            End Try
        End If
    End Function

    ''' <summary>
    ''' Fills the status, type and update cells of a row, so the row must already have subitems 2 to
    ''' 4. The type defaults to "Single". Status is chosen in this order: free, network, activated,
    ''' valid trial, then expired trial. UseItemStyleForSubItems is turned off so individual cells
    ''' can be coloured green.
    ''' </summary>
    Private Sub updateLvItem(lvItem As ListViewItem, Lic As License, Optional LApp As LicenseManagerApp = Nothing)
        If lvItem Is Nothing Then Exit Sub

        Dim daysLeft As Integer = 0
        Dim colLicenseType As ListViewItem.ListViewSubItem
        Dim colStatus As ListViewItem.ListViewSubItem
        colStatus = lvItem.SubItems(2)
        colLicenseType = lvItem.SubItems(3)
        colLicenseType.Text = "Single"

        lvItem.UseItemStyleForSubItems = False

        Dim bElapsed As Boolean

        ' A free license reads "Free App" only when its catalog app is also marked free.
        If Lic.mOptions.Free Then
            If LApp IsNot Nothing AndAlso LApp.Free Then
                colLicenseType.Text = "Free App"
            Else
                colLicenseType.Text = "Not Applicable"
            End If
        ElseIf Lic.IsNetworkLicense Then
            colLicenseType.Text = "Network"

            colStatus.Text = Lic.NetworkStatus2Text
        Else
            If Lic.Licensed(False, False, False) = MyPasswords.const_Licensed Then
                colStatus.Text = "Single license activated"
                If Lic.ForAllUser Then
                    colStatus.Text &= " (All Users)"
                Else
                    colStatus.Text &= " (Current User)"
                End If

            ElseIf Lic.TrialOK(daysLeft, bElapsed) = MyPasswords.const_Licensed Then
                ' TrialOK has filled daysLeft and bElapsed by reference. Object-count trials show
                ' no day count.
                If Lic.mOptions.TrialMode = License.TrialMode.ModelSpaceCount Then
                    colStatus.Text = "Trial license."
                ElseIf bElapsed Then
                    ' "(E)" marks the case where TrialOK reported bElapsed.
                    colStatus.Text = "Trial license. " & daysLeft & " day(s) left (E)."
                Else

                    colStatus.Text = "Trial license. " & daysLeft & " day(s) left."
                End If
            Else
                ' Object-count trials fail on the drawing's object limit rather than on a date.
                If Lic.mOptions.TrialMode = License.TrialMode.ModelSpaceCount Then
                    colStatus.Text = "Trial license. Current drawing exceeds the limit number of objects."
                Else

                    colStatus.Text = "Trial license expired."
                End If


            End If
        End If

        ' Update cells are written only when the update column exists.
        If colUpdate IsNot Nothing Then
            Dim colUpdateStatus As ListViewItem.ListViewSubItem
            colUpdateStatus = lvItem.SubItems(4)

            Dim bNoWebPage As Boolean = True

            Dim eStatus As LicenseManagerApp.UpdateStatus

            eStatus = CheckUpdateStatus(Lic, LApp)


            If LApp IsNot Nothing Then
                Dim sWebPage As String
                sWebPage = LApp.WebPage

                ' Falls back to WebPageFromEmail when the catalog app has no page of its own.
                If sWebPage = "" Then
                    sWebPage = MyPasswords.WebPageFromEmail()
                End If

                ' The Tag holds the URL. MouseMove shows the hand cursor over a non-empty Tag, and
                ' Click launches it.
                colUpdateStatus.Tag = sWebPage

                If sWebPage <> "" Then
                    colUpdateStatus.ForeColor = Color.Green

                    bNoWebPage = False
                End If
            End If


            ' None and Unknown both show "Unknown"; CantConnect shows "-".
            Select Case eStatus
                Case LicenseManagerApp.UpdateStatus.None
                    colUpdateStatus.Text = "Unknown"
                Case LicenseManagerApp.UpdateStatus.NotOnStore
                    colUpdateStatus.Text = "Not found"

                Case LicenseManagerApp.UpdateStatus.Unknown
                    colUpdateStatus.Text = "Unknown"
                Case LicenseManagerApp.UpdateStatus.UpdateAvailable
                    colUpdateStatus.Text = "Update available"

                Case LicenseManagerApp.UpdateStatus.UpToDate
                    colUpdateStatus.Text = "Up to date"
                Case LicenseManagerApp.UpdateStatus.CantConnect
                    colUpdateStatus.Text = "-"
            End Select


            ' The "▷ " prefix appears only when a web page was found, marking the cell as
            ' clickable; rows without a catalog app never get it.
            If bNoWebPage Then
            Else
                colUpdateStatus.Text = "▷ " & colUpdateStatus.Text
            End If
        End If

        ' The catalog app's bundle is preferred; the license's bundle is used only when the app
        ' has none.
        Dim bundleRelated As AppBundle = Nothing
        If LApp IsNot Nothing Then
            bundleRelated = LApp.AssocBundle
        End If

        If bundleRelated Is Nothing Then
            bundleRelated = Lic.mOptions.AssocBundle
        End If

        If bundleRelated Is Nothing Then
            Exit Sub
        End If

        ' The store column is created once and sized at 1.5 times the update column, for example
        ' 120 becomes 180 pixels.
        If bundleRelated.AppStoreWebPage <> "" Then

            If colAppStore Is Nothing Then
                colAppStore = lvApps.Columns.Add("On Autodesk App Store")
                colAppStore.Width = CInt(colUpdate.Width * 1.5)
            End If
            Dim appStoreCell As ListViewItem.ListViewSubItem

            ' SubItems(5) throws when the row has only five subitems; the catch appends a sixth,
            ' so later refreshes reuse the same cell.
            Try
                appStoreCell = lvItem.SubItems(5)
            Catch ex As Exception
                appStoreCell = lvItem.SubItems.Add("")
            End Try


            appStoreCell.Text = "▷ Available"
            ' The URL kept here is what GetUpdateItem and lvApps_Click open.
            appStoreCell.Tag = bundleRelated.AppStoreWebPage

            appStoreCell.ForeColor = Color.Green

        End If
    End Sub
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' Also called from the lbLogo link with sender lbLogo, and from a double-click through
    ''' PerformClick. With no selection, SelectedItems(0) throws. Only the button shows a message
    ''' for that; from the logo, Lic stays Nothing and a generic support mail opens. For a selected
    ''' license: a free one gets a message, the logo path composes a key-request mail, and otherwise
    ''' the activation dialog opens and the row is refreshed.
    ''' </summary>
    Private Sub cmdActivate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdActivate.Click
        Dim LvItem As ListViewItem = Nothing
        Dim Lic As License = Nothing
        Dim LApp As LicenseManagerApp = Nothing

        Try
            LvItem = lvApps.SelectedItems(0)
            Lic = GetLic(LvItem)
            LApp = GetLApp(LvItem)

        Catch ex As Exception
            If sender Is cmdActivate Then
                MessageBoxShow("Select an App in the list first.", Me)

                Exit Sub
            End If

        End Try

        If Lic Is Nothing Then
            If sender Is lbLogo Then
                MessageBoxShow("No app selected.", Nothing)
                Try
                    Dim myProcessStartInfo As New ProcessStartInfo
                    myProcessStartInfo.FileName = "mailto:" & MyPasswords.AlviRio_Email & "?subject=AlviRio_Apps_Support"
                    myProcessStartInfo.UseShellExecute = True

                    Process.Start(myProcessStartInfo)

                Catch ex As Exception

                End Try

            End If
            Exit Sub
        End If


        If Lic.mOptions.Free Then
            MessageBoxShow("License is not applicable, or free", Nothing)

            Exit Sub
        ElseIf sender Is lbLogo Then
            Dim SendMail As ProcessStartInfo
            Try

                SendMail = New ProcessStartInfo()
                ' Spaces in the product name become %20; the fixed subject and body text is
                ' already percent-encoded, and the computer ID is appended as returned.
                SendMail.FileName = "mailto:" & MyPasswords.AlviRio_Email & "?subject=" & Lic.mOptions.ProductName.Replace(" ", "%20") & "%20%28request%20for%20single%20license%20activation%20key%29&body=Computer%20Number%3A%20" & MyPasswords.ComputerID()
                SendMail.UseShellExecute = True

                Process.Start(SendMail)
            Catch ex As Exception
            End Try
        Else

            ' Passes the form's window handle as a Long alongside the catalog app.
            Lic.EnterActivationKey(LApp, "", CLng(Me.Handle))
            Call updateLic(Lic)

        End If

    End Sub

    ''' <summary>
    ''' A license tied to catalog apps refreshes the row of each of those apps. updateLvItem exits
    ''' when GetItem finds no row. Otherwise the license's own row is found by iCode.
    ''' </summary>
    Private Sub updateLic(lic As License)

        Dim lvItem As ListViewItem
        If lic.mOptions.AssocLicenseManagerApp.Count > 0 Then
            Dim LicApp As LicenseManagerApp = Nothing
            For Each LicApp In lic.mOptions.AssocLicenseManagerApp
                lvItem = GetItem(LicApp)

                updateLvItem(lvItem, lic, LicApp)
            Next
        Else
            lvItem = GetItem(lic)
            If lvItem IsNot Nothing Then
                updateLvItem(lvItem, lic)
            End If

        End If
    End Sub
    ''' <summary>
    ''' The Tag is first compared with every license's iCode. If none matches, it is treated as a
    ''' catalog app name and that app's AssocLicense is returned, which may itself be Nothing.
    ''' </summary>
    Private Function GetLic(ByVal lvItem As ListViewItem) As License
        Dim str As String = lvItem.Tag

        For Each lic As License In License.LicenseCollection(MyPasswords.mLicense_MY)
            If lic.mOptions.iCode = str Then
                Return lic
            End If
        Next

        Dim lApp As LicenseManagerApp = GetLApp(lvItem)

        If lApp IsNot Nothing Then
            Return lApp.AssocLicense
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first catalog app whose Name equals the row Tag, or Nothing when the catalog is
    ''' not loaded or has no match.
    ''' </summary>
    Private Function GetLApp(ByVal lvItem As ListViewItem) As LicenseManagerApp

        If LicenseManagerApp.mCollection IsNot Nothing Then
            Dim str As String = lvItem.Tag
            For Each lApp As LicenseManagerApp In LicenseManagerApp.mCollection
                If lApp.Name = str Then
                    Return lApp
                End If
            Next

        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Linear scan returning the first row tagged with the license's iCode, or Nothing.
    ''' </summary>
    Private Function GetItem(ByVal Lic As License) As ListViewItem
        GetItem = Nothing

        For Each lvItem As ListViewItem In lvApps.Items
            Dim str As String = lvItem.Tag
            If str = Lic.mOptions.iCode Then
                Return lvItem
            End If
        Next

    End Function
    ''' <summary>
    ''' Linear scan returning the first row tagged with the app's Name, or Nothing.
    ''' </summary>
    Private Function GetItem(ByVal LApp As LicenseManagerApp) As ListViewItem
        GetItem = Nothing

        For Each lvItem As ListViewItem In lvApps.Items
            Dim str As String = lvItem.Tag
            If str = LApp.Name Then
                Return lvItem
            End If
        Next

    End Function

    Private Sub lvApps_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvApps.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' PerformClick raises Click with sender cmdActivate, so the "select first" message applies.
    ''' </summary>
    Private Sub lvApps_DoubleClick(sender As Object, e As EventArgs) Handles lvApps.DoubleClick
        cmdActivate.PerformClick()
    End Sub

    ''' <summary>
    ''' The folder is resolved in this order: the catalog app's bundle path, its installed folder,
    ''' the license's bundle path, then the license's AppPath. An empty result or a failing
    ''' Process.Start is reported with the path and error text.
    ''' </summary>
    Private Sub cmdOpen_Click(sender As Object, e As EventArgs) Handles cmdOpen.Click
        Dim LvItem As ListViewItem = Nothing

        Try
            LvItem = lvApps.SelectedItems(0)
        Catch ex As Exception
            MessageBoxShow("Select an App in the list first.", Me)

            Exit Sub
        End Try

        Dim PathStr As String = ""

        Dim Lic As License = GetLic(LvItem)
        Dim LApp As LicenseManagerApp = GetLApp(LvItem)
        If LApp IsNot Nothing Then
            If LApp.AssocBundle IsNot Nothing Then
                PathStr = LApp.AssocBundle.Path
            End If
        End If

        If PathStr = "" AndAlso LApp IsNot Nothing Then
            If LApp.MatchedInstalledApp IsNot Nothing Then
                PathStr = LApp.MatchedInstalledApp.InstallationFolder
            End If
        End If

        If PathStr = "" AndAlso (Not Lic Is Nothing) Then
            If Lic.mOptions.AssocBundle IsNot Nothing Then
                PathStr = Lic.mOptions.AssocBundle.Path
            Else
                PathStr = Lic.mOptions.AppPath
            End If
        End If

        If PathStr = "" Then
            MessageBoxShow("The application path property of the license is empty", Me)
            Exit Sub
        End If

        Try
            Process.Start(PathStr)

        Catch ex As Exception
            MessageBoxShow("Error when open application path: " & vbCrLf & vbCrLf & PathStr & vbCrLf & vbCrLf & ex.Message, Me)

        End Try

    End Sub

    ''' <summary>
    ''' Undoes the flags and the network handler that frmActivateApps_Load set.
    ''' </summary>
    Private Sub frmActivateApps_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        RemoveHandler License.NetworkLicenseChanged2, AddressOf NewNetworkLicenseComes
        Connect2Server.ActiveConnect2Server.freezeNotification = False
        License.frmActivateApps_Is_On_Suppress_Notification = False
    End Sub

    ''' <summary>
    ''' A link whose data is "webpage" opens the site. Any other link goes to cmdActivate_Click with
    ''' sender lbLogo, which takes the mail path.
    ''' </summary>
    Private Sub lbLogo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lbLogo.LinkClicked

        If e.Link.LinkData.ToString() = "webpage" Then

            Dim Page As String = MyPasswords.WebPageFromEmail()
            Dim myProcessStartInfo As New ProcessStartInfo
            myProcessStartInfo.FileName = Page
            myProcessStartInfo.UseShellExecute = True

            Process.Start(myProcessStartInfo)

        Else
            cmdActivate_Click(lbLogo, e)

        End If
    End Sub

    ''' <summary>
    ''' Shows the hand cursor only over an update or store cell with a non-empty Tag; lvApps_Click
    ''' relies on this cursor state.
    ''' </summary>
    Private Sub lvApps_MouseMove(sender As Object, e As MouseEventArgs)
        If colUpdate Is Nothing Then Exit Sub

        Dim subitem As ListViewItem.ListViewSubItem = GetUpdateItem()

        If subitem Is Nothing Then
            lvApps.Cursor = Cursors.Default
        Else
            Dim SubItemTag As String = ""

            If subitem.Tag Is Nothing Then
            Else
                SubItemTag = subitem.Tag.ToString()
            End If

            If SubItemTag <> "" Then
                lvApps.Cursor = Cursors.Hand
            Else
                lvApps.Cursor = Cursors.Default
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads the current cursor position instead of event arguments, so it works from both
    ''' MouseMove and Click. It checks the update cell (index 4) first, then the store cell (index
    ''' 5) when the row has one.
    ''' </summary>
    Private Function GetUpdateItem() As ListViewItem.ListViewSubItem

        Dim Position As Point

        Position = lvApps.PointToClient(Cursor.Position)

        For Each lvItem As ListViewItem In lvApps.Items
            If lvItem.Bounds.Contains(Position) Then

                Dim subitem As ListViewItem.ListViewSubItem = lvItem.SubItems(4)

                If subitem.Bounds.Contains(Position) Then
                    Return subitem
                ElseIf lvItem.SubItems.Count >= 6 Then
                    subitem = lvItem.SubItems(5)

                    If subitem.Bounds.Contains(Position) Then
                        Return subitem
                    End If
                End If
            End If
        Next

        Return Nothing

    End Function
    ''' <summary>
    ''' Acts only when MouseMove has set the hand cursor, which happens only over a cell with a
    ''' non-empty Tag.
    ''' </summary>
    Private Sub lvApps_Click(sender As Object, e As EventArgs) Handles lvApps.Click
        If colUpdate Is Nothing Then Exit Sub

        If lvApps.Cursor <> Cursors.Hand Then
            Exit Sub
        End If


        Dim subitem As ListViewItem.ListViewSubItem = GetUpdateItem()

        If subitem IsNot Nothing Then
            Dim tag1 As String = subitem.Tag.ToString
            If tag1 <> "" Then
                Dim myProcessStartInfo As New ProcessStartInfo
                myProcessStartInfo.FileName = tag1
                myProcessStartInfo.UseShellExecute = True

                Process.Start(myProcessStartInfo)
            End If

        End If


    End Sub

    Private Sub picLogo_Click(sender As Object, e As EventArgs) Handles picLogo.Click
        Call MyPasswords.LogoClick()
    End Sub

    ''' <summary>
    ''' Needs at least one license and a "License For Apps.exe" in the application folder that
    ''' passes the "4.3.0" version check. The license list is encrypted and passed with the license
    ''' file path to the helper, which is started with the runas verb. The form waits for it to
    ''' exit, then reinitialises every license and refreshes every row.
    ''' </summary>
    Private Sub Elevate(sender As Object, e As EventArgs) Handles cmdElevate.Click
        If License.LicenseCollection(MyPasswords.mLicense_MY).Count = 0 Then
            MessageBoxShow("No app found", Nothing)
            Exit Sub
        End If

        Dim EXEName As String = ""
        EXEName = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "License For Apps.exe")

        If File.Exists(EXEName) Then
            If Not License.CheckLicenseForApps_Version("4.3.0", EXEName) Then
                MessageBoxShow("Function is not available. Please find update for the following app: " & EXEName, Nothing)
                Exit Sub
            End If
        Else
            MessageBoxShow("File not found: " & EXEName, Nothing)
            Exit Sub
        End If

        Dim ElevationInfo As New ProcessStartInfo(EXEName, "")
        With ElevationInfo
            .UseShellExecute = True
            .Verb = "runas"
            .WindowStyle = ProcessWindowStyle.Normal

            Dim olicStr As String = ""
            Dim oLicFile As String = MyPasswords.GetLicenseMYFilePath(Nothing)
            If oLicFile Is Nothing Then
                oLicFile = ""
            End If

            For Each Lic As License In License.LicenseCollection(MyPasswords.mLicense_MY)
                ' Each license adds "name|iCodeAndVersion;", so licenses A and B give "A|a1;B|b2;"
                ' before encryption.
                olicStr = olicStr & Lic.Name & "|" & Lic.mOptions.iCodeAndVersion & ";"
            Next
            olicStr = XProtocol.BrettCrypto.Encrypt(olicStr, MyPasswords.const_Password)
            ' The arguments are a quoted "4.3", the word Elevate, the quoted encrypted list and
            ' the quoted license file path.
            .Arguments = String.Format("""4.3"" Elevate  ""{0}"" ""{1}""", olicStr, oLicFile)
        End With

        Try
            ' WaitForExit blocks the UI thread until the helper ends. Declining the UAC prompt
            ' makes Process.Start throw, and the exception is reported below.
            Dim ElevationProcess As Process = Process.Start(ElevationInfo)
            ElevationProcess.WaitForExit()

            For Each lic As License In License.LicenseCollection(MyPasswords.mLicense_MY)
                lic.ReInitElevatedLicense()
            Next

            For Each lvItem As ListViewItem In lvApps.Items
                Dim Lic As License = Nothing
                Dim LApp As LicenseManagerApp = GetLApp(lvItem)
                If LApp IsNot Nothing Then
                    Lic = LApp.AssocLicense
                Else
                    Lic = GetLic(lvItem)
                End If
                ' Each row takes the license of its catalog app when one exists, otherwise the
                ' license found by its Tag.
                updateLvItem(lvItem, Lic, LApp)
            Next

        Catch ex As Exception
            MessageBoxShow("Error occurs: " & ex.Message, Nothing)
        End Try

    End Sub

    Dim _ShowUpdateAvailOnly As Boolean
    ''' <summary>
    ''' When True, MapDone adds only catalog apps with an available update. It is toggled from the
    ''' options menu, which clears the list first.
    ''' </summary>
    Public Property ShowUpdateAvailOnly As Boolean
        Get
            Return _ShowUpdateAvailOnly
        End Get
        Set(value As Boolean)
            _ShowUpdateAvailOnly = value
        End Set
    End Property

    Dim _AppName2Activate As String
    ''' <summary>
    ''' Matched case-insensitively against license names. In VB Nothing compares equal to "", so an
    ''' unset value means no target app.
    ''' </summary>
    Public Property AppName2Activate As String
        Get
            Return _AppName2Activate
        End Get
        Set(value As String)
            _AppName2Activate = value
        End Set
    End Property

    ''' <summary>
    ''' The check marks are refreshed from a freshly loaded config each time, then the menu opens
    ''' just below the picture box.
    ''' </summary>
    Private Sub pbUpdate_Click(sender As Object, e As EventArgs) Handles pbUpdate.Click
        Dim config As LicenseConfig = LicenseConfig.GetConfig(Nothing)
        UpdateNotificationToolStripMenuItem.Checked = Not config.NoNotification1
        ShowUpdateAvailableOnlyToolStripMenuItem.Checked = ShowUpdateAvailOnly

        popupmenuOptions.Show(pbUpdate, New System.Drawing.Point(2, pbUpdate.Height))

    End Sub

    ''' <summary>
    ''' NoNotification1 is the inverse of the menu check; the change is saved immediately.
    ''' </summary>
    Private Sub UpdateNotificationToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UpdateNotificationToolStripMenuItem.Click
        Dim config As LicenseConfig = LicenseConfig.GetConfig(Nothing)
        config.NoNotification1 = Not config.NoNotification1
        config.Config_Save()

    End Sub

    ''' <summary>
    ''' Clearing first is required because MapDone reuses existing rows and never drops them for the
    ''' filter; only newly added rows are filtered.
    ''' </summary>
    Private Sub ShowUpdateAvailableOnlyToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowUpdateAvailableOnlyToolStripMenuItem.Click
        ShowUpdateAvailOnly = Not ShowUpdateAvailOnly

        lvApps.Items.Clear()
        MapDone()

    End Sub


    ''' <summary>
    ''' The "Click here" link in the note retries the download.
    ''' </summary>
    Private Sub lbNote_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lbNote.LinkClicked
        cmdUpdate_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Starts a fresh mapping with (True, True) and removes the store column so it is rebuilt for
    ''' the new data. If generation is still running, the method returns and the mapping-done event
    ''' calls MapDone later; otherwise the list is rebuilt now.
    ''' </summary>
    Private Sub cmdUpdate_Click(sender As Object, e As EventArgs)
        lbNote.Text = "Connecting ..."
        License.MapWithLicenseManagerApps(True, True)
        If colAppStore IsNot Nothing Then
            lvApps.Columns.Remove(colAppStore)
            colAppStore = Nothing
        End If

        If LicenseManagerApp.IsGenerating Then
            Exit Sub
        End If

        MapDone()
    End Sub
End Class
End Namespace
