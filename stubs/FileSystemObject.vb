' Stand-in for Windows' Scripting.FileSystemObject, which md_Commons.DriveSerialNumber makes
' through CreateObject. Only GetDrive(d).SerialNumber is called. Here every drive is this machine's
' one volume, and its serial number comes from the machine id.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Scripting
    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Public Function GetDrive(drive As String) As Drive
            Return New Drive
        End Function
    End Class

    Public Class Drive
        ''' <summary>The first 8 hex digits of /etc/machine-id, as a signed 32-bit number.</summary>
        Public ReadOnly Property SerialNumber As Integer
            Get
                Dim id = If(File.Exists("/etc/machine-id"), File.ReadAllText("/etc/machine-id").Trim(), "")
                If id.Length < 8 Then id = Environment.MachineName.GetHashCode().ToString("x8")
                Return Convert.ToInt32(id.Substring(0, 8), 16)
            End Get
        End Property
    End Class
End Namespace
