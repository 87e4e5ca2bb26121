''' <summary>
''' Unit tests of the server's password rules, the conversions of levels and tile properties to and
''' from their wire forms, event clearing by reflection, and the server's periodic sweep run in this
''' process. The sweep shares process-wide server state and the current folder, so its collection
''' never runs alongside other tests.
''' </summary>
Public Class ServerRuleTests
    <Fact> Sub PasswordsAreHashedAndChecked()
        Dim Hash = Server.HashPassword("pw")
        Assert.Equal(88, Hash.Length)
        Assert.True(Server.CheckPassword(New ArpcUserPrivileges With {.Password = Hash, .PasswordIsHashed = True}, "pw"))
        ' The stored hash does not pass as a password; only the text that produced it does.
        Assert.False(Server.CheckPassword(New ArpcUserPrivileges With {.Password = Hash, .PasswordIsHashed = True}, Hash))
        ' Without PasswordIsHashed, the stored text is compared with the input as it is.
        Assert.True(Server.CheckPassword(New ArpcUserPrivileges With {.Password = "pw"}, "pw"))
    End Sub
End Class

Public Class BindingsTests
    <Fact> Sub LevelsRoundTripThroughLevelInformation()
        ' A 3 by 2 level. Data takes x, y, plane, so (2, 1, 1) is the last cell of plane 1.
        Dim Level As New GalaxyLevel(3, 2) With {.Name = "A", .Sig = "S"}
        Level.Data(2, 1, 1) = 9
        Level.Data(0, 1, 2) = 4
        Dim Info = Bindings.Conversion.LevelInfoFromRealLevel(Level)
        Assert.Equal(9, Info.GetTile(2, 1, 1))
        ' Setting UniqueID makes the converted level a TaggedGalaxyLevel whose Tag is that ID as a
        ' Guid, kept under key 7.
        Info.UniqueID = Guid.NewGuid.ToByteArray
        Dim Back = Bindings.Conversion.GalaxyLevelsFromLevelInfo(New Dictionary(Of Integer, LevelInformation) From {{7, Info}})(7)
        Assert.Equal(New Guid(Info.UniqueID), DirectCast(Back, TaggedGalaxyLevel).Tag)
        Assert.Equal({"A", "S"}, {Back.Name, Back.Sig})
        Assert.Equal(9, Back.Data(2, 1, 1))
        Assert.Equal(4, Back.Data(0, 1, 2))
    End Sub

    <Fact> Sub TileinfoEntriesRoundTrip()
        ' Eight bytes make a foreground entry. Byte 254 comes back as AnimOffset −2, so it is read
        ' as a signed byte.
        Dim Fore = Bindings.Conversion.BytesToTileinfoEntry({1, 254, 2, 3, 1, 0, 5, 1})
        Assert.IsType(Of GalaxyForeTile)(Fore)
        Assert.Equal(-2, Fore.AnimOffset)
        Assert.Equal(New Byte() {1, 254, 2, 3, 1, 0, 5, 1}, Bindings.Conversion.BytesFromTileinfoEntry(Fore))
        ' Two bytes make a background entry, which also round-trips unchanged.
        Dim Back = Bindings.Conversion.BytesToTileinfoEntry({6, 1})
        Assert.IsNotType(Of GalaxyForeTile)(Back)
        Assert.Equal(New Byte() {6, 1}, Bindings.Conversion.BytesFromTileinfoEntry(Back))
    End Sub

    ''' <summary>
    ''' Keeps its handler in Component.Events under a shared key object, as Windows Forms controls
    ''' do. Clearing must therefore find the key field by name.
    ''' </summary>
    Private Class EventSource
        Inherits ComponentModel.Component
        Private Shared ReadOnly EventPoke As New Object
        Public Custom Event Poke As EventHandler
            AddHandler(value As EventHandler)
                Events.AddHandler(EventPoke, value)
            End AddHandler
            RemoveHandler(value As EventHandler)
                Events.RemoveHandler(EventPoke, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As EventArgs)
                If Events(EventPoke) IsNot Nothing Then DirectCast(Events(EventPoke), EventHandler)(sender, e)
            End RaiseEvent
        End Event
        Public Sub DoPoke()
            RaiseEvent Poke(Me, EventArgs.Empty)
        End Sub
    End Class

    <Fact> Sub ForceClearEventHandlerRemovesTheHandler()
        Dim Source As New EventSource, Count = 0
        AddHandler Source.Poke, Sub() Count += 1
        Reflect.ForceClearEventHandler(Source, GetType(EventSource), "EventPoke")
        Source.DoPoke()
        Assert.Equal(0, Count)
    End Sub
End Class

<CollectionDefinition("Server in this process", DisableParallelization:=True)>
Public Class InProcessServerCollection
End Class

<Collection("Server in this process")>
Public Class SweepTests
    <Fact> Sub S10_SweepSavesKeepsLiveClientsAndDropsGoneOnes()
        Using Host As New ServerProcess(InProcess:=True)
            Dim Live = Host.Connect("admin", "adminpass")
            Dim Other = Host.Connect("editor", "editorpass")
            Dim Gone = Host.Connect("editor", "editorpass")
            Dim Id = Live.Server.DownloadAllLevels()(0).UniqueID
            Live.Server.UpdateTiles(Id, {New ChangedTileInformation With {.X = 1, .Y = 0, .Plane = 0, .NewTile = 5}}.ToList)
            Assert.NotEmpty(Other.Received("TilesChanged"))
            ' Taken out of Sessions so that Dispose does not try to sign off this aborted channel.
            Host.Sessions.Remove(Gone)
            DirectCast(Gone.Server, ICommunicationObject).Abort()
            ServerProcess.WaitFor(Function() Server.ServerInstances.Any(Function(s) s.Context.State = CommunicationState.Closed), "the server to see the aborted session")
            Live.Server.UpdateTiles(Id, {New ChangedTileInformation With {.X = 3, .Y = 0, .Plane = 0, .NewTile = 7}}.ToList)
            ' Counted, because Received returns the first matching callback. The second relay
            ' shows that the gone client did not stop delivery to Other.
            ServerProcess.WaitFor(Function() Other.Calls.Count = 2, "the relay past the gone client")
            ' Called directly: it drops the closed instance, leaving two of three. It also saves
            ' the levels, which clears LevelsChanged and writes tile 5 to disk.
            Server.Every10Minutes()
            Assert.Equal(2, Server.ServerInstances.Count)
            Assert.False(Server.LevelsChanged)
            Assert.Equal(5, GalaxyLevels.FromFiles(Path.Combine(Host.Folder, "GAMEMAPS.RPC"), Path.Combine(Host.Folder, "MAPHEAD.RPC"), Nothing, True).Levels(0).Data(1, 0, 0))
            Other.Server.UpdateTiles(Id, {New ChangedTileInformation With {.X = 2, .Y = 0, .Plane = 0, .NewTile = 6}}.ToList)
            ' The first TilesChanged that Live gets is Other's change, so Live was not told of its
            ' own updates.
            Assert.Equal(6, DirectCast(Live.Received("TilesChanged")(1), List(Of ChangedTileInformation))(0).NewTile)
        End Using
    End Sub
End Class
