Imports System.Threading

''' <summary>
''' The network licence end to end: licences ask the licence server stand-in, which always refuses,
''' on this machine (the default server address) through Connect2Server.
''' </summary>
Public Class NetworkTests
    Implements IDisposable

    ''' <summary>
    ''' Every server process a test starts is kept here, so that Dispose can kill it when the test
    ''' ends.
    ''' </summary>
    Private ReadOnly mServers As New List(Of Process)

    Public Sub New()
        License.frmActivateApps_Is_On_Suppress_Notification = True
        ' ResetAll runs both here and in Dispose, so the shared Connect2Server that the tests read
        ' through ActiveConnect2Server starts and ends each test reset.
        Connect2Server.ResetAll()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Connect2Server.ResetAll()
        For Each p In mServers
            ' HasExited guards Kill, which can throw for a process that has already ended.
            If Not p.HasExited Then p.Kill()
        Next
    End Sub

    Private Function StartServer(port As Integer) As Process
        ' StartLicenseServer returns only once the port accepts a TCP connection, which is about
        ' 100 tries of 100 ms each, and it throws otherwise.
        Dim p = StartLicenseServer(port)
        mServers.Add(p)
        Return p
    End Function

    ''' <summary>
    ''' A network licence; its Connect2Server has no address, so it asks this machine, on port. A new
    ''' Connect2Server loads the saved starter licences, with no error box.
    ''' </summary>
    Private Shared Function NetworkLicense(port As Integer) As License
        Dim lic As New License(New LicenseOptions With {.iCode = NewCode("N"), .ProductName = "Net App", .ProductVersion = New Version(1, 2)})
        lic.ActivationKey = "Network License"
        Dim c2s As Connect2Server = Nothing
        ' WithDialogs returns the text of each window that opened, so Assert.Empty fails if any
        ' window appears while the Connect2Server is obtained.
        Assert.Empty(WithDialogs(Sub() c2s = Connect2Server.GetConnect2Server(lic)))
        ' With an empty address the request goes to this machine; RefusalShowsInActivationDialog
        ' later finds ServerAddress set to Environment.MachineName.
        c2s.ServerAddress = ""
        c2s.PortNumber = port.ToString
        Return lic
    End Function

    ''' <summary>Waits up to 5 s for the socket threads, pumping the UI thread meanwhile.</summary>
    Private Shared Function Eventually(cond As Func(Of Boolean)) As Boolean
        Dim sw = Stopwatch.StartNew
        ' cond is tried before the first wait, so a condition that already holds returns at once;
        ' DoEvents lets the UI thread handle what the socket threads queued.
        Do Until cond() OrElse sw.ElapsedMilliseconds > 5000
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        ' cond is checked once more after the timeout, so a change during the last sleep still
        ' counts, and the caller asserts on the result.
        Return cond()
    End Function

    <Fact>
    Sub RefusalShowsInActivationDialog()
        ' Each test uses its own port, from 56711 to 56715, with 56703 as the search target, so a
        ' server from one test never answers another.
        StartServer(56711)
        Dim lic = NetworkLicense(56711)
        Dim status = "", message = ""
        WithDialogs(Sub() lic.EnterActivationKey("", 0),
                    Sub(f)
                        Dim fa = TryCast(f, frmActivate)
                        If fa Is Nothing Then Return
                        ' The labels are read right after the click and before WithDialogs closes
                        ' the form.
                        fa.tabControl.SelectTab(1)
                        fa.cmdOK.PerformClick()
                        status = fa.lbStatus.Text
                        message = fa.lbMessage4.Text
                    End Sub)
        Assert.Equal(License.ServerStatus.NoLicense, lic.Status)
        Assert.StartsWith("No Network License received", status)
        Assert.Equal("The license server has no license for this app.", message)
        Assert.Equal(lic.NetworkStatus2Text, message)
        Assert.Equal(Environment.MachineName, Connect2Server.ActiveConnect2Server.ServerAddress)
    End Sub

    <Fact>
    Sub NoServerIsToldAndKeepsNoStarterLicences()
        Dim lic = NetworkLicense(56712)
        Assert.Equal("", lic.Licensed(True, False, False))
        Dim c2s = Connect2Server.ActiveConnect2Server
        ' No server listens on 56712, so the failure only shows once the socket threads report
        ' NoServer.
        Assert.True(Eventually(Function() c2s.mMessenger.NoServer()))
        Dim message = ""
        ' CType, unlike TryCast, throws if the first window to open is not frmActivate.
        WithDialogs(Sub() lic.EnterActivationKey("", 0), Sub(f) message = CType(f, frmActivate).lbMessage4.Text)
        Assert.StartsWith("Server not found, or Port Number is invalid.", message)
    End Sub

    <Fact>
    Sub LicencesCheckedBeforeTheConnectionStandsAreAllAnswered()
        Dim first = NetworkLicense(56713)
        Dim second = NetworkLicense(56713)
        first.Licensed(True, False, False)
        second.Licensed(True, False, False)
        ' Both licences have asked before any server exists.
        Assert.True(Eventually(Function() Connect2Server.ActiveConnect2Server.mMessenger.NoServer()))
        StartServer(56713)
        ' Only the first licence asks again, yet both must get NoLicense, so the second licence's
        ' earlier request has to be sent once the connection stands.
        first.Licensed(True, False, False)
        Assert.True(Eventually(Function() first.Status = License.ServerStatus.NoLicense AndAlso second.Status = License.ServerStatus.NoLicense))
    End Sub

    <Fact>
    Sub LateRefusalDoesNotReadActivated()
        StartServer(56714)
        Dim lic = NetworkLicense(56714)
        Dim shown As Boolean, status = ""
        WithDialogs(Sub() lic.EnterActivationKey("", 0),
                    Sub(f)
                        Dim fa = CType(f, frmActivate)
                        ' The refusal comes on a socket thread after Licensed has returned.
                        lic.Licensed(True, False, False)
                        shown = Eventually(Function() fa.lbMessage4.Text = lic.NetworkStatus2Text(License.ServerStatus.NoLicense))
                        status = fa.lbStatus.Text
                    End Sub)
        Assert.True(shown)
        Assert.StartsWith("No Network License received", status)
    End Sub

    <Fact>
    Sub PortSearchFindsTheServerOnAnotherPort()
        StartServer(56703)
        Dim lic = NetworkLicense(56715)
        Dim c2s = Connect2Server.ActiveConnect2Server
        Dim found As Boolean
        ' The handler is attached before the search starts, so that a quick find is not missed.
        AddHandler c2s.NewPortFound, Sub() found = True
        lic.Licensed(True, False, False)
        c2s.SearchingForPort()
        Assert.True(Eventually(Function() found))
        Assert.Equal("56703", c2s.PortNumber)
        ' The pending request goes to the new port and gets its answer there.
        Assert.True(Eventually(Function() lic.Status = License.ServerStatus.NoLicense))
    End Sub
End Class
