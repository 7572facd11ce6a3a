Imports System.IO
Imports System.Net.Sockets

''' <summary>Helpers shared by the tests.</summary>
Module TestSupport
    ''' <summary>A path below the repository's root folder.</summary>
    Function RepoPath(ParamArray parts As String()) As String
        Dim dir = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        Do Until Directory.Exists(Path.Combine(dir, "stubs"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Return Path.Combine({dir}.Concat(parts).ToArray())
    End Function

    ''' <summary>A new iCode, so that nothing an earlier run kept in the registry counts.</summary>
    Function NewCode(prefix As String) As String
        Return prefix & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Runs show, which opens modal windows, and hands each window that opens to answer on the UI
    ''' thread; the window is closed after. Returns the texts of the windows, in order.
    ''' </summary>
    Function WithDialogs(show As Action, Optional answer As Action(Of Form) = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        Dim seen As New HashSet(Of Form)
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Visible AndAlso Not seen.Contains(x)).ToList()
                                   seen.Add(f)
                                   ' Mono's message box draws its text, which it keeps in a field.
                                   Dim msg = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                   texts.Add(f.Text & ": " & If(msg?.GetValue(f), String.Join(" ", f.Controls.Cast(Of Control).Select(Function(c) c.Text))))
                                   If answer IsNot Nothing Then answer(f)
                                   f.Close()
                               Next
                           End Sub
        t.Start()
        Try
            show()
        Finally
            t.Stop()
        End Try
        Return texts
    End Function

    ''' <summary>Starts the licence server stand-in on a port of this machine and waits until it listens.</summary>
    Function StartLicenseServer(port As Integer) As Process
        Dim exe = RepoPath("stubs", "LicenseServer", "bin", "Debug", "net48", "LicenseServer.exe")
        Dim p = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & port) With {.UseShellExecute = False})
        For i = 1 To 100
            Try
                Using c As New TcpClient("localhost", port)
                    Return p
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        p.Kill()
        Throw New TimeoutException("The licence server stand-in did not start.")
    End Function
End Module
