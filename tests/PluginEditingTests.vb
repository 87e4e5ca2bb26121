''' <summary>Edits travel between the editor (through the plug-in) and a plain client of the server.</summary>
<Collection("Editor")>
Public Class PluginEditingTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own server, which the
    ''' constructor connects and Dispose drops.
    ''' </summary>
    Private ReadOnly Host As New ServerProcess
    Private ReadOnly Other As Session

    Sub New()
        Editor.ConnectAndOpen(Host, "editor", "editorpass")
        ' A plain session on the same server sees the callbacks that the editor's edits cause.
        Other = Host.Connect("admin", "adminpass")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Editor.Disconnect(Host)
    End Sub

    Private Function ServerLevels() As Dictionary(Of Integer, LevelInformation)
        Return Other.Server.DownloadAllLevels()
    End Function

    <Fact> Sub C4_SendsATile()
        Editor.OnUi(Sub() Editor.Form.SetTile(2, 3, 1, 7))
        ' Index 1 of the arguments is the tile list. The old tile 0 is what the server held at (2,
        ' 3) on plane 1.
        Dim Info = DirectCast(Other.Received("TilesChanged")(1), List(Of ChangedTileInformation)).Single
        Assert.Equal({2, 3, 1, 0, 7}, {CInt(Info.X), Info.Y, Info.Plane, Info.OldTile, Info.NewTile})
        Assert.Equal(7, ServerLevels()(0).GetTile(2, 3, 1))
    End Sub

    <Fact> Sub C4_SendsAPlane()
        Editor.OnUi(Sub() Editor.Form.FillPlane(2, 5))
        Other.Received("PlanesChanged")
        ' Level 0 is 8 by 6 (48 tiles a plane, as in C5), so skipping 2 × 48 leaves plane 2, the
        ' last of three.
        Assert.All(ServerLevels()(0).Data.Skip(2 * 8 * 6), Sub(t) Assert.Equal(5, t))
    End Sub

    <Fact> Sub C4_SendsAnAddedLevel()
        Editor.OnUi(Sub() Editor.Form.AddLevel())
        ' Levels sit at positions 0 and 1, so the new one takes position 2.
        Assert.Equal(CByte(2), Other.Received("LevelCreated")(0))
        Assert.Equal("New level", ServerLevels()(2).Name)
        ' The tile edit that follows shows that the new level is addressed on the server.
        Assert.IsType(Of TaggedGalaxyLevel)(Editor.OnUi(Function() Main.Levels.Levels(2)))
        Editor.OnUi(Sub() Editor.Form.SetTile(1, 1, 0, 3))
        Other.Received("TilesChanged")
        Assert.Equal(3, ServerLevels()(2).GetTile(1, 1, 0))
    End Sub

    <Fact> Sub C4_SendsADeletedLevel()
        Editor.OnUi(Sub() Editor.MenuItem("DeleteToolStripMenuItem").PerformClick())
        Other.Received("LevelDeleted")
        ' Deleting the current level 0 leaves position 1, and the editor moves there.
        Assert.Equal({1}, ServerLevels().Keys)
        Assert.Equal(CByte(1), Editor.OnUi(Function() Main.CurLevelID))
    End Sub

    <Fact> Sub C4_SendsTileinfo()
        Editor.OnUi(Sub() Editor.Form.ToggleTileTop(3))
        Assert.Equal(CUShort(3), Other.Received("TileinfoChanged")(0))
        Using Stream As New MemoryStream(Other.Server.DownloadTileinfo().TliData)
            Assert.Equal(GalaxyTileTop.NotSolid, GalaxyTiles.FromFile(Stream, 16, 16).ForeTiles(3).Top)
        End Using
    End Sub

    <Fact> Sub C5_AppliesTilesAndPlanes()
        Other.Server.UpdateTiles(ServerLevels()(1).UniqueID, {New ChangedTileInformation With {.X = 4, .Y = 2, .Plane = 1, .NewTile = 9}}.ToList)
        ServerProcess.WaitFor(Function() Editor.OnUi(Function() Main.Levels.Levels(1).Data(4, 2, 1) = 9), "the tile")
        ' Forty-eight values fill plane 0 of the 8 by 6 level, so (7, 5) is the last tile written.
        Other.Server.UpdatePlanes(ServerLevels()(0).UniqueID, New Dictionary(Of Byte, UShort()) From {{0, Enumerable.Repeat(CUShort(2), 48).ToArray}})
        ServerProcess.WaitFor(Function() Editor.OnUi(Function() Main.Levels.Levels(0).Data(7, 5, 0) = 2), "the plane")
        Editor.OnUi(Sub() Editor.Form.SetTile(0, 0, 2, 1))
        ' Applying remote changes must not stop the editor from sending its own one-tile edit.
        Assert.Equal(1, DirectCast(Other.Received("TilesChanged")(1), List(Of ChangedTileInformation)).Count)
    End Sub

    <Fact> Sub C5_AppliesCreatedAndDeletedLevels()
        ' UShort(11) holds 12 values, which is 2 × 2 tiles on each of three planes.
        Other.Server.CreateLevel(4, New LevelInformation With {.Width = 2, .Height = 2, .Name = "Remote", .Signature = "", .Data = New UShort(11) {}})
        ServerProcess.WaitFor(Function() Editor.OnUi(Function() Main.Levels.Levels.ContainsKey(4)), "the new level")
        Assert.Equal("Remote", Editor.OnUi(Function() Main.Levels.Levels(4).Name))
        Other.Server.DeleteLevel(ServerLevels()(0).UniqueID)
        ServerProcess.WaitFor(Function() Editor.OnUi(Function() Not Main.Levels.Levels.ContainsKey(0)), "the deletion")
        Assert.Equal(CByte(1), Editor.OnUi(Function() Main.CurLevelID))
    End Sub

    <Fact> Sub C5_AppliesTileinfo()
        Other.Server.UpdateTileinfo(6, {0, 0, 1, 1, 1, 1, 0, 1})
        ServerProcess.WaitFor(Function() Editor.OnUi(Function() Main.TileInfo.ForeTiles(6).SolidLeft), "the tile properties")
        Editor.OnUi(Sub() Editor.Form.ToggleTileTop(3))
        ' Tile 3, not 6, must be the first TileinfoChanged that Other gets, so Other is not sent
        ' its own update.
        Assert.Equal(CUShort(3), Other.Received("TileinfoChanged")(0))
    End Sub
End Class
