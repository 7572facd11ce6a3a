Imports Microsoft.Win32

Namespace AlviRio
''' <summary>A program installed on this PC, from the registry's uninstall entries.</summary>
Friend Class InstalledApp
    Public Name As String
    Public CurrentVersion As String
    Public InstallationFolder As String
    Public iCode_Version As Integer

    ''' <summary>
    ''' Holds the result of the last ScanInstalledApps. Each scan assigns a new list, so a reference
    ''' taken earlier keeps the older entries.
    ''' </summary>
    Public Shared mCollection As New List(Of InstalledApp)

    ''' <summary>Keeps the entries whose publisher fits const_Package_CompanyDetail_Wildcard.</summary>
    Shared Sub ScanInstalledApps()
        mCollection = New List(Of InstalledApp)
        Dim wildcard = MyPasswords.const_Package_CompanyDetail_Wildcard.ToLower
        For Each hive In {Registry.LocalMachine, Registry.CurrentUser}
            ' Both hives and both registry views are read, and nothing is merged, so an app listed
            ' in more than one place appears once for each place.
            For Each keypath In {"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", "SOFTWARE\WOW6432Node\Microsoft\Windows\CurrentVersion\Uninstall"}
                Using uninstall = hive.OpenSubKey(keypath)
                    If uninstall Is Nothing Then Continue For
                    For Each subname In uninstall.GetSubKeyNames()
                        Using entry = uninstall.OpenSubKey(subname)
                            Dim publisher As String = entry.GetValue("Publisher", "")
                            Dim name As String = entry.GetValue("DisplayName", "")
                            ' Entries without a DisplayName are skipped. Publisher and pattern are
                            ' both lowercased, so the Like match ignores case, while Like's * ? #
                            ' and [ ] still act as wildcards.
                            If name = "" OrElse Not publisher.ToLower Like wildcard Then Continue For
                            Dim app As New InstalledApp
                            With app
                                .Name = name
                                .CurrentVersion = entry.GetValue("DisplayVersion", "")
                                .InstallationFolder = entry.GetValue("InstallLocation", "")
                                ' A missing DisplayVersion or InstallLocation gives "", and a
                                ' missing VersionMajor gives 0.
                                .iCode_Version = CInt(entry.GetValue("VersionMajor", 0))
                            End With
                            mCollection.Add(app)
                        End Using
                    Next
                End Using
            Next
        Next
    End Sub
End Class
End Namespace
