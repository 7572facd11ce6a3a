' Stand-in for a vendor's License MY dll ("License MY*.dll", type License_MY.MyPasswords), which
' MyPasswords loads to take on a vendor's name, passwords, registry place, ports and apps list. This
' one is of a made-up vendor, "Example Vendor". GetMy fills the 20 entries that
' MyPasswords.Load_License_MY_1 reads; KeyGen refuses, so this dll grants no licence.
Namespace License_MY
    Public Class MyPasswords
        Private Const DecryptKey As String = "YOUR_DECRYPT_KEY"

        Public Sub GetMy(pass As String, list As List(Of Object))
            Dim vendorFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Example Vendor")
            list.AddRange({
                BrettCrypto.Encrypt("EXAMPLE_VENDOR_LICENSED", DecryptKey),      ' 0 const_Licensed
                BrettCrypto.Encrypt("EXAMPLE_VENDOR_PASSWORD", DecryptKey),      ' 1 const_Password
                Nothing,                                                         ' 2 logo: the library's own
                "581",                                                           ' 3 port number prefix
                "20",                                                            ' 4 port number maxRange
                99,                                                              ' 5 dashboard port maxRange
                90,                                                              ' 6 dashboard port minRange
                "Example Vendor License Server",                                 ' 7 public documents folder
                BrettCrypto.Encrypt("SOFTWARE\Example Vendor", DecryptKey),      ' 8 registry path
                BrettCrypto.Encrypt("Licenses", DecryptKey),                     ' 9 registry group
                "",                                                              ' 10 computer ID: the library's
                Path.Combine(vendorFolder, "License Config.xml"),                ' 11 LicenseConfigPath
                "Example Vendor",                                                ' 12 name
                "licences@vendor.example",                                       ' 13 e-mail
                "",                                                              ' 14 single-licence computer ID
                BrettCrypto.Encrypt("EXAMPLE_VENDOR_LISP_LICENSED", DecryptKey), ' 15 const_Licensed_Lisp
                BrettCrypto.Encrypt("EXAMPLE_VENDOR_LISP_PASSWORD", DecryptKey), ' 16 const_Password_Lisp
                "*example vendor*",                                              ' 17 company wildcard
                "EXAMPLEAPPS",                                                   ' 18 apps dialog command
                BrettCrypto.Encrypt("%appdata%/example vendor/all apps.txt", DecryptKey)}) ' 19 apps list
        End Sub

        ''' <summary>Issues no key: "" leaves it to the library, which makes none either.</summary>
        Public Function KeyGen(ComputerID As String, Code As String, pass As String) As String
            Return ""
        End Function
    End Class
End Namespace
