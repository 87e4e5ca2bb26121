''' <summary>
''' Checks that the plug-in hooks into the editor, opens a server's level set through the connection
''' dialog, signs off on close and reports each way a log-on can fail. All tests share the one
''' editor window from the Editor harness in the "Editor" collection. Each test therefore leaves the
''' editor unconnected, or disconnects it before its server is disposed.
''' </summary>
<Collection("Editor")>
Public Class PluginConnectionTests
    <Fact> Sub C1_LoadsIntoTheEditor()
        Dim FileMenu = DirectCast(Editor.Form.MainMenuStrip.Items(0), ToolStripMenuItem)
        ' The plug-in puts its connect command as the third File entry.
        Assert.Equal("Connect AbiathRPC", Editor.OnUi(Function() FileMenu.DropDownItems(2).Text))
        Dim Rpc = Editor.OnUi(Function() Editor.Form.MainMenuStrip.Items.Cast(Of ToolStripItem).Single(Function(i) i.Text = "RPC"))
        ' The RPC menu stays hidden until a level set is open from a server.
        Assert.False(Editor.OnUi(Function() Rpc.Available))
        Assert.Contains("AbiathRPC 1.0 by Norvara", Editor.OnUi(Function() DirectCast(Editor.MenuItem("ExtensionsToolStripMenuItem"), ToolStripMenuItem).DropDownItems(0).Text))
        Assert.Equal("1.0", Editor.Plugin.Metadata.Measurements("AbiathRPC"))
        Assert.IsAssignableFrom(Of Interop.AbiatharState)(Main.WireupStateWrapper)
        ' WireupStateWrapper must be a subclass of AbiatharState rather than that type itself.
        Assert.NotSame(GetType(Interop.AbiatharState), Main.WireupStateWrapper.GetType())
    End Sub

    <Fact> Sub C3_OpensTheRemoteLevelSet()
        Using Host As New ServerProcess
            Editor.ConnectAndOpen(Host, "editor", "editorpass")
            Editor.OnUi(Sub()
                            Assert.Equal({"Level 1", "Level 2"}, Main.Levels.Levels.Values.Select(Function(l) l.Name))
                            Assert.Equal(16, Main.TileInfo.ForeTiles.Length)
                            Assert.Equal(128, Main.Graphics.MainGraphics.UnmaskedBmp.Width)
                            Assert.Equal(16, DirectCast(Main.Deps.Config("Core"), Interop.AbiatharFileConfig).InfoplaneTileCount)
                            Assert.EndsWith("AbiathRPC: localhost", Editor.Form.Text)
                            ' LabelLevelName is not public, so it is read through Reflect.
                            Assert.Equal("Level 0: Level 1", Reflect.ForceGetProperty(Of ToolStripStatusLabel)(Editor.Form, "LabelLevelName").Text)
                            Assert.True(Editor.Plugin.RpcMenuRoot.Available)
                            ' Saving and undo are turned off while the set lives on the server.
                            Assert.False(Editor.MenuItem("SaveToolStripMenuItem").Enabled)
                            Assert.False(Editor.MenuItem("UndoToolStripMenuItem").Enabled)
                            Assert.True(Editor.Plugin.Metadata.Measurements("RpcConnected"))
                        End Sub)
            Editor.Disconnect(Host)
        End Using
    End Sub

    <Fact> Sub C9_CloseSignsOffAndClosingClearsChanges()
        Using Host As New ServerProcess
            Editor.ConnectAndOpen(Host, "editor", "editorpass")
            Editor.OnUi(Sub() Editor.MenuItem("CloseToolStripMenuItem").PerformClick())
            ServerProcess.WaitFor(Function() Host.Text.Contains("User logs off: editor"), "the sign-off")
            Editor.OnUi(Sub()
                            Assert.False(Editor.Plugin.RpcConnected)
                            Assert.False(Editor.Plugin.RpcMenuRoot.Available)
                            ' With the set closed, raising the closing event must reset
                            ' ChangesMade.
                            Main.ChangesMade = True
                            Editor.Form.RaiseBusEvent(New Interop.AbiatharClosingEvent)
                            Assert.False(Main.ChangesMade)
                        End Sub)
        End Using
    End Sub

    <Fact> Sub C2_WrongPasswordAndMissingServerAreReported()
        Using Host As New ServerProcess
            ' Three log-ons fail in turn: a wrong password, a user who is offered no password
            ' authentication, and a user who is denied outright.
            Editor.Connect(Host.Port, "editor", "wrong")
            Assert.Equal("Password incorrect.", Editor.Message())
            Editor.Connect(Host.Port, "stranger", "pw")
            Assert.Equal("The server did not offer password authentication.", Editor.Message())
            Editor.Connect(Host.Port, "anonymous", "")
            Assert.Equal("Permission to connect is denied.", Editor.Message())
            ' The port is kept before Dispose. The Using block's Dispose then runs a second time
            ' and finds the process gone and the folder deleted.
            Dim Port = Host.Port
            Host.Dispose()
            Editor.Connect(Port, "editor", "editorpass")
            Assert.Equal("The AbiathRPC server is unavailable.", Editor.Message())
            Assert.False(Editor.Plugin.RpcConnected)
        End Using
    End Sub

    <Fact> Sub C2_OpenAccessLogsOnWithoutAPassword()
        ' The edit turns open access on in the configuration, so guest signs on with an empty
        ' password.
        Using Host As New ServerProcess(Function(c) c.Replace("OpenAccess = False", "OpenAccess = True"))
            Editor.ConnectAndOpen(Host, "guest", "")
            Assert.Contains("User attempts password authentication: guest; successful: True", Host.Text)
            Editor.Disconnect(Host)
        End Using
    End Sub
End Class
