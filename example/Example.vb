''' <summary>
''' What an AutoCAD plug-in does with the library: it tells its licences, checks each one and its
''' trial, and opens the activation dialog or the apps dialog when asked.
''' Run with no argument to print only, with "activate" or with "apps" to open a dialog.
''' </summary>
Module Example
    <STAThread>
    Sub Main(args As String())
        ' AutoCAD's application object, here the stand-in, with a drawing of a few points.
        Dim acad As New AutoCAD.AcadApplication
        For i = 1 To 5
            acad.ActiveDocument.ModelSpace.AddPoint({i, i, 0})
        Next

        Dim dayTrial As New License(New LicenseOptions With {
            .iCode = "EX1", .ProductName = "Example Day Trial", .ProductVersion = New Version(1, 0),
            .TrialMode = License.TrialMode.RegistryRead, .TrialLimit = 30})
        Dim sizeTrial As New License(New LicenseOptions With {
            .iCode = "EXDC", .ProductName = "Example Drawing Checker", .ProductVersion = New Version(1, 0),
            .TrialMode = License.TrialMode.ModelSpaceCount, .TrialLimit = 700, .AcadAppCOM = acad})
        Dim freeApp As New License(New LicenseOptions With {
            .ProductName = "Example Free App", .ProductVersion = New Version(1, 0)})

        For Each lic In {dayTrial, sizeTrial, freeApp}
            Dim licensed = lic.Licensed(False, False, False)
            Dim daysLeft As Integer = 0, elapsed As Boolean = False
            Dim trial = lic.TrialOK(daysLeft, elapsed)
            Console.WriteLine(lic.Name)
            Console.WriteLine("  licensed: " & If(licensed = "", "not licensed", licensed))
            If Not lic.mOptions.Free Then Console.WriteLine("  trial: " & If(trial = "", "over", trial) &
                              If(lic.mOptions.TrialMode = License.TrialMode.RegistryRead, ", days left " & daysLeft & If(elapsed, "", " (first use)"), ""))
        Next

        Select Case If(args.Length > 0, args(0), "")
            Case "activate"
                dayTrial.EnterActivationKey("", 0)
            Case "apps"
                License.MapWithLicenseManagerApps()
                AppBundle.InitAll(MyPasswords.const_Package_CompanyDetail_Wildcard)
                AppBundle.GetUpdateInfo()
                Using f As New frmActivateApps
                    f.ShowDialog()
                End Using
        End Select
    End Sub
End Module
