' Stand-in for "License For Apps.exe", the helper that frmActivateApps.Elevate starts with admin
' rights to store the licences for all users. It takes the arguments Elevate passes,
' "4.3" Elevate "<licences, encrypted>" "<License MY path>", and exits: 0 when they have that form,
' 1 otherwise. It stores nothing.
Module Program
    Function Main(args As String()) As Integer
        Dim ok = args.Length = 4 AndAlso args(0) = "4.3" AndAlso args(1) = "Elevate" AndAlso IsBase64(args(2))
        Console.WriteLine(If(ok, "Elevate: licence list of " & args(2).Length & " characters, License MY """ & args(3) & """",
                             "Usage: ""License For Apps.exe"" ""4.3"" Elevate ""<encrypted list>"" ""<License MY path>"""))
        Return If(ok, 0, 1)
    End Function

    Private Function IsBase64(text As String) As Boolean
        Try
            Return Convert.FromBase64String(text).Length > 0
        Catch ex As FormatException
            Return False
        End Try
    End Function
End Module
