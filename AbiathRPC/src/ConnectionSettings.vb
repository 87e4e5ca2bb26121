Imports FMod
Public Class ConnectionSettings
    Public VeriMapsCert As VeriMapsCertificate
    Private Sub CheckPassword_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckPassword.CheckedChanged
        'Toggle the username+password
        TextUsername.Enabled = CheckPassword.Checked
        TextPassword.Enabled = CheckPassword.Checked
        'Fill in the VeriMaps info if available
        If VeriMapsCert IsNot Nothing And CheckPassword.Checked = False Then
            TextUsername.Text = VeriMapsCert.Name
            TextPassword.Text = ""
        End If
    End Sub

    Private Sub ConnectionSettings_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' Without a certificate the box is locked and forced checked, which through CheckedChanged
        ' enables the username and password boxes.
        CheckPassword.Enabled = VeriMapsCert IsNot Nothing
        'Assume that if we don't have a VeriMaps cert, we're not connected via VM
        If VeriMapsCert Is Nothing Then CheckPassword.Checked = True
    End Sub

    Private Sub ButtonGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonGo.Click
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub
End Class
