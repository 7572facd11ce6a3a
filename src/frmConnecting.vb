' Shows a status form that says which server is being connected to, with a growing row of dots,
' and closes itself after CloseAfter milliseconds. A 100 ms timer adds a dot on each tick and
' resets the text past 50 characters. If no Connect2Server was assigned, the form uses the active
' one.
Namespace AlviRio
Friend Class frmConnecting

    Private WithEvents mTimer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Zero or negative keeps the form open until something else closes it.
    ''' </summary>
    Public CloseAfter As Integer = 500
    Public DefaultMessage As String = "Connect to Server "
    Public mConnect2Server As Connect2Server
    Private count As Integer

    Private Sub frmConnecting_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        mTimer.Interval = 100
        mTimer.Enabled = True
        mTimer.Start()
        If mConnect2Server Is Nothing Then mConnect2Server = Connect2Server.ActiveConnect2Server
        lbStatus.Text = DefaultMessage & mConnect2Server.ServerAddress & " ..."
    End Sub

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mTimer.Tick
        If lbStatus.Text.Length > 50 Then
            If mConnect2Server Is Nothing Then mConnect2Server = Connect2Server.ActiveConnect2Server
            lbStatus.Text = DefaultMessage & mConnect2Server.ServerAddress & " ..."
        Else
            lbStatus.Text &= "."
        End If
        If CloseAfter > 0 Then
            count += mTimer.Interval
            ' With the defaults of 500 and 100, count reaches 500 on the fifth tick, which is not
            ' greater. The form closes on the sixth tick, at 600 ms.
            If count > CloseAfter Then
                mTimer.Stop()
                Me.Close()
            End If
        End If
    End Sub

    Private Sub frmConnecting_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Try
            mTimer.Stop()
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
