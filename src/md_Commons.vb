Imports System.Globalization
Imports System.Security.Principal
Imports System.Threading

Namespace AlviRio
Friend Module md_Commons

    Friend ReadOnly Property MessageBoxTitle As String
        Get
            Return MyPasswords.AlviRio_Name
        End Get
    End Property

    Friend Function MessageBoxShow(text As String, owner As IWin32Window) As DialogResult
        Return MessageBox.Show(owner, text, MessageBoxTitle)
    End Function

    ''' <summary>The volume serial number of the drive; "" is the system drive.</summary>
    Friend Function DriveSerialNumber(drive As String) As Integer
        If drive = "" Then drive = Left(Environment.SystemDirectory, 3)
        Return CreateObject("Scripting.FileSystemObject").GetDrive(drive).SerialNumber
    End Function

    Friend Function IsAdminElevated() As Boolean
        Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>Makes "." the decimal symbol of this thread, as the license server writes numbers.</summary>
    Friend Sub SetDecimalSymbol()
        If Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "." Then Exit Sub
        Dim culture = CType(Thread.CurrentThread.CurrentCulture.Clone(), CultureInfo)
        culture.NumberFormat.NumberDecimalSeparator = "."
        culture.NumberFormat.NumberGroupSeparator = ","
        Thread.CurrentThread.CurrentCulture = culture
    End Sub

    ''' <summary>Keys are issued by the vendor's License MY only: no key is made here.</summary>
    Friend Function KeyGen0(ComputerID As String, Code As String) As String
        Return ""
    End Function

    Friend Function KeyGen0_Old(ComputerID As String, Code As String) As String
        Return ""
    End Function
End Module
End Namespace
