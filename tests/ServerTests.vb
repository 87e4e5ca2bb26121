''' <summary>
''' Drives a level-editing server end to end through ServerProcess, using the Session objects it
''' hands out. Each session connects with a user name and an optional password, calls service
''' methods on Server, and reads callbacks relayed from other sessions through Received and Calls.
''' ServerJobTests gets a fresh host for every test, because xUnit builds a new instance for each
''' Fact and disposes it afterwards. ServerLifecycleTests opens its own host whenever it needs a
''' rewritten configuration or must read saved files after PressKey. The relay tests follow a fixed
''' order: one session edits, the peer reads the named callback, and then the peer downloads again
''' to confirm the server's copy changed.
''' </summary>
Public Class ServerJobTests
    Implements IDisposable
    ' A server a test: it serves only so many sessions at once, and on Mono an aborted one does not always give its place back.
    Private ReadOnly Host As New ServerProcess

    ''' <summary>
    ''' Stopping the host after each test frees its session slots before the next test's host
    ''' starts.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Dispose()
    End Sub

    ''' <summary>
    ''' The admin session comes first and the editor second, so the relay tests make edits through
    ''' Item1 and watch for them on Item2.
    ''' </summary>
    Private Function Pair() As Tuple(Of Session, Session)
        Return Tuple.Create(Host.Connect("admin", "adminpass"), Host.Connect("editor", "editorpass"))
    End Function

    <Fact> Sub S2_ConfiguredUserSignsOnWithPassword()
        ' Connecting with only a name leaves the session unauthenticated, so downloads fault until
        ' AuthenticatePassword succeeds.
        Dim S = Host.Connect("editor")
        Assert.True(S.Options.PasswordAuthAllowed)
        Assert.NotNull(S.Options.CryptoChallenge)
        Assert.ThrowsAny(Of FaultException)(Sub() S.Server.DownloadAllLevels())
        Assert.False(S.Server.AuthenticatePassword("wrong"))
        Assert.True(S.Server.AuthenticatePassword("editorpass"))
        Assert.NotEmpty(S.Server.DownloadAllLevels())
    End Sub

    <Fact> Sub S2_UnknownUsersGetVeriMapsOnlyAndAnonymousIsDenied()
        Dim S = Host.Connect("stranger")
        Assert.False(S.Options.PasswordAuthAllowed)
        Assert.NotNull(S.Options.CryptoChallenge)
        Assert.False(S.Server.AuthenticatePassword("anything"))
        ' A refused connection yields a session whose Options is Nothing.
        Assert.Null(Host.Connect("anonymous").Options)
    End Sub

    <Fact> Sub S2_VeriMapsSignaturesAreCheckedAgainstTheCertificate()
        Dim Accepted As Boolean
        ' Accepted reports whether the server took the signature made with the given key file; the
        ' same server rejects other.key.
        Dim S = Host.ConnectVeriMaps("veri.key", Accepted)
        Assert.True(Accepted)
        ' A VeriMaps-signed session has no password, so a change is refused outright.
        Assert.Equal(PasswordChangeStatus.NoPasswordAllowed, S.Server.ChangePassword("", "x"))
        Host.ConnectVeriMaps("other.key", Accepted)
        Assert.False(Accepted)
    End Sub

    <Fact> Sub S3_DownloadsTheLevelSet()
        Dim S = Host.Connect("editor", "editorpass")
        Dim Levels = S.Server.DownloadAllLevels()
        Assert.Equal("Level 1", Levels(0).Name)
        ' Level 0 is 8 wide and 6 high with 3 planes, so Data holds 8 * 6 * 3 = 144 values.
        Assert.Equal(8 * 6 * 3, Levels(0).Data.Length)
        Assert.Equal(File.ReadAllBytes(Path.Combine(Host.Folder, "back.png")), S.Server.DownloadTilesets()(0))
        Dim Tileinfo = S.Server.DownloadTileinfo()
        ' 16 foreground tiles match the 16, 16 counts S7 passes to GalaxyTiles.FromFile when it
        ' parses TliData.
        Assert.Equal(16, Tileinfo.ForeTiles)
        Assert.Equal(160, Tileinfo.TliData.Length)
        Assert.Contains("InfoplaneTileCount", S.Server.DownloadAdepsFragment())
        Assert.Equal("1.0", S.Server.GetServerVersion("1.0"))
    End Sub

    <Fact> Sub S4_TileEditsAreRelayed()
        Dim P = Pair()
        Dim Id = P.Item1.Server.DownloadAllLevels()(1).UniqueID
        Dim Change As New ChangedTileInformation With {.X = 2, .Y = 3, .Plane = 1, .OldTile = 0, .NewTile = 7}
        ' Edits address a level by its UniqueID, not by its key 1 in the downloaded dictionary.
        P.Item1.Server.UpdateTiles(Id, {Change}.ToList)
        Dim Got = P.Item2.Received("TilesChanged")
        Assert.Equal(Id, Got(0))
        Assert.Equal(7, DirectCast(Got(1), List(Of ChangedTileInformation))(0).NewTile)
        Assert.Equal(7, P.Item2.Server.DownloadAllLevels()(1).GetTile(2, 3, 1))
        ' The sender gets no echo of its own edit.
        Assert.Empty(P.Item1.Calls)
    End Sub

    <Fact> Sub S5_PlaneUpdatesAreRelayed()
        Dim P = Pair()
        Dim Id = P.Item1.Server.DownloadAllLevels()(0).UniqueID
        ' 8 * 6 = 48 values fill a whole plane of level 0, so the last cell (7, 5) on plane 2 must
        ' read 5 afterwards.
        Dim Plane = Enumerable.Repeat(CUShort(5), 8 * 6).ToArray
        P.Item1.Server.UpdatePlanes(Id, New Dictionary(Of Byte, UShort()) From {{2, Plane}})
        Assert.Equal(Plane, DirectCast(P.Item2.Received("PlanesChanged")(1), Dictionary(Of Byte, UShort()))(2))
        Assert.Equal(5, P.Item2.Server.DownloadAllLevels()(0).GetTile(7, 5, 2))
    End Sub

    <Fact> Sub S6_LevelCreationAndDeletionAreRelayed()
        Dim P = Pair()
        ' 12 values = 2 wide * 2 high * 3 planes.
        Dim Info = New LevelInformation With {.Width = 2, .Height = 2, .Name = "New", .Signature = "", .Data = New UShort(11) {}}
        Dim Id = P.Item1.Server.CreateLevel(5, Info)
        Dim Got = P.Item2.Received("LevelCreated")
        Assert.Equal(CByte(5), Got(0))
        Assert.Equal(Id, DirectCast(Got(1), LevelInformation).UniqueID)
        Assert.Equal("New", P.Item2.Server.DownloadAllLevels()(5).Name)
        ' After deletion, key 5 disappears from the dictionary rather than staying with an empty
        ' level.
        Assert.True(P.Item1.Server.DeleteLevel(Id))
        Assert.Equal(Id, P.Item2.Received("LevelDeleted")(0))
        Assert.False(P.Item2.Server.DownloadAllLevels().ContainsKey(5))
        ' Recreating at key 5 gets a new UniqueID, so the edit sent to the deleted Id leaves the
        ' new level's tile at 0.
        P.Item1.Server.CreateLevel(5, Info)
        P.Item1.Server.UpdateTiles(Id, {New ChangedTileInformation With {.X = 1, .Y = 1, .Plane = 0, .NewTile = 3}}.ToList)
        Assert.Equal(0, P.Item2.Server.DownloadAllLevels()(5).GetTile(1, 1, 0))
    End Sub

    <Fact> Sub S7_TileinfoEditsAreRelayed()
        Dim P = Pair()
        Dim Props As Byte() = {4, 255, 1, 0, 1, 1, 0, 1}
        P.Item1.Server.UpdateTileinfo(9, Props)
        Dim Got = P.Item2.Received("TileinfoChanged")
        Assert.Equal(CUShort(9), Got(0))
        ' The property bytes reach the peer unchanged; the stored tileinfo for foreground tile 9
        ' then reads an AnimOffset of -1.
        Assert.Equal(Props, Got(1))
        Using Stream As New MemoryStream(P.Item2.Server.DownloadTileinfo().TliData)
            Assert.Equal(-1, GalaxyTiles.FromFile(Stream, 16, 16).ForeTiles(9).AnimOffset)
        End Using
        ' Here 8 bytes update a foreground tile, and S1 uses 2 bytes for a background tile; a
        ' 3-byte array is refused with a detailed fault.
        Assert.Throws(Of FaultException(Of ExceptionDetail))(Sub() P.Item1.Server.UpdateTileinfo(1, {1, 2, 3}))
    End Sub

    <Fact> Sub S9_NonAdminsAreRefused()
        Dim S = Host.Connect("editor", "editorpass")
        ' Access level is a Boolean, and it is False for a non-admin.
        Assert.False(S.Server.GetAccessLevel())
        Assert.ThrowsAny(Of FaultException)(Sub() S.Server.AdminGetUsers())
        Assert.ThrowsAny(Of FaultException)(Sub() S.Server.AdminCreateUser("x", "y", True))
    End Sub

    <Fact> Sub S11_SignedOffClientsGetNoMoreRelays()
        Dim P = Pair()
        Dim Third = Host.Connect("editor", "editorpass")
        P.Item2.Server.SignOff()
        ' Even an empty change list is broadcast.
        P.Item1.Server.UpdateTiles(P.Item1.Server.DownloadAllLevels()(0).UniqueID, New List(Of ChangedTileInformation))
        ' Seeing the relay arrive at a third session shows it was sent, so the empty Calls on the
        ' signed-off session means it was left out.
        Third.Received("TilesChanged")
        Assert.Empty(P.Item2.Calls)
    End Sub
End Class

''' <summary>
''' Each test owns its host, either to start from a rewritten configuration or to read the files
''' saved after a key press.
''' </summary>
Public Class ServerLifecycleTests
    <Fact> Sub S1_StartsAndSavesOnAKeyPress()
        Using Host As New ServerProcess
            For Each Line In {"Configuration prepared.", "Tilesets loaded.", "Levels loaded.", "Tileinfo loaded."}
                Assert.Contains(Line, Host.Text)
            Next
            Dim S = Host.Connect("admin", "adminpass")
            S.Server.UpdateTiles(S.Server.DownloadAllLevels()(0).UniqueID, {New ChangedTileInformation With {.X = 1, .Y = 1, .Plane = 2, .NewTile = 12}}.ToList)
            S.Server.UpdateTileinfo(2, {7, 1})
            ' The key press makes the server save; only afterwards are the configuration and the
            ' RPC files read back from Host.Folder.
            Host.PressKey()
            Dim Conf = File.ReadAllText(Host.ConfigPath)
            ' On save, the plain password is replaced by the string from Server.HashPassword.
            Assert.DoesNotContain("adminpass", Conf)
            Assert.Contains("Password = " & Server.HashPassword("adminpass"), Conf)
            Dim Levels = GalaxyLevels.FromFiles(Path.Combine(Host.Folder, "GAMEMAPS.RPC"), Path.Combine(Host.Folder, "MAPHEAD.RPC"), Nothing, True)
            ' Data is indexed (x, y, plane), matching the edit at (1, 1) on plane 2.
            Assert.Equal(12, Levels.Levels(0).Data(1, 1, 2))
            Assert.Equal(7, GalaxyTiles.FromFile(Path.Combine(Host.Folder, "TILEINFO.RPC"), 16, 16).BackTiles(2).AnimTime)
        End Using
    End Sub

    <Fact> Sub S2_OpenAccessAndDeniedUnknownUsers()
        ' The function rewrites the configuration text before the server starts.
        Using Host As New ServerProcess(Function(c) c.Replace("OpenAccess = False", "OpenAccess = True"))
            Dim S = Host.Connect("guest")
            Assert.True(S.Options.NoAuthNeeded)
            Assert.True(S.Server.AuthenticatePassword(""))
            ' Open access lets a guest in with an empty password but never grants admin rights.
            Assert.False(S.Server.GetAccessLevel())
        End Using
        Using Host As New ServerProcess(Function(c) c.Replace("VeriMapsApproved = True", "VeriMapsApproved = False"))
            ' With VeriMaps approval switched off, an unknown user is refused at connect.
            Assert.Null(Host.Connect("stranger").Options)
        End Using
    End Sub

    <Fact> Sub S8_ChangesOwnPassword()
        Using Host As New ServerProcess
            Dim S = Host.Connect("editor", "editorpass")
            Assert.Equal(PasswordChangeStatus.IncorrectPassword, S.Server.ChangePassword("wrong", "newpass"))
            Assert.Equal(PasswordChangeStatus.Success, S.Server.ChangePassword("editorpass", "newpass"))
            ' A fresh session shows the new password replaced the old one on the server.
            Dim Again = Host.Connect("editor")
            Assert.False(Again.Server.AuthenticatePassword("editorpass"))
            Assert.True(Again.Server.AuthenticatePassword("newpass"))
        End Using
    End Sub

    <Fact> Sub S9_AdministersUsers()
        Using Host As New ServerProcess
            Dim S = Host.Connect("admin", "adminpass")
            Assert.True(S.Server.GetAccessLevel())
            Assert.True(S.Server.AdminCreateUser("carol", Nothing, False))
            ' User names are compared without regard to case, so CAROL is a duplicate.
            Assert.False(S.Server.AdminCreateUser("CAROL", Nothing, False))
            S.Server.AdminResetUserPassword("carol", "secret")
            S.Server.AdminSetUserAccess("carol", True)
            ' Nothing clears the editor's password, which makes HasPassword False.
            S.Server.AdminResetUserPassword("editor", Nothing)
            ' The admin deletes its own account, yet the same session can still call
            ' AdminGetUsers.
            S.Server.AdminDeleteUser("admin")
            Dim Users = S.Server.AdminGetUsers()
            ' The deleted admin is gone and the new user comes last.
            Assert.Equal({"editor", "carol"}, Users.Select(Function(u) u.Username))
            Assert.False(Users(0).HasPassword)
            Assert.True(Users(1).HasPassword And Users(1).IsAdmin)
            Host.PressKey()
            Assert.Contains("Password = " & Server.HashPassword("secret"), File.ReadAllText(Host.ConfigPath))
        End Using
    End Sub
End Class
