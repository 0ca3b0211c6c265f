''' <summary>
''' A log window. While AllowClose is False the user cannot close it.
''' </summary>
Public Class Formlog
    Public AllowClose As Boolean = False

    Private Sub Formlog_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not AllowClose And e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
        End If
    End Sub
End Class
