' Stand-in for "License For Apps.exe", the helper that frmActivateApps.Elevate starts with admin
' rights to store the licences for all users. It takes the arguments Elevate passes,
' "4.3" Elevate "<licences, encrypted>" "<License MY path>": it loads that License MY ("" for none),
' decrypts the list ("Name|iCodeAndVersion;" each) with its const_Password, and copies the current
' user's stored activation key of each listed licence that has an iCode into the machine hive.
' It exits with 0, or with 1 when the arguments have another form.
Module Program
    Function Main(args As String()) As Integer
        If args.Length <> 4 OrElse args(0) <> "4.3" OrElse args(1) <> "Elevate" Then
            Console.WriteLine("Usage: ""License For Apps.exe"" ""4.3"" Elevate ""<encrypted list>"" ""<License MY path>""")
            Return 1
        End If
        MyPasswords.Load_License_MY_FromFile(args(3))
        For Each entry In BrettCrypto.Decrypt(args(2), MyPasswords.const_Password).Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim code = entry.Substring(entry.LastIndexOf("|") + 1).Split("."c)
            If code(0) = "" Then Continue For
            Dim options As New LicenseOptions
            With options
                .ProductName = entry.Substring(0, entry.LastIndexOf("|"))
                .iCode = code(0)
                If code.Length > 1 Then .iCode_Version = CInt(code(1))
            End With
            Call New LicenseRegKey(New License(options)).ElevateValue(License.const_KeyName)
        Next
        Return 0
    End Function
End Module
