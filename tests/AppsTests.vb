Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Win32

''' <summary>
''' The apps side: a vendor's License MY, its apps list, installed apps, bundles, the app store's
''' update service and the apps dialog, with the stand-ins in stubs/.
''' </summary>
Public Class AppsTests
    Implements IDisposable

    ''' <summary>
    ''' Uninstall entries go under the current user's hive here, so the tests need no machine-wide
    ''' rights, and each entry is removed again by a cleanup.
    ''' </summary>
    Private Const UninstallPath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\"
    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards, so these five values
    ''' are read just before each test and put back by Dispose.
    ''' </summary>
    Private ReadOnly mPass As String = MyPasswords.const_Password
    Private ReadOnly mAcadVer As Double = AppBundle.AcadVer
    Private ReadOnly mDownload As String = My.Settings.download
    ''' <summary>
    ''' Licences made by NewLicense; Dispose takes each out of its vendor's collection so later
    ''' tests don't find them.
    ''' </summary>
    Private ReadOnly mLicenses As New List(Of License)
    ''' <summary>
    ''' Cleanups run in Dispose in the order they were added, before the License MY is switched
    ''' back.
    ''' </summary>
    Private ReadOnly mCleanups As New List(Of Action)

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each lic In mLicenses
            ' The collection is looked up by the licence's own License MY, since each vendor keeps
            ' a separate collection, and the current one may have changed during the test.
            Dim col = License.LicenseCollection(lic.My_mLicense_MY())
            ' Walks backwards from Count to 1 so removing an item doesn't shift the indexes still
            ' to be visited.
            For i = col.Count To 1 Step -1
                If col(i) Is lic Then col.Remove(i)
            Next
        Next
        For Each cleanup In mCleanups
            cleanup()
        Next
        ' Switches back to the License MY whose password was current when the test began; its port
        ' prefix, name and collection follow it.
        MyPasswords.Switch_License_My(mPass)
        AppBundle.AcadVer = mAcadVer
        My.Settings.download = mDownload
        ' Save writes the restored download setting back, undoing any change a test made to the
        ' stored setting.
        My.Settings.Save()
    End Sub

    ''' <summary>Makes "Example Vendor" the current License MY; its registry keys go after the test.</summary>
    Private Sub UseVendor()
        Assert.True(MyPasswords.Load_License_MY_FromFile(RepoPath("stubs", "LicenseMY", "bin", "Debug", "net48", "License MY Example.dll")))
        ' Taken now, while the vendor is current, because a test may switch back to the defaults
        ' before Dispose runs, and RegistryPath would then name another place.
        Dim regPath = MyPasswords.RegistryPath
        mCleanups.Add(Sub()
                          ' With False, DeleteSubKeyTree doesn't throw when a test never created
                          ' the key in that hive.
                          Registry.CurrentUser.DeleteSubKeyTree(regPath, False)
                          Registry.LocalMachine.DeleteSubKeyTree(regPath, False)
                      End Sub)
    End Sub

    ''' <summary>Puts the vendor's apps list where its link points.</summary>
    Private Sub PlaceAppsList()
        Dim link = MyPasswords.AllAppsTxtDownloadLink
        Directory.CreateDirectory(Path.GetDirectoryName(link))
        ' Overwrites any copy left by an earlier run.
        File.Copy(RepoPath("stubs", "AppsList", "all apps.txt"), link, True)
        mCleanups.Add(Sub() File.Delete(link))
    End Sub

    ''' <summary>An uninstall entry of this user, as an installer writes it.</summary>
    Private Sub Install(name As String, publisher As String, version As String)
        ' Each call writes its own subkey under the uninstall path, so several installs in one
        ' test don't overwrite each other.
        Dim keyPath = UninstallPath & NewCode("AppsTests")
        Using key = Registry.CurrentUser.CreateSubKey(keyPath)
            key.SetValue("DisplayName", name)
            key.SetValue("Publisher", publisher)
            key.SetValue("DisplayVersion", version)
            key.SetValue("InstallLocation", "/opt/" & name)
            ' The major part of the version as a DWord; "2.0.1" gives 2, which the Generate test
            ' reads back as the matched app's iCode_Version.
            key.SetValue("VersionMajor", New Version(version).Major, RegistryValueKind.DWord)
        End Using
        mCleanups.Add(Sub() Registry.CurrentUser.DeleteSubKeyTree(keyPath, False))
    End Sub

    Private Function NewLicense(name As String, code As String, version As Version, Optional setup As Action(Of LicenseOptions) = Nothing) As License
        ' A 30-day trial unless setup changes it; the dialog test shows it as "30 day(s) left".
        Dim options As New LicenseOptions With {.iCode = code, .ProductName = name, .ProductVersion = version, .TrialLimit = 30}
        ' Runs after the defaults are set, so setup can override any of them, such as TrialLimit
        ' or TrialMode.
        setup?.Invoke(options)
        Dim lic As New License(options)
        mLicenses.Add(lic)
        Return lic
    End Function

    Private Shared Function App(name As String) As LicenseManagerApp
        ' Single fails the test when the name is missing or listed twice.
        Return LicenseManagerApp.mCollection.Single(Function(a) a.Name = name)
    End Function

    <Fact>
    Sub LicenseMYFromFileSwitchesVendor()
        Dim defaultName = MyPasswords.AlviRio_Name
        ' Kept to prove the vendor gets a collection of its own and the defaults get theirs back.
        Dim defaultLicenses = License.mCollection
        UseVendor()
        Assert.Equal("Example Vendor", MyPasswords.AlviRio_Name)
        Assert.Equal("licences@vendor.example", MyPasswords.AlviRio_Email)
        Assert.Equal("581", MyPasswords.const_portnumber_prefix)
        Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "/example vendor/all apps.txt", MyPasswords.AllAppsTxtDownloadLink)
        Assert.NotSame(defaultLicenses, License.mCollection)
        Dim lic = NewLicense("Vendor App", NewCode("V"), New Version(1, 0))
        ' Licences are indexed by iCode in the current vendor's collection.
        Assert.Same(lic, License.mCollection(lic.mOptions.iCode))

        ' An empty path loads no vendor dll and returns to the library's defaults, port prefix
        ' "567" among them.
        Assert.True(MyPasswords.Load_License_MY_FromFile(""))
        Assert.Equal(defaultName, MyPasswords.AlviRio_Name)
        Assert.Equal("567", MyPasswords.const_portnumber_prefix)
        Assert.Same(defaultLicenses, License.mCollection)
        Assert.False(License.mCollection.Contains(lic.mOptions.iCode))

        ' A Connect2Server made now for the vendor's licence asks with the vendor's password.
        Connect2Server.mConnect2Servers.Remove(lic.My_mLicense_MY())
        Assert.Equal("EXAMPLE_VENDOR_PASSWORD", Connect2Server.GetConnect2Server(lic).mconst_Password())
    End Sub

    <Fact>
    Sub GenerateReadsAppsListAndMatchesInstalledApps()
        UseVendor()
        PlaceAppsList()
        Install("Example Installed Tool", "Example Vendor Ltd", "2.0.1")
        Install("Example Drawing Checker", "Another Company", "9.0")
        ' Reads the apps list and matches it against the uninstall entries written above.
        License.MapWithLicenseManagerApps(False, True)

        ' Nothing here means the list was read fresh, with no fallback.
        Assert.Null(LicenseManagerApp.mError)
        Assert.Equal({"Example Free Viewer", "Example Installed Tool", "Example Drawing Checker"}, LicenseManagerApp.mCollection.Select(Function(a) a.Name))
        Assert.True(App("Example Free Viewer").Free)
        Assert.Equal("EXIT", App("Example Installed Tool").iCode)
        Assert.Equal("2.1", App("Example Installed Tool").UpdateVersion)
        ' Matched by name among this vendor's installed apps only.
        Assert.Equal("/opt/Example Installed Tool", App("Example Installed Tool").MatchedInstalledApp.InstallationFolder)
        Assert.Equal(New Version(2, 0, 1), App("Example Installed Tool").CurrentVersion)
        Assert.Equal(2, App("Example Installed Tool").iCode_Version)
        ' The tool is installed, but under "Another Company", so it stays unmatched.
        Assert.Null(App("Example Drawing Checker").MatchedInstalledApp)
        Assert.Null(App("Example Free Viewer").MatchedInstalledApp)
    End Sub

    <Fact>
    Sub FailedDownloadFallsBackToSavedCopy()
        UseVendor()
        PlaceAppsList()
        License.MapWithLicenseManagerApps(False, True)
        Assert.Null(LicenseManagerApp.mError)
        ' With the list gone, the next read fails and must fall back to what the first read saved.
        File.Delete(MyPasswords.AllAppsTxtDownloadLink)

        License.MapWithLicenseManagerApps(False, True)
        ' The fallback is reported through mError while the app list is still filled from the
        ' saved copy.
        Assert.Equal("Saved download used", LicenseManagerApp.mError?.Message)
        Assert.Equal({"Example Free Viewer", "Example Installed Tool", "Example Drawing Checker"}, LicenseManagerApp.mCollection.Select(Function(a) a.Name))
    End Sub

    ''' <summary>A bundle folder with its PackageContents.xml; the OS is this machine's unless given.</summary>
    Private Shared Function MakeBundle(folder As String, name As String, company As String, seriesMin As String, seriesMax As String,
                                       Optional os As String = Nothing, Optional upgradeCode As String = "", Optional appVersion As String = "1.2.0") As String
        ' Spaces are dropped from the folder name; "Example Drawing Checker" becomes
        ' "ExampleDrawingChecker.bundle".
        Dim bundle = Path.Combine(folder, name.Replace(" ", "") & ".bundle")
        Directory.CreateDirectory(bundle)
        ' Defaults to this machine's OS string, so only a bundle given the other value fails the
        ' OS check.
        os = If(os, If(Environment.Is64BitOperatingSystem, "Win64", "Win32"))
        ' An embedded expression that evaluates to Nothing leaves its attribute out, which is how
        ' a bundle without SeriesMax is made.
        Dim xml = <ApplicationPackage SchemaVersion="1.0" Name=<%= name %> AppVersion=<%= appVersion %> ProductCode="{0D6E7A15-33C2-4A8B-9F00-5B7E2C1D4E66}" UpgradeCode=<%= upgradeCode %>>
                      <CompanyDetails Name=<%= company %> Email="licences@vendor.example"/>
                      <Components Description="Main">
                          <RuntimeRequirements OS=<%= os %> Platform="AutoCAD*" SeriesMin=<%= seriesMin %> SeriesMax=<%= seriesMax %>/>
                          <ComponentEntry AppName=<%= name %> ModuleName="./Contents/App.dll"/>
                      </Components>
                  </ApplicationPackage>
        xml.Save(Path.Combine(bundle, "PackageContents.xml"))
        Return bundle
    End Function

    Private Shared Function TempFolder() As String
        ' A fresh folder under the temp path, deleted in each test's Finally.
        Dim folder = Path.Combine(Path.GetTempPath(), NewCode("bundles"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Sub InitFolderKeepsCompatibleBundlesOfTheCompany()
        UseVendor()
        Dim folder = TempFolder()
        Try
            Dim checker = MakeBundle(folder, "Example Drawing Checker", "Example Vendor Ltd", "R24.0", "R24.3")
            MakeBundle(folder, "Other Company App", "Other Company", "R24.0", "R24.3")
            MakeBundle(folder, "Example Old App", "Example Vendor Ltd", "R19.0", "R19.1")
            MakeBundle(folder, "Example Other OS App", "Example Vendor Ltd", "R24.0", "R24.3", If(Environment.Is64BitOperatingSystem, "Win32", "Win64"))
            Dim names = Function(wildcard As String)
                            ' Cleared first, so each call sees only this folder's bundles; sorting
                            ' the names makes the comparison independent of reading order.
                            AppBundle.ClearCollection()
                            AppBundle.InitFolder(folder, wildcard)
                            Return AppBundle.Collection.Select(Function(b) b.AppName).OrderBy(Function(n) n).ToArray()
                        End Function

            ' 24.1 lies inside R24.0–R24.3; the R19 bundle and the other-OS bundle drop out, and
            ' the wildcard drops the other company.
            AppBundle.AcadVer = 24.1
            ' An upper-case wildcard still matches "Example Vendor Ltd", and the lower-case one at
            ' the next call does too, so company matching ignores case.
            Assert.Equal({"Example Drawing Checker"}, names("*EXAMPLE VENDOR*"))
            Dim bundle = AppBundle.Collection.Single()
            Assert.Equal(checker, bundle.Path)
            ' AppFiles resolves the ModuleName "./Contents/App.dll" against the bundle folder.
            Assert.Equal({Path.Combine(checker, "Contents", "App.dll")}, bundle.AppFiles)
            ' An empty wildcard admits every company, but the series and OS checks still apply.
            Assert.Equal({"Example Drawing Checker", "Other Company App"}, names(""))
            ' With no AutoCAD version known, every series fits.
            AppBundle.AcadVer = 0
            Assert.Equal({"Example Drawing Checker", "Example Old App"}, names("*example vendor*"))
            ' A bundle without SeriesMax fits every later series.
            MakeBundle(folder, "Example Open App", "Example Vendor Ltd", "R24.0", Nothing)
            ' 30 is past R24.3, so only the bundle with no SeriesMax remains.
            AppBundle.AcadVer = 30
            Assert.Equal({"Example Open App"}, names("*example vendor*"))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>Starts the app store stand-in on a free port of this machine and waits until it listens.</summary>
    Private Shared Function StartAppStore(ByRef port As Integer) As Process
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim exe = RepoPath("stubs", "AppStore", "bin", "Debug", "net48", "AppStore.exe")
        ' Output is redirected so the ready line can be read.
        Dim p = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Assert.StartsWith("App store stand-in listening", p.StandardOutput.ReadLine())
        Return p
    End Function

    <Fact>
    Sub GetUpdateInfoAsksTheAppStore()
        UseVendor()
        ' Each line holds tab-separated columns: upgrade code, app version and store web page, as
        ' used below.
        Dim catalogue = File.ReadAllLines(RepoPath("stubs", "AppStore", "catalogue.txt")).Select(Function(l) l.Split(ControlChars.Tab)).ToArray()
        Dim folder = TempFolder()
        ' Mono reads http_proxy once, when a process first asks for the default proxy, and keeps
        ' it; so the test sets that proxy to what http_proxy=http://127.0.0.1:PORT gives.
        Dim proxy = WebRequest.DefaultWebProxy
        Dim port As Integer
        Dim store = StartAppStore(port)
        Try
            ' Lower-casing the upgrade code shows that the store's match ignores case; the version
            ' is the catalogue's, so this bundle is current.
            MakeBundle(folder, "Current", "Example Vendor", "R24.0", "R24.3", , catalogue(0)(0).ToLower, catalogue(0)(1))
            ' Known upgrade code with the default version "1.2.0"; the store reports it as
            ' outdated.
            MakeBundle(folder, "Outdated", "Example Vendor", "R24.0", "R24.3", , catalogue(1)(0))
            ' A new GUID the catalogue can't list.
            MakeBundle(folder, "Unknown", "Example Vendor", "R24.0", "R24.3", , "{" & Guid.NewGuid.ToString.ToUpper & "}")
            AppBundle.AcadVer = 0
            AppBundle.ClearCollection()
            AppBundle.InitFolder(folder)
            ' The store's answer has no whitespace, and its last App, the current one, has a page.
            AppBundle.Collection.Sort(Function(a, b) String.Compare(b.AppName, a.AppName))
            Dim bundle = Function(name As String) AppBundle.Collection.Single(Function(b) b.AppName = name)

            WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port)
            ' Running on a task with a 15-second wait turns a hang into a failed test instead of a
            ' stuck run.
            Assert.True(Threading.Tasks.Task.Run(AddressOf AppBundle.GetUpdateInfo).Wait(15000))
            ' Status 2 for the current bundle, 3 for the outdated one, 5 for one the store doesn't
            ' list; 4 below when no answer arrives.
            Assert.Equal(2, bundle("Current").Status)
            Assert.Equal(catalogue(0)(2), bundle("Current").AppStoreWebPage)
            Assert.Equal(3, bundle("Outdated").Status)
            Assert.Equal(catalogue(1)(2), bundle("Outdated").AppStoreWebPage)
            Assert.Equal(5, bundle("Unknown").Status)
            Assert.Null(bundle("Unknown").AppStoreWebPage)

            ' With no service behind the proxy, no bundle gets an answer.
            store.Kill()
            ' Waiting for exit makes sure nothing answers behind the proxy any more.
            store.WaitForExit()
            AppBundle.GetUpdateInfo()
            Assert.All(AppBundle.Collection, Sub(b) Assert.Equal(4, b.Status))
            Assert.All(AppBundle.Collection, Sub(b) Assert.Null(b.AppStoreWebPage))
        Finally
            ' Restored in Finally, because the default proxy is shared by the whole test process.
            WebRequest.DefaultWebProxy = proxy
            If Not store.HasExited Then store.Kill()
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>Opens the apps dialog and returns its rows (name, then the other cells) and its title.</summary>
    Private Shared Function AppsDialogRows(updateOnly As Boolean, ByRef title As String) As Dictionary(Of String, String())
        Dim rows As New Dictionary(Of String, String())
        Dim texts As List(Of String)
        Using f As New frmActivateApps With {.ShowUpdateAvailOnly = updateOnly}
            texts = WithDialogs(Sub() f.ShowDialog(),
                                Sub(w)
                                    ' Only the apps dialog itself is read; any other window passed
                                    ' to the callback is skipped.
                                    If w IsNot f Then Return
                                    For Each item As ListViewItem In f.lvApps.Items
                                        ' Skip(1) drops the first subitem, which repeats the
                                        ' item's text, already used as the key.
                                        rows.Add(item.Text, item.SubItems.Cast(Of ListViewItem.ListViewSubItem).Skip(1).Select(Function(s) s.Text).ToArray())
                                    Next
                                End Sub)
            ' Read after ShowDialog returns and before the Using block disposes the form.
            title = f.Text
        End Using
        Assert.Equal(1, texts.Count)
        Return rows
    End Function

    <Fact>
    Sub AppsDialogListsLicencesAndApps()
        UseVendor()
        PlaceAppsList()
        Install("Example Installed Tool", "Example Vendor Ltd", "2.0.1")
        NewLicense("Example Drawing Checker", NewCode("DC"), New Version(1, 2))
        NewLicense("Example Installed Tool", NewCode("IT"), New Version(2, 0),
                   Sub(o)
                       o.TrialMode = License.TrialMode.ModelSpaceCount
                       o.TrialLimit = 100
                       ' The model-space trial needs an AutoCAD object; its row shows "Trial
                       ' license." with no day count.
                       o.AcadAppCOM = New AutoCAD.AcadApplication
                   End Sub)
        ' An empty iCode makes a free licence, listed as "Free App".
        NewLicense("Example Free Viewer", "", New Version(1, 0))
        NewLicense("Example Layer Tool", NewCode("LT"), New Version(3, 1))
        License.MapWithLicenseManagerApps(False, True)

        Dim title As String = Nothing
        Dim rows = AppsDialogRows(False, title)
        Assert.Equal("Example Vendor Apps | 4 apps found", title)
        Assert.Equal({"1.2", "Trial license. 30 day(s) left.", "Single", "▷ Up to date"}, rows("Example Drawing Checker"))
        ' Installed 2.0.1 against the list's 2.1 gives "Update available".
        Assert.Equal({"2.0", "Trial license.", "Single", "▷ Update available"}, rows("Example Installed Tool"))
        Assert.Equal({"1.0", "", "Free App", "▷ Up to date"}, rows("Example Free Viewer"))
        ' A licence with no app in the list.
        Assert.Equal({"3.1", "Trial license. 30 day(s) left.", "Single", "Not found"}, rows("Example Layer Tool"))

        ' Only apps with an update are listed; the title count drops to 1.
        rows = AppsDialogRows(True, title)
        Assert.Equal("Example Vendor Update Available Apps | 1 apps found", title)
        Assert.Equal({"Example Installed Tool"}, rows.Keys)
    End Sub

    <Fact>
    Sub ElevateStoresTheUsersKeysForAllUsers()
        UseVendor()
        ' iCode_Version 2 becomes the ".2" in iCodeAndVersion, which the helper splits off again.
        Dim lic = NewLicense("Example Drawing Checker", NewCode("EL"), New Version(1, 2), Sub(o) o.iCode_Version = 2)
        Dim reg As New LicenseRegKey(lic)
        ' Written only to the current user's key, so the machine hive lacks it and ForAllUser is
        ' False.
        reg.regkey_cu.SetValue("ActivationKey", "not a key")
        ' Closed, as Mono keeps the values of a key while it is open, and reads what the helper
        ' stores only when the key is opened again.
        reg.regkey_cu.Close()
        reg.regkey.Close()
        Assert.False(lic.ForAllUser)

        ' The arguments as Elevate builds them.
        Dim list = XProtocol.BrettCrypto.Encrypt(lic.Name & "|" & lic.mOptions.iCodeAndVersion & ";", MyPasswords.const_Password)
        Dim helper = Process.Start("mono", String.Format("""{0}"" ""4.3"" Elevate  ""{1}"" ""{2}""",
            RepoPath("stubs", "LicenseForApps", "bin", "Debug", "net48", "License For Apps.exe"), list, MyPasswords.GetLicenseMYFilePath(Nothing)))
        helper.WaitForExit()
        Assert.Equal(0, helper.ExitCode)
        ' Reread, so the licence sees what the helper wrote to the machine hive.
        lic.ReInitElevatedLicense()
        Assert.Equal("not a key", New LicenseRegKey(lic).GetValue("ActivationKey", False))
        Assert.True(lic.ForAllUser)
    End Sub

    <Fact>
    Sub DeactivateRemovesTheStoredKey()
        UseVendor()
        Dim lic = NewLicense("Example Drawing Checker", NewCode("DA"), New Version(1, 2))
        ' Setting the key stores it in both hives, which the next lines check.
        lic.ActivationKey = "not a key"
        ' The licence's key in each hive; Mono keeps key names in lower case.
        Dim group = MyPasswords.RegistryPath & "\" & MyPasswords.RegistryKeyGroupName
        ' The subkey is found by its "{iCode" prefix because its full name also carries the
        ' version and drive serial; the comparison ignores case.
        Dim keys = {Registry.CurrentUser, Registry.LocalMachine}.Select(
            Function(hive) hive.OpenSubKey(group & "\" & hive.OpenSubKey(group).GetSubKeyNames().
                Single(Function(n) n.StartsWith("{" & lic.mOptions.iCode, StringComparison.OrdinalIgnoreCase)))).ToArray()
        Assert.All(keys, Sub(k) Assert.Equal("not a key", k.GetValue("ActivationKey")))

        ' Deactivate shows no dialog here.
        Assert.Empty(WithDialogs(Sub() lic.Deactivate()))
        Assert.All(keys, Sub(k) Assert.Null(k.GetValue("ActivationKey")))
        Assert.Equal("", lic.ActivationKey)
        ' Rereading proves the key is gone from storage, not only from memory.
        lic.ReInitElevatedLicense()
        Assert.Equal("", lic.ActivationKey)
    End Sub
End Class
