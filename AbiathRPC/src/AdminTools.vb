' Shows the server's user accounts in a list and lets an administrator delete them, toggle admin
' access, disable or set passwords, and create accounts. Each action takes the username from the
' first selected row's text, calls the matching Admin method on the shared server object, then
' rebuilds the list through LoadUsers. Each row's Tag keeps the UserAccount it was built from, and
' handlers read its flags from there. The two dialogs are created once with the form and reused
' for every click.
Imports AbiathRPC.Bindings

Public Class AdminTools
    Private PasswordResetDialog As New ChangePassword

    Public Sub New()
        InitializeComponent()
        PasswordResetDialog.ConfigureDialog(True)
    End Sub

    Private NewUserDialog As New CreateUser

    Public Sub LoadUsers()
        ' Clearing first lets every handler call this again after a change without duplicating
        ' rows.
        LsvUsers.Items.Clear()
        For Each User As UserAccount In AbiathRpcExtension.Instance.Server.AdminGetUsers().OrderBy(Function(u) u.Username)
            Dim Itm As ListViewItem = LsvUsers.Items.Add(User.Username)
            Itm.SubItems.Add(If(User.HasPassword, "Yes", "No"))
            Itm.SubItems.Add(If(User.IsAdmin, "Yes", "No"))

            ' The stored account is a snapshot from the last load; the admin and password buttons
            ' decide what to do from its flags, not from a fresh server query.
            Itm.Tag = User
        Next
    End Sub

    Private Sub AdminTools_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        LoadUsers()
    End Sub

    Private Sub ButtonDeleteUser_Click(sender As System.Object, e As System.EventArgs) Handles ButtonDeleteUser.Click
        ' With nothing selected the click does nothing; with several selected, only the first is
        ' acted on.
        If LsvUsers.SelectedIndices.Count = 0 Then Return
        With LsvUsers.SelectedItems.Item(0)
            If MsgBox("Are you sure you want to delete " & .Text & "?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                AbiathRpcExtension.Instance.Server.AdminDeleteUser(.Text)
                LoadUsers()
            End If
        End With
    End Sub

    Private Sub ButtonAdminify_Click(sender As System.Object, e As System.EventArgs) Handles ButtonAdminify.Click
        If LsvUsers.SelectedIndices.Count = 0 Then Return
        With LsvUsers.SelectedItems.Item(0)
            Dim IsMe As Boolean = .Text.Equals(AbiathRpcExtension.Instance.MyUsername, StringComparison.InvariantCultureIgnoreCase)
            Dim User As UserAccount = DirectCast(.Tag, UserAccount)

            ' Confirmation is asked only when the selected row is the current user, matched
            ' case-insensitively; answering No stops before the server call.
            If IsMe AndAlso MsgBox("Are you sure you want to demote yourself? You will immediately lose your administrative abilities.", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.No Then Return
            ' Sends the opposite of the cached flag, so a row showing Admin "Yes" is sent False
            ' and one showing "No" is sent True.
            AbiathRpcExtension.Instance.Server.AdminSetUserAccess(.Text, Not User.IsAdmin)

            ' After changing their own access the form closes rather than reloading.
            If IsMe Then
                Me.Close()
            Else
                LoadUsers()
            End If
        End With
    End Sub

    Private Sub ButtonDisablePassword_Click(sender As System.Object, e As System.EventArgs) Handles ButtonDisablePassword.Click
        If LsvUsers.SelectedIndices.Count = 0 Then Return
        With LsvUsers.SelectedItems.Item(0)
            If DirectCast(.Tag, UserAccount).HasPassword = False Then MsgBox("That user already cannot log on with a password. To add a password, click Set Password.", MsgBoxStyle.Exclamation) : Return
            If MsgBox("Are you sure you want to disable password authentication for " & .Text & "? That user will only be able to log on with VeriMaps.", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.No Then Return
            ' Nothing as the password is what disables password logon here; the set-password
            ' button sends the dialog's text through this same call.
            AbiathRpcExtension.Instance.Server.AdminResetUserPassword(.Text, Nothing)
            LoadUsers()
        End With
    End Sub

    Private Sub ButtonResetPassword_Click(sender As System.Object, e As System.EventArgs) Handles ButtonResetPassword.Click
        If LsvUsers.SelectedIndices.Count = 0 Then Return
        With LsvUsers.SelectedItems.Item(0)
            If PasswordResetDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return
            AbiathRpcExtension.Instance.Server.AdminResetUserPassword(.Text, PasswordResetDialog.TextNewPass.Text)
            MsgBox("Successfully set the password for " & .Text & ".", MsgBoxStyle.Information)
            LoadUsers()
        End With
    End Sub

    Private Sub ButtonNewUser_Click(sender As System.Object, e As System.EventArgs) Handles ButtonNewUser.Click
        If NewUserDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return
        ' The account is created with no password and the call reports success as a Boolean; on
        ' False the list is left as it was.
        If AbiathRpcExtension.Instance.Server.AdminCreateUser(NewUserDialog.TextUsername.Text, Nothing, NewUserDialog.CheckAdmin.Checked) Then
            MsgBox("The user was created successfully. To create a password for the user, use Set Password.", MsgBoxStyle.Information)
            LoadUsers()
        Else
            MsgBox("The user could not be created. The name may be in use.", MsgBoxStyle.Exclamation)
        End If
    End Sub
End Class
