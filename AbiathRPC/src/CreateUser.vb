''' <summary>
''' Clears the username and admin flag each time the dialog appears.
''' </summary>
Public Class CreateUser
    Private Sub CreateUser_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        TextUsername.Text = ""
        CheckAdmin.Checked = False
    End Sub
End Class
