''' <summary>
''' Drives the plug-in's RPC menu the way a user would. A command is clicked without waiting, since
''' it opens a modal dialog; the test then waits for the dialog, fills it in on the UI thread and
''' reads the message box that reports the result. Each test starts its own server and disconnects
''' the editor before that server is disposed. RPC menu entries go by position: 0 changes the
''' password, 1 saves the set locally and 2 opens the administration tools.
''' </summary>
<Collection("Editor")>
Public Class PluginMenuTests
    ''' <summary>
    ''' Returns a lookup rather than the item, so Click resolves the item later on the UI thread.
    ''' </summary>
    Private Shared Function RpcItem(Index As Integer) As Func(Of ToolStripItem)
        Return Function() Editor.Plugin.RpcMenuRoot.DropDownItems(Index)
    End Function

    Private Shared Sub ChangePassword(OldPass As String, NewPass As String)
        Editor.Click(RpcItem(0))
        Dim Dialog = Editor.Dialog(Of ChangePassword)()
        Editor.OnUi(Sub()
                        Dialog.TextOldPass.Text = OldPass
                        Dialog.TextNewPass.Text = NewPass
                        Dialog.ButtonChange.PerformClick()
                    End Sub)
    End Sub

    <Fact> Sub C6_ChangesThePassword()
        Using Host As New ServerProcess
            Editor.ConnectAndOpen(Host, "editor", "editorpass")
            ChangePassword("wrong", "newpass")
            Assert.Equal("The original password was incorrect.", Editor.Message())
            ChangePassword("editorpass", "newpass")
            Assert.Equal("Password changed successfully.", Editor.Message())
            ' A fresh session signed on under the same name must now pass with the new password.
            Assert.True(Host.Connect("editor").Server.AuthenticatePassword("newpass"))
            Editor.Disconnect(Host)
        End Using
    End Sub

    <Fact> Sub C2_VeriMapsLogOnAndC6_NoPasswordToChange()
        Using Host As New ServerProcess
            ' VeriMapsCert is shared editor state. A key that the server's certificate does not
            ' match must be rejected. The test sets it back to Nothing at the end for later tests.
            Main.VeriMapsCert = Program.LoadCertificate(ServerProcess.KeyPath("other.key"))
            Editor.Connect(Host.Port, "veri", "", UsePassword:=False)
            Assert.Equal("The server could not validate the VeriMaps signature.", Editor.Message())
            Main.VeriMapsCert = Program.LoadCertificate(ServerProcess.KeyPath("veri.key"))
            Editor.ConnectAndOpen(Host, "veri", "", UsePassword:=False)
            Assert.Contains("User attempts VeriMaps authentication: veri; successful: True", Host.Text)
            ' The account signed on without a password has none to change.
            ChangePassword("", "x")
            Assert.Equal("This account does not have a password.", Editor.Message())
            Editor.Disconnect(Host)
            Main.VeriMapsCert = Nothing
        End Using
    End Sub

    <Fact> Sub C7_DownloadsTheLevelSetToAFolder()
        Dim Folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName
        Using Host As New ServerProcess
            Editor.ConnectAndOpen(Host, "editor", "editorpass")
            Editor.Click(RpcItem(1))
            Dim Dialog = Editor.Dialog(Of SaveLocal)()
            Editor.OnUi(Sub()
                            Dialog.TextFolder.Text = Folder
                            Dialog.ButtonSave.PerformClick()
                        End Sub)
            Assert.Equal("The remote levels were saved successfully.", Editor.Message())
            ' The file names are read back from the dialog's boxes, whatever their defaults are.
            ' The saved files must load as a level set with the server's level names.
            Dim Levels = GalaxyLevels.FromFiles(Path.Combine(Folder, Dialog.TextGamemaps.Text), Path.Combine(Folder, Dialog.TextMaphead.Text), Nothing, True)
            Assert.Equal("Level 2", Levels.Levels(1).Name)
            ' The tile properties must be saved byte for byte as the server's TILEINFO.RPC.
            Assert.Equal(File.ReadAllBytes(Path.Combine(Host.Folder, "TILEINFO.RPC")), File.ReadAllBytes(Path.Combine(Folder, Dialog.TextTileinfo.Text)))
            Editor.Disconnect(Host)
        End Using
        Directory.Delete(Folder, True)
    End Sub

    <Fact> Sub C8_AdministrationTools()
        Using Host As New ServerProcess
            Editor.ConnectAndOpen(Host, "editor", "editorpass")
            Editor.Click(RpcItem(2))
            ' A non-admin user is refused, so a second server is started for the admin.
            Assert.Equal("Only server administrators can use the administration tools.", Editor.Message())
            Editor.Disconnect(Host)
        End Using
        Using Host As New ServerProcess
            Editor.ConnectAndOpen(Host, "admin", "adminpass")
            Editor.Click(RpcItem(2))
            Dim Tools = Editor.Dialog(Of AdminTools)()
            ' Lists each user as name/second column/third column. From the changes below, the
            ' second column turns Yes once a user has a password, and the third once the user is
            ' an administrator.
            Dim Users = Function() Editor.OnUi(Function() String.Join(",", Tools.LsvUsers.Items.Cast(Of ListViewItem).Select(Function(i) i.Text & "/" & i.SubItems(1).Text & "/" & i.SubItems(2).Text)))
            Assert.Equal("admin/Yes/Yes,editor/Yes/No", Users())
            ' Later, not OnUi, because the button opens a modal dialog that would block the
            ' Invoke.
            Editor.Later(AddressOf Tools.ButtonNewUser.PerformClick)
            Dim NewUser = Editor.Dialog(Of CreateUser)()
            Editor.OnUi(Sub()
                            NewUser.TextUsername.Text = "carol"
                            NewUser.ButtonAdd.PerformClick()
                        End Sub)
            Assert.StartsWith("The user was created successfully.", Editor.Message())
            ServerProcess.WaitFor(Function() Users() = "admin/Yes/Yes,carol/No/No,editor/Yes/No", "the new user")
            ' Rows follow name order, so index 1 is carol and index 2 is editor.
            Dim Selected = Sub(Index As Integer) Editor.OnUi(Sub() Tools.LsvUsers.Items(Index).Selected = True)
            Selected(1)
            Editor.Later(AddressOf Tools.ButtonResetPassword.PerformClick)
            Dim Reset = Editor.Dialog(Of ChangePassword)()
            Editor.OnUi(Sub()
                            ' In reset mode the two boxes take the new password and its repeat, so
                            ' differing text is refused.
                            Reset.TextOldPass.Text = "secret"
                            Reset.TextNewPass.Text = "other"
                        End Sub)
            Editor.Later(AddressOf Reset.ButtonChange.PerformClick)
            Assert.Equal("The passwords entered do not match.", Editor.Message())
            Editor.OnUi(Sub()
                            Reset.TextNewPass.Text = "secret"
                            Reset.ButtonChange.PerformClick()
                        End Sub)
            Assert.Equal("Successfully set the password for carol.", Editor.Message())
            ServerProcess.WaitFor(Function() Users() = "admin/Yes/Yes,carol/Yes/No,editor/Yes/No", "the new password")
            Selected(1)
            Editor.Later(AddressOf Tools.ButtonAdminify.PerformClick)
            ServerProcess.WaitFor(Function() Users() = "admin/Yes/Yes,carol/Yes/Yes,editor/Yes/No", "the promotion")
            Selected(2)
            Editor.Later(AddressOf Tools.ButtonDisablePassword.PerformClick)
            Editor.Message(DialogResult.Yes)
            ServerProcess.WaitFor(Function() Users() = "admin/Yes/Yes,carol/Yes/Yes,editor/No/No", "the disabled password")
            Selected(2)
            Editor.Later(AddressOf Tools.ButtonDeleteUser.PerformClick)
            Assert.Equal("Are you sure you want to delete editor?", Editor.Message(DialogResult.Yes))
            ServerProcess.WaitFor(Function() Users() = "admin/Yes/Yes,carol/Yes/Yes", "the deletion")
            Editor.OnUi(Sub() Tools.ButtonClose.PerformClick())
            ' Dropping the editor's channel and pressing a key make the server save its
            ' configuration and exit. The expected text relies on HashPassword giving the same
            ' string for the same input.
            DirectCast(Editor.Plugin.Server, ICommunicationObject).Abort()
            Host.PressKey()
            Assert.Contains("Password = " & Server.HashPassword("secret"), File.ReadAllText(Host.ConfigPath))
            Editor.Disconnect(Host)
        End Using
    End Sub
End Class
