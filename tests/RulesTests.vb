Public Class ServerRuleTests
    <Fact> Sub PasswordsAreHashedAndChecked()
        Dim Hash = Server.HashPassword("pw")
        Assert.Equal(88, Hash.Length)
        Assert.True(Server.CheckPassword(New ArpcUserPrivileges With {.Password = Hash, .PasswordIsHashed = True}, "pw"))
        Assert.False(Server.CheckPassword(New ArpcUserPrivileges With {.Password = Hash, .PasswordIsHashed = True}, Hash))
        Assert.True(Server.CheckPassword(New ArpcUserPrivileges With {.Password = "pw"}, "pw"))
    End Sub

    <Fact> Sub S10_SavesChangesAndDropsClosedConnections()
        Dim Folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName
        Server.Config = New ArpcServerConfig With {.GameMaps = Path.Combine(Folder, "MAPS"), .MapHead = Path.Combine(Folder, "HEAD")}
        Server.LevelInfo = New Dictionary(Of Integer, LevelInformation) From {{3, New LevelInformation With {.Width = 1, .Height = 1, .Name = "L", .Signature = "", .Data = {1, 2, 3}, .UniqueID = Guid.NewGuid.ToByteArray}}}
        Server.LevelsChanged = True
        Dim Channel = New ChannelFactory(Of IAbiathRpcClient)(New BasicHttpBinding, New EndpointAddress("http://localhost:1/x")).CreateChannel()
        DirectCast(Channel, ICommunicationObject).Abort()
        Server.ServerInstances.Add(New RpcServer With {.Client = Channel})
        Server.Every10Minutes()
        Assert.Empty(Server.ServerInstances)
        Assert.False(Server.LevelsChanged)
        Assert.Equal(3, GalaxyLevels.FromFiles(Server.Config.GameMaps, Server.Config.MapHead, Nothing, True).Levels(3).Data(0, 0, 2))
        Directory.Delete(Folder, True)
    End Sub
End Class

Public Class BindingsTests
    <Fact> Sub LevelsRoundTripThroughLevelInformation()
        Dim Level As New GalaxyLevel(3, 2) With {.Name = "A", .Sig = "S"}
        Level.Data(2, 1, 1) = 9
        Level.Data(0, 1, 2) = 4
        Dim Info = Bindings.Conversion.LevelInfoFromRealLevel(Level)
        Assert.Equal(9, Info.GetTile(2, 1, 1))
        Info.UniqueID = Guid.NewGuid.ToByteArray
        Dim Back = Bindings.Conversion.GalaxyLevelsFromLevelInfo(New Dictionary(Of Integer, LevelInformation) From {{7, Info}})(7)
        Assert.Equal(New Guid(Info.UniqueID), DirectCast(Back, TaggedGalaxyLevel).Tag)
        Assert.Equal({"A", "S"}, {Back.Name, Back.Sig})
        Assert.Equal(9, Back.Data(2, 1, 1))
        Assert.Equal(4, Back.Data(0, 1, 2))
    End Sub

    <Fact> Sub TileinfoEntriesRoundTrip()
        Dim Fore = Bindings.Conversion.BytesToTileinfoEntry({1, 254, 2, 3, 1, 0, 5, 1})
        Assert.IsType(Of GalaxyForeTile)(Fore)
        Assert.Equal(-2, Fore.AnimOffset)
        Assert.Equal(New Byte() {1, 254, 2, 3, 1, 0, 5, 1}, Bindings.Conversion.BytesFromTileinfoEntry(Fore))
        Dim Back = Bindings.Conversion.BytesToTileinfoEntry({6, 1})
        Assert.IsNotType(Of GalaxyForeTile)(Back)
        Assert.Equal(New Byte() {6, 1}, Bindings.Conversion.BytesFromTileinfoEntry(Back))
    End Sub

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
