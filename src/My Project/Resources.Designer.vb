Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>The project's images, kept as PNG bytes and returned as bitmaps.</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Private Function GetBitmap(name As String) As Global.System.Drawing.Bitmap
            Return New Global.System.Drawing.Bitmap(New Global.System.IO.MemoryStream(CType(ResourceManager.GetObject(name), Byte())))
        End Function

        Friend ReadOnly Property Admin() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("Admin")
            End Get
        End Property

        Friend ReadOnly Property alvirio64x64_transparent() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("alvirio64x64_transparent")
            End Get
        End Property

        Friend ReadOnly Property Gear() As Global.System.Drawing.Bitmap
            Get
                Return GetBitmap("Gear")
            End Get
        End Property
    End Module
End Namespace
