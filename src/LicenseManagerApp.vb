' Builds a list of LicenseManagerApp entries from a tab-separated app list, then matches each
' entry to an installed app. The list is read from a local file or downloaded, decrypted and
' cached in settings. Generate clears old links, applies a minimum download interval and scans
' installed apps, then DownloadAndDecrypt hands off to DownloadCompleted. DownloadCompleted parses
' each line through CreateApp and ends in MapWithInstalledApps, which clears IsGenerating and
' raises GenerateDone. Shared state is held twice: in current fields and in dictionaries keyed by
' const_Password. LicenseMYSwitched copies a key's dictionary entries back into the current
' fields.
Imports System.IO
Imports System.Net
Imports AlviRio.XProtocol
Imports AlviRio.XProtocol.BrettCrypto


Namespace AlviRio
Class LicenseManagerApp
    ''' <summary>
    ''' CreateApp fills these from the tab-separated columns: iCode from column 1, Trial 2, SpecCode
    ''' 3, UpdateVersion 5, WebPage 4 and Name from column 0.
    ''' </summary>
    Property iCode As String
    Property Name As String
    Property Trial As String
    Property SpecCode As String
    Property UpdateVersion As String

    Enum UpdateStatus
        None
        Unknown
        UpToDate
        UpdateAvailable
        CantConnect
        NotOnStore
    End Enum

    ''' <summary>
    ''' Prefers the license's ProductVersion only when this app is the license's best name match.
    ''' Otherwise it falls back to the bundle version, then the matched installed app, then the
    ''' license again. With none of these it returns an empty Version.
    ''' </summary>
    ReadOnly Property CurrentVersion As Version
        Get
            If AssocLicense IsNot Nothing AndAlso Not AssocLicense.IsAutomaticallyCreatedByLicenseExtension Then
                ' Starting below zero lets the first app be picked at any score. Because the
                ' comparison is strict, ties keep the earlier app: scores 70, 90, 90 select the
                ' second app.
                Dim maxMatch As Double = -1
                Dim likelyapp As LicenseManagerApp = Nothing
                For Each app As LicenseManagerApp In AssocLicense.mOptions.AssocLicenseManagerApp
                    Dim match As Double = MatchTexts(app.Name, AssocLicense.mOptions.ProductName, False, {MatchAppsNameShouldOmitThisText})
                    If match > maxMatch Then
                        maxMatch = match
                        likelyapp = app
                    End If
                Next

                If likelyapp Is Me Then
                    Return AssocLicense.mOptions.ProductVersion
                End If
            End If

            If AssocBundle IsNot Nothing Then
                ' Parses the bundle's version string with the Version constructor, so a malformed
                ' string raises here instead of falling through.
                Return New Version(AssocBundle.AppVersion)
            End If
            If MatchedInstalledApp IsNot Nothing Then
                Return New Version(MatchedInstalledApp.CurrentVersion)
            End If

            If AssocLicense IsNot Nothing Then
                Return AssocLicense.mOptions.ProductVersion
            End If

            Return New Version
        End Get
    End Property

    ''' <summary>
    ''' Gives 0 when MapWithInstalledApps found no installed app for this entry.
    ''' </summary>
    Function iCode_Version() As Integer
        If MatchedInstalledApp IsNot Nothing Then Return MatchedInstalledApp.iCode_Version

        Return 0
    End Function

    Property WebPage As String

    REM EXPAND DICT 20190305
    Private Shared mCollections As New Dictionary(Of String, List(Of LicenseManagerApp))
    ''' <summary>
    ''' This field and the other public or private single fields below mirror the dictionary entry
    ''' for the current const_Password key.
    ''' </summary>
    Public Shared mCollection As List(Of LicenseManagerApp)

    REM EXPAND DICT 20190305
    Private Shared mErrors As New Dictionary(Of String, Exception)
    Public Shared mError As Exception

    REM EXPAND DICT 20190305
    Private Shared mIsGeneratings As New Dictionary(Of String, Boolean)
    Public Shared IsGenerating As Boolean


    REM EXPAND DICT 20190305
    Private Shared mdestfiles As New Dictionary(Of String, String)
    Private Shared mdestfile As String

    REM EXPAND DICT 20190305
    Private Shared mLatestDownloadTimes As New Dictionary(Of String, Date)
    Private Shared mLatestDownloadTime As Date

    ''' <summary>
    ''' Reloads every mirror field for the current key. A key that was never stored resets to
    ''' Nothing, "", False or the minimum date, so the next Generate for that key downloads again.
    ''' </summary>
    Friend Shared Sub LicenseMYSwitched()
        REM EXPAND DICT 20190305
        If mCollections.ContainsKey(const_Password) Then mCollection = mCollections.Item(const_Password) Else mCollection = Nothing
        If mErrors.ContainsKey(const_Password) Then mError = mErrors.Item(const_Password) Else mError = Nothing
        If mIsGeneratings.ContainsKey(const_Password) Then IsGenerating = mIsGeneratings.Item(const_Password) Else IsGenerating = False
        If mdestfiles.ContainsKey(const_Password) Then mdestfile = mdestfiles.Item(const_Password) Else mdestfile = ""
        If mLatestDownloadTimes.ContainsKey(const_Password) Then mLatestDownloadTime = mLatestDownloadTimes.Item(const_Password) Else mLatestDownloadTime = Nothing

    End Sub

    ''' <summary>
    ''' Breaks the links between licenses, bundles and apps in both directions so the next matching
    ''' starts from nothing. Only License.mCollection and the current key's list are touched.
    ''' </summary>
    Shared Sub ClearRelationShips()
        For Each lic As License In License.mCollection
            If lic.mOptions.AssocBundle IsNot Nothing Then
                lic.mOptions.AssocBundle.AssocLicense = Nothing
                lic.mOptions.AssocBundle = Nothing
            End If
            lic.mOptions.AssocLicenseManagerApp.Clear()
        Next

        If mCollection IsNot Nothing Then
            For Each app As LicenseManagerApp In mCollection
                If app.AssocBundle IsNot Nothing Then
                    app.AssocBundle.AssocLicenseManagerApp = Nothing
                    app.AssocBundle = Nothing
                End If
                app.AssocLicense = Nothing
            Next
        End If
    End Sub

    Public Shared Sub Generate(Optional RunAsync As Boolean = False, Optional ForceRefresh As Boolean = False)
        ' A call made while a run is pending returns without raising GenerateDone.
        If IsGenerating Then Exit Sub
        If mErrors.Keys.Contains(const_Password) Then mError = mErrors.Item(const_Password)

        ClearRelationShips()

        ' With no download link configured, the result is an empty list, and no scan or download
        ' takes place.
        If AllAppsTxtDownloadLink = "" Then
            mCollection = New List(Of LicenseManagerApp)
            REM EXPAND DICT 20190305
            mCollections.Item(const_Password) = mCollection
            RaiseEvent GenerateDone()
            Exit Sub
        End If

        Dim licconfig As AlviRio.LicenseConfig = AlviRio.LicenseConfig.GetConfig(Nothing)
        ' Throttles downloads. For example, with an interval of ten minutes and a last download
        ' four minutes ago, the existing list is kept. The minimum-date default lets the first
        ' call pass.
        If Not ForceRefresh AndAlso Now - mLatestDownloadTime < licconfig.AllAppsDownloadMinInterval Then
            'Just take the existing LicenseManagerApps to process... .
            Debug.WriteLine("Downloaded. Just take the existing LicenseManagerApps to process ... ")
            RaiseEvent GenerateDone()
            Exit Sub
        End If

        ' The time is stamped before downloading, so a failed download also starts the interval.
        mError = Nothing
        REM EXPAND DICT 20190305
        mErrors.Item(const_Password) = mError
        REM EXPAND DICT 20190305
        mLatestDownloadTime = Now
        mLatestDownloadTimes.Item(const_Password) = mLatestDownloadTime


        ' Stays True until MapWithInstalledApps resets it at the end of DownloadCompleted.
        IsGenerating = True
        REM EXPAND DICT 20190305
        mIsGeneratings.Item(const_Password) = IsGenerating

        mCollection = New List(Of LicenseManagerApp)
        REM EXPAND DICT 20190305
        mCollections.Item(const_Password) = mCollection

        'Need to read InstalledApps first to match appstxt.
        'for those InstalledApp not found in appstxt, 
        'there is possibilty to create a LicenseManagerApp.
        InstalledApp.ScanInstalledApps()

        DownloadAndDecrypt(RunAsync)
    End Sub
    Private Shared Function ReturnTrueDelegate() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' A link that names an existing file is used in place. Any other link is downloaded into a
    ''' temporary file.
    ''' </summary>
    Private Shared Function DownloadAndDecrypt(Optional RunAsync As Boolean=false) As Boolean

        Dim URL As String = AllAppsTxtDownloadLink
        If File.Exists(URL) Then
            mdestfile = URL
            REM EXPAND DICT 20190305
            mdestfiles(const_Password) = URL
            DownloadCompleted(Nothing, Nothing)
        Else
            ' Resetting RunAsync means the download below always runs synchronously, and
            ' DownloadCompleted finishes before this returns.
            RunAsync = False

            ' These settings apply to the whole process, not only to this WebClient.
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            Dim webClient As New WebClient
            Using (webClient)
                mdestfile = GetTempFileName()

                REM 20190305
                mdestfiles(const_Password) = mdestfile

                Try
                    If RunAsync Then
                        AddHandler webClient.DownloadFileCompleted, AddressOf DownloadCompleted
                        webClient.DownloadFileAsync(New Uri(AllAppsTxtDownloadLink), mdestfile)
                    Else
                        webClient.DownloadFile(New Uri(AllAppsTxtDownloadLink), mdestfile)
                        DownloadCompleted(Nothing, Nothing)
                    End If
                    Return True
                Catch ex As Exception
                    File.WriteAllText(mdestfile, "")
                    DownloadCompleted(Nothing, Nothing)
                End Try

            End Using
        End If

        Return True
    End Function

    ''' <summary>
    ''' Deletes leftover download*.tmp files in the application folder. The new name uses the
    ''' current millisecond (0 to 999), for example download437.tmp.
    ''' </summary>
    Private Shared Function GetTempFileName() As String
        For Each filePath As String In Directory.GetFiles(My.Application.Info.DirectoryPath, "download*.tmp")
            Try
                File.Delete(filePath)
            Catch ex As Exception
            End Try
        Next

        Dim s_filename As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "download" & Now.Millisecond.ToString & ".tmp")
        If File.Exists(s_filename) Then
            Try
                File.Delete(s_filename)
            Catch ex As Exception
            End Try

        End If

        Return s_filename
    End Function
    ''' <summary>
    ''' Each key whose recorded file exists becomes mdestfile and is passed to Switch_License_My.
    ''' With several such keys, the last one enumerated is the one processed below.
    ''' </summary>
    Private Shared Sub DownloadCompleted(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
        mdestfile = ""
        REM 20190305
        For Each s_Password As String In mdestfiles.Keys
            Dim destfilex = mdestfiles(s_Password)
            If File.Exists(destfilex) Then
                mdestfile = destfilex
                Switch_License_My(s_Password)
            End If
        Next


        Dim decryStr As String = ""


        If mdestfile <> "" Then
            Try
                decryStr = BrettCrypto.DecryptFile(mdestfile, const_Password)
            Catch ex As Exception
                decryStr = ""
            Finally

                Try
                    If decryStr <> "" Then
                        ' Caches the text re-encrypted, with const_Password appended as a marker.
                        ' The check further down accepts the cache only when the marker matches
                        ' the current key, then strips it before decrypting.
                        My.Settings.download = BrettCrypto.Encrypt(decryStr, const_Password) & const_Password
                        My.Settings.Save()
                    End If
                    ' A local source file is kept; only a temporary download is deleted.
                    If AllAppsTxtDownloadLink = mdestfile Then
                        'Do nothing
                    Else
                        File.Delete(mdestfile)
                    End If
                Catch
                End Try
            End Try
        End If
        ' Writes the decrypted text to "AllApps Dec.txt" in the application folder, even when the
        ' text is empty.
        IO.File.WriteAllText(IO.Path.Combine(My.Application.Info.DirectoryPath, "AllApps Dec.txt"), decryStr)
        If mdestfile = "" OrElse decryStr = "" Then
            If My.Settings.download.EndsWith(const_Password) Then
                decryStr = My.Settings.download
                decryStr = decryStr.Substring(0, decryStr.Length - const_Password.Length)
                decryStr = BrettCrypto.Decrypt(decryStr, const_Password)
                ' Reports through mError that the cached copy replaced a fresh download.
                mError = New Exception("Saved download used")
                REM EXPAND DICT 20190305
                mErrors.Item(const_Password) = mError
            End If
        End If
        mdestfile = ""
        REM EXPAND DICT 20190305
        mdestfiles(const_Password) = mdestfile

        ' Replaces the list again, so entries built earlier in this run are dropped.
        mCollection = New List(Of LicenseManagerApp)
        REM EXPAND DICT 20190305
        mCollections(const_Password) = mCollection
        If decryStr <> "" Then
            ' Splits only on CRLF, so a file with LF-only line breaks becomes one line. An
            ' exception ends the loop but keeps the apps already added.
            Dim txtSplit() As String = decryStr.Split({vbCrLf}, StringSplitOptions.None)
            Try
                For Each line As String In txtSplit
                    CreateApp(line)
                Next
            Catch ex As Exception
                MessageBoxShow("Error reading Apps Update Info: " & ex.Message, Nothing)
            End Try
        Else
            ' Only an asynchronous completion carries an error. Synchronous calls pass Nothing,
            ' which leaves mError empty.
            If e IsNot Nothing AndAlso e.Error IsNot Nothing Then
                mError = e.Error
            Else
                mError = Nothing
            End If
            REM EXPAND DICT 20190305
            mErrors(const_Password) = mError
        End If


        MapWithInstalledApps()
    End Sub
    ''' <summary>
    ''' Split always yields at least one element, so column 0 exists. An empty line gives an empty
    ''' Name and is skipped. For a short line such as "App", a tab, "X", a tab and "1", iCode is "X"
    ''' and Trial is "1". SpecCode, WebPage and UpdateVersion stay Nothing, and the app is still
    ''' added.
    ''' </summary>
    Private Shared Sub CreateApp(ByVal textline As String)
        Dim txtSplit() As String = textline.Split({vbTab}, StringSplitOptions.None)

        Dim newApp As New LicenseManagerApp
        With newApp
            Try : .Name = txtSplit(0) : Catch ex As Exception : End Try

            If .Name.Contains("BatchAttEdit") Then
                Debug.WriteLine("check this to see why there is AppCode.1?")
            End If
            If .Name <> "" Then

                Try
                    .iCode = txtSplit(1)
                    .Trial = txtSplit(2)
                    .SpecCode = txtSplit(3)
                    .WebPage = txtSplit(4)
                    .UpdateVersion = txtSplit(5)
                Catch ex As Exception
                End Try

                mCollection.Add(newApp)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Matches list entries to installed apps greedily and one-to-one. Pairs scoring at least 80
    ''' are taken highest first. Example: A–X scores 95, B–X 90 and B–Y 85. A gets X, B's claim on X
    ''' is skipped, and B gets Y.
    ''' </summary>
    Private Shared Sub MapWithInstalledApps()
        Dim matchAttributes As New List(Of Object)

        For Each licApp As LicenseManagerApp In mCollection
            For Each installed As InstalledApp In InstalledApp.mCollection
                Dim match As Double = MatchTexts(licApp.Name, installed.Name, False, {MatchAppsNameShouldOmitThisText})
                If match >= 80 Then
                    matchAttributes.Add(New Object() {match, licApp, installed})
                End If

            Next
        Next
        ' Sorts descending by score. List.Sort is not stable, so pairs with equal scores may be
        ' taken in any order.
        matchAttributes.Sort(Function(item1, item2)
                                 Dim retPercentage1 As Double = item1(0)
                                 Dim retPercentage2 As Double = item2(0)
                                 If retPercentage1 > retPercentage2 Then
                                     Return -1
                                 End If
                                 If retPercentage1 < retPercentage2 Then
                                     Return 1
                                 End If
                                 Return 0
                             End Function)
        Dim matchedInstalledApps As New List(Of InstalledApp)
        For Each item In matchAttributes
            Dim licenseApp As LicenseManagerApp = item(1)
            Dim installed As InstalledApp = item(2)
            ' Skips the pair when the installed app is already claimed or the list entry already
            ' has a match.
            If matchedInstalledApps.Contains(installed) Then
            ElseIf licenseApp.MatchedInstalledApp IsNot Nothing Then
            Else
                licenseApp.MatchedInstalledApp = installed
                matchedInstalledApps.Add(installed)
            End If
        Next

        ' Every path through DownloadCompleted reaches this point, which ends the run started by
        ' Generate.
        IsGenerating = False
        REM EXPAND DICT 20190305
        mIsGeneratings(const_Password) = IsGenerating


        RaiseEvent GenerateDone()
    End Sub

    Public Shared Event GenerateDone()

    Friend Property MatchedInstalledApp As InstalledApp

    Friend Property AssocLicense As License


    Public Sub New()
    End Sub

    ''' <summary>
    ''' In Visual Basic, a Nothing string compares equal to "", so an entry whose line lacked column
    ''' 1 also counts as free.
    ''' </summary>
    ReadOnly Property Free As Boolean
        Get
            Return iCode = ""
        End Get
    End Property

    ''' <summary>
    ''' ClearRelationShips resets this link together with the bundle's back-reference.
    ''' </summary>
    Friend AssocBundle As AppBundle

End Class
End Namespace
