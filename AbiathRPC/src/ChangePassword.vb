''' <summary>
''' Dialog that collects two password entries: current and new, or new and confirmation for a reset.
''' ConfigureDialog sets the labels and the Resetting flag, which ButtonChange_Click reads to decide
''' whether the entries must match.
''' </summary>
Public Class ChangePassword
    Private Sub ChangePassword_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        'Clear the text boxes on show
        TextOldPass.Text = ""
        TextNewPass.Text = ""
        CheckShowPass.Checked = False
    End Sub
    Private Sub CheckShowPass_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckShowPass.CheckedChanged
        ' Only the second box is ever unmasked; TextOldPass keeps its own masking.
        TextNewPass.UseSystemPasswordChar = Not CheckShowPass.Checked
    End Sub
    Private Resetting As Boolean
    Public Sub ConfigureDialog(ByVal ForReset As Boolean)
        'Adjust the controls on the form based on whether we're resetting the password
        CheckShowPass.Visible = Not ForReset
        TextNewPass.Width = If(ForReset, 186, 127)
        LabelTop.Text = If(ForReset, "New", "Current")
        LabelBottom.Text = If(ForReset, "Confirm", "New")
        Resetting = ForReset
    End Sub

    Private Sub ButtonChange_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonChange.Click
        'Validate for resets
        If Resetting And TextOldPass.Text <> TextNewPass.Text Then MsgBox("The passwords entered do not match.", MsgBoxStyle.Exclamation) : Exit Sub
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub
End Class
