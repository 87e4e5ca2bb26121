Imports AbiathRPC.Bindings
Imports System.ServiceModel
Imports FMod
Imports System.IO

''' <summary>
''' PerSession gives each client session its own RpcServer, so the instance fields below hold that
''' one connection's login state. Reentrant lets the callbacks made from NotifyOtherClients run
''' without deadlocking on this instance.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, ConcurrencyMode:=ConcurrencyMode.Reentrant, IncludeExceptionDetailInFaults:=True, MaxItemsInObjectGraph:=Integer.MaxValue)>
Public Class RpcServer
    Implements IAbiathRpcServer

    ''' <summary>
    ''' Cleared by SignOn and set only by the two Authenticate methods. RequireAuthentication checks
    ''' it, and NotifyOtherClients on other instances reads it to decide who receives callbacks.
    ''' </summary>
    Dim IsAuthenticated As Boolean
    ''' <summary>
    ''' Chosen by SignOn, so SignOn must be called before either Authenticate method or
    ''' ChangePassword reads it.
    ''' </summary>
    Dim AuthenticationPlan As AuthenticationOptions
    Dim Username As String
    ''' <summary>
    ''' For a listed user this refers to the entry object from Config.AllowedUsers itself, so
    ''' ChangePassword edits that list entry. For an unlisted user it is a temporary record that is
    ''' never added to the list.
    ''' </summary>
    Dim UserRecord As ArpcUserPrivileges
    ''' <summary>
    ''' Captured in SignOn; other sessions call methods on it through NotifyOtherClients.
    ''' </summary>
    Public Client As IAbiathRpcClient
    Public Context As InstanceContext

    ''' <summary>
    ''' NoAuthNeeded takes priority and accepts any password. When neither flag is set,
    ''' IsAuthenticated keeps its value, which is False right after SignOn, so the call fails.
    ''' </summary>
    Public Function AuthenticatePassword(Password As String) As Boolean Implements AbiathRPC.Bindings.IAbiathRpcServer.AuthenticatePassword
        If AuthenticationPlan.NoAuthNeeded Then
            IsAuthenticated = True
        ElseIf AuthenticationPlan.PasswordAuthAllowed Then
            IsAuthenticated = CheckPassword(UserRecord, Password)
        End If
        LogLine("User attempts password authentication: " & Username & "; successful: " & IsAuthenticated)
        Return IsAuthenticated
    End Function

    ''' <summary>
    ''' The signed data is the SHA-256 of this session's challenge followed by Mixin. The public key
    ''' is fetched as text per username, and any failure while fetching, parsing or verifying
    ''' returns False without touching IsAuthenticated.
    ''' </summary>
    Public Function AuthenticateVeriMaps(Mixin As Byte(), SignedPayload As Byte()) As Boolean Implements AbiathRPC.Bindings.IAbiathRpcServer.AuthenticateVeriMaps
        If AuthenticationPlan.CryptoChallenge Is Nothing Then
            Return False
        End If
        Dim Hash As Byte()
        Using SHA = System.Security.Cryptography.SHA256.Create
            ' Challenge bytes come first, then Mixin; the client must sign the hash of the bytes
            ' in this same order.
            Hash = SHA.ComputeHash(AuthenticationPlan.CryptoChallenge.Concat(Mixin).ToArray)
        End Using
        Try
            Using Wc = New Net.WebClient
                ' With a limit of 2, the first line is split off and everything after it stays
                ' whole as the RSA XML key. A file with no CRLF has no second element, so the
                ' index below throws and the catch returns False.
                Dim CertData = Split(Wc.DownloadString(Config.VeriMapsCertSource & Username & ".acert"), vbCrLf, 2)
                Using RSA = System.Security.Cryptography.RSA.Create
                    Using RSACSP = New System.Security.Cryptography.RSACryptoServiceProvider
                        RSA.FromXmlString(CertData(1))
                        ' ExportParameters(False) carries only the public modulus and exponent
                        ' into the provider used for verification.
                        RSACSP.ImportParameters(RSA.ExportParameters(False))
                        Dim Verifier = New System.Security.Cryptography.RSAPKCS1SignatureDeformatter(RSACSP)
                        ' Must name the same algorithm used to build Hash above, or valid
                        ' signatures fail to verify.
                        Verifier.SetHashAlgorithm("SHA256")
                        IsAuthenticated = Verifier.VerifySignature(Hash, SignedPayload)
                        LogLine("User attempts VeriMaps authentication: " & Username & "; successful: " & IsAuthenticated)
                        Return IsAuthenticated
                    End Using
                End Using
            End Using
        Catch ex As Exception
            LogLine("User attempts VeriMaps authentication (failed with exception): " & Username)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removing the instance stops it from receiving or sending notifications to others.
    ''' IsAuthenticated is left as it was.
    ''' </summary>
    Public Sub SignOff() Implements AbiathRPC.Bindings.IAbiathRpcServer.SignOff
        RequireAuthentication()
        SyncLock ClientsLock
            ServerInstances.Remove(Me)
        End SyncLock
        LogLine("User logs off: " & Username)
    End Sub

    ''' <summary>
    ''' Entry point of every session. It resets authentication, registers the callback channel in
    ''' the shared instance list, derives a fresh challenge from the SHA-256 of a new GUID, and
    ''' picks the login options returned to the client.
    ''' </summary>
    Public Function SignOn(Name As String) As AuthenticationOptions Implements AbiathRPC.Bindings.IAbiathRpcServer.SignOn
        ' The endpoint property can be absent, so the log line uses ?. and then shows an empty
        ' address.
        Dim ClientEndpoint As ServiceModel.Channels.RemoteEndpointMessageProperty = OperationContext.Current.IncomingMessageProperties(ServiceModel.Channels.RemoteEndpointMessageProperty.Name)
        LogLine("User connects: " & Name & "; IP: " & ClientEndpoint?.Address)
        IsAuthenticated = False
        Client = OperationContext.Current.GetCallbackChannel(Of IAbiathRpcClient)()
        Context = OperationContext.Current.InstanceContext
        SyncLock ClientsLock
            ' Registered before authentication; NotifyOtherClients skips this instance until
            ' IsAuthenticated becomes True.
            ServerInstances.Add(Me)
        End SyncLock
        Username = Name
        Dim Hash As Byte()
        Using SHA = System.Security.Cryptography.SHA256.Create
            Hash = SHA.ComputeHash(Guid.NewGuid.ToByteArray)
        End Using
        Dim Entry As ArpcUserPrivileges
        SyncLock Config.AllowedUsers
            Entry = Config.AllowedUsers.FirstOrDefault(Function(u) u.Username = Name)
        End SyncLock
        If Entry Is Nothing Then
            UserRecord = New ArpcUserPrivileges With {.TemporaryAccount = True, .IsAdmin = False, .Username = Name}
        Else
            UserRecord = Entry
        End If
        ' Options by case: a listed user gets the challenge, plus password login if their stored
        ' password is non-empty. An unlisted user gets no-auth login under OpenAccess, or
        ' challenge-only login under VeriMapsApproved unless the name is "Anonymous" in any letter
        ' case. Otherwise the result stays Nothing. Example: an unlisted "anonymous" with
        ' OpenAccess off gets Nothing.
        Dim UserOptions As AuthenticationOptions = Nothing
        If Entry IsNot Nothing Then
            UserOptions = New AuthenticationOptions With {.CryptoChallenge = Hash, .PasswordAuthAllowed = Entry.Password <> ""}
        ElseIf Config.OpenAccess Then
            UserOptions = New AuthenticationOptions With {.PasswordAuthAllowed = True, .NoAuthNeeded = True}
        ElseIf Config.VeriMapsApproved And Not (Name.Equals("Anonymous", StringComparison.InvariantCultureIgnoreCase)) Then
            UserOptions = New AuthenticationOptions With {.CryptoChallenge = Hash}
        End If
        AuthenticationPlan = UserOptions
        Return UserOptions
    End Function

    Public Function DownloadAllLevels() As System.Collections.Generic.Dictionary(Of Integer, LevelInformation) Implements AbiathRPC.Bindings.IAbiathRpcServer.DownloadAllLevels
        RequireAuthentication()
        Return LevelInfo
    End Function

    Public Function DownloadTilesets() As System.Collections.Generic.List(Of Byte()) Implements AbiathRPC.Bindings.IAbiathRpcServer.DownloadTilesets
        RequireAuthentication()
        ' Order matters to the caller: back tiles at index 0, fore tiles at index 1.
        Return {BackTileBytes, ForeTileBytes}.ToList
    End Function

    ''' <summary>
    ''' An unknown level GUID returns silently, with no change flag and no notification. New Guid
    ''' requires LevelID to be exactly 16 bytes.
    ''' </summary>
    Public Sub UpdateTiles(LevelID As Byte(), Info As System.Collections.Generic.List(Of ChangedTileInformation)) Implements AbiathRPC.Bindings.IAbiathRpcServer.UpdateTiles
        RequireAuthentication()
        SyncLock LevelsLock
            Dim GuidID = New Guid(LevelID)
            If Not LevelPositions.ContainsKey(GuidID) Then Exit Sub
            Dim Level = LevelInfo(LevelPositions(GuidID))
            For Each ti In Info
                Level.SetTile(ti.X, ti.Y, ti.Plane, ti.NewTile)
            Next
        End SyncLock
        LevelsChanged = True
        ' Runs after LevelsLock is released; the same change list is forwarded unchanged to every
        ' other authenticated session.
        NotifyOtherClients(Sub(c) c.TilesChanged(LevelID, Info))
    End Sub

    ''' <summary>
    ''' Returns False if the GUID is unknown or its position has no level. Otherwise both maps are
    ''' cleared together so they stay in step.
    ''' </summary>
    Public Function DeleteLevel(ID As Byte()) As Boolean Implements AbiathRPC.Bindings.IAbiathRpcServer.DeleteLevel
        RequireAuthentication()
        SyncLock LevelsLock
            Dim GuidID = New Guid(ID)
            If Not LevelPositions.ContainsKey(GuidID) Then Return False
            Dim Index = LevelPositions(GuidID)
            If Not LevelInfo.ContainsKey(Index) Then Return False
            LevelInfo.Remove(Index)
            LevelPositions.Remove(GuidID)
            LevelsChanged = True
            NotifyOtherClients(Sub(c) c.LevelDeleted(ID))
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' A level already at Position is replaced, and its GUID is dropped from LevelPositions so that
    ''' old ID no longer resolves. Position is a Byte, so at most 256 slots exist.
    ''' </summary>
    Public Function CreateLevel(Position As Byte, Info As LevelInformation) As Byte() Implements AbiathRPC.Bindings.IAbiathRpcServer.CreateLevel
        RequireAuthentication()
        SyncLock LevelsLock
            If LevelInfo.ContainsKey(Position) Then
                Dim ID = New Guid(LevelInfo(Position).UniqueID)
                LevelPositions.Remove(ID)
            End If
            LevelInfo(Position) = Info
            Dim AssignedGuid = Guid.NewGuid
            LevelPositions.Add(AssignedGuid, Position)
            ' The server always assigns the ID, overwriting whatever the client sent, and does so
            ' before notifying so other clients receive the new ID.
            Info.UniqueID = AssignedGuid.ToByteArray
            LevelsChanged = True
            NotifyOtherClients(Sub(c) c.LevelCreated(Position, Info))
            Return Info.UniqueID
        End SyncLock
    End Function

    ''' <summary>
    ''' Each plane occupies Width*Height consecutive entries of Level.Data. For a 64x64 level, plane
    ''' 2 starts at 2*4096 = 8192. Each array is copied from that offset for its own length.
    ''' </summary>
    Public Sub UpdatePlanes(LevelID As Byte(), Info As Dictionary(Of Byte, UShort())) Implements AbiathRPC.Bindings.IAbiathRpcServer.UpdatePlanes
        RequireAuthentication()
        Dim GuidID = New Guid(LevelID)
        SyncLock LevelsLock
            If Not LevelPositions.ContainsKey(GuidID) Then Exit Sub
            Dim Level = LevelInfo(LevelPositions(GuidID))
            ' Only plane keys 0, 1 and 2 are applied; higher keys are skipped here but still
            ' appear in the notification below.
            For Each PlaneData In Info.Where(Function(kv) kv.Key <= 2)
                Array.Copy(PlaneData.Value, 0, Level.Data, PlaneData.Key * Level.Width * Level.Height, PlaneData.Value.Length)
            Next
            LevelsChanged = True
            NotifyOtherClients(Sub(c) c.PlanesChanged(LevelID, Info))
        End SyncLock
    End Sub

    Public Function DownloadAdepsFragment() As String Implements AbiathRPC.Bindings.IAbiathRpcServer.DownloadAdepsFragment
        RequireAuthentication()
        Return ClientConfigOverride
    End Function

    Public Function GetServerVersion(ClientVer As String) As String Implements AbiathRPC.Bindings.IAbiathRpcServer.GetServerVersion
        RequireAuthentication()
        Return AbiathRpcVersion.Current
    End Function

    Public Sub RequireAuthentication()
        If Not IsAuthenticated Then Throw New UnauthorizedAccessException
    End Sub

    ''' <summary>
    ''' Stricter than RequireAuthentication: the session must also be logged in with IsAdmin set on
    ''' its record.
    ''' </summary>
    Public Sub RequireAdmin()
        If Not IsAuthenticated OrElse Not UserRecord.IsAdmin Then Throw New UnauthorizedAccessException
    End Sub

    ''' <summary>
    ''' Calls back every registered session except this one that has authenticated. Exceptions from
    ''' a callback are swallowed, so one dead client neither stops the loop nor fails the caller's
    ''' request.
    ''' </summary>
    Public Sub NotifyOtherClients(Notification As Action(Of IAbiathRpcClient))
        SyncLock ClientsLock
            For Each i In ServerInstances.Except({Me})
                If i.IsAuthenticated Then
                    Try
                        Notification(i.Client)
                    Catch ex As Exception
                    End Try
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Allowed only when SignOn offered password login. The current password must check out against
    ''' the record, and the new one is stored hashed.
    ''' </summary>
    Public Function ChangePassword(CurrentPass As String, NewPass As String) As PasswordChangeStatus Implements AbiathRPC.Bindings.IAbiathRpcServer.ChangePassword
        RequireAuthentication()
        If AuthenticationPlan.PasswordAuthAllowed Then
            SyncLock Config.AllowedUsers
                If CheckPassword(UserRecord, CurrentPass) Then
                    'New password accepted
                    'Reset the password
                    UserRecord.Password = HashPassword(NewPass)
                    UserRecord.PasswordIsHashed = True
                    LogLine("User changes password: " & Username)
                    Return PasswordChangeStatus.Success
                Else
                    'OK; incorrect password
                    LogLine("User fails password change for incorrect original: " & Username)
                    Return PasswordChangeStatus.IncorrectPassword
                End If
            End SyncLock
        Else
            'We don't support password authentication; definitely no change
            Return PasswordChangeStatus.NoPasswordAllowed
        End If
    End Function

    ''' <summary>
    ''' Only names, admin flags and whether a password exists are returned; stored password values
    ''' are not.
    ''' </summary>
    Public Function AdminGetUsers() As System.Collections.Generic.List(Of UserAccount) Implements AbiathRPC.Bindings.IAbiathRpcServer.AdminGetUsers
        RequireAdmin()
        Dim UserList = New List(Of UserAccount)
        SyncLock Config.AllowedUsers
            For Each User In Config.AllowedUsers
                ' In VB, Nothing compares equal to "", so a user created without a password
                ' reports HasPassword = False.
                UserList.Add(New UserAccount With {.HasPassword = User.Password <> "", .IsAdmin = User.IsAdmin, .Username = User.Username})
            Next
        End SyncLock
        Return UserList
    End Function

    Public Sub AdminDeleteUser(Username As String) Implements AbiathRPC.Bindings.IAbiathRpcServer.AdminDeleteUser
        RequireAdmin()
        SyncLock Config.AllowedUsers
            ' Removes every entry whose name matches in any letter case.
            Config.AllowedUsers.RemoveAll(Function(u) u.Username.Equals(Username, StringComparison.InvariantCultureIgnoreCase))
        End SyncLock
        LogLine("Admin deletes user: " & Me.Username & "; deleted: " & Username)
    End Sub

    Public Function AdminCreateUser(Username As String, Password As String, IsAdmin As Boolean) As Boolean Implements AbiathRPC.Bindings.IAbiathRpcServer.AdminCreateUser
        RequireAdmin()
        SyncLock Config.AllowedUsers
            ' Rejects a name already present in any letter case and returns False before adding
            ' anything.
            If Config.AllowedUsers.Any(Function(u) u.Username.Equals(Username, StringComparison.InvariantCultureIgnoreCase)) Then Return False
            Dim NewUser = New ArpcUserPrivileges With {.Username = Username, .IsAdmin = IsAdmin}
            ' With a Nothing password, the account is created with no password set.
            If Password IsNot Nothing Then
                NewUser.Password = HashPassword(Password)
                NewUser.PasswordIsHashed = True
            End If
            Config.AllowedUsers.Add(NewUser)
        End SyncLock
        LogLine("Admin creates user: " & Me.Username & "; created: " & Username & "; admin: " & IsAdmin)
        Return True
    End Function

    ''' <summary>
    ''' Nothing clears the password, which also turns off password login at the user's next SignOn.
    ''' All case-insensitive matches are updated, and an unknown name does nothing.
    ''' </summary>
    Public Sub AdminResetUserPassword(Username As String, NewPassword As String) Implements AbiathRPC.Bindings.IAbiathRpcServer.AdminResetUserPassword
        RequireAdmin()
        SyncLock Config.AllowedUsers
            For Each User In Config.AllowedUsers
                If User.Username.Equals(Username, StringComparison.InvariantCultureIgnoreCase) Then
                    If NewPassword IsNot Nothing Then
                        User.Password = HashPassword(NewPassword)
                        User.PasswordIsHashed = True
                    Else
                        User.Password = ""
                        User.PasswordIsHashed = False
                    End If
                    LogLine("Admin resets password: " & Me.Username & "; target: " & Username)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Applies to every case-insensitive match; the change reaches an already connected session
    ''' only through its shared record.
    ''' </summary>
    Public Sub AdminSetUserAccess(Username As String, IsAdmin As Boolean) Implements AbiathRPC.Bindings.IAbiathRpcServer.AdminSetUserAccess
        RequireAdmin()
        SyncLock Config.AllowedUsers
            For Each User In Config.AllowedUsers
                If User.Username.Equals(Username, StringComparison.InvariantCultureIgnoreCase) Then
                    User.IsAdmin = IsAdmin
                    LogLine("Admin sets access: " & Me.Username & "; target: " & Username & "; admin: " & IsAdmin)
                End If
            Next
        End SyncLock
    End Sub

    Public Function GetAccessLevel() As Boolean Implements AbiathRPC.Bindings.IAbiathRpcServer.GetAccessLevel
        RequireAuthentication()
        Return UserRecord.IsAdmin
    End Function

    Public Sub UpdateTileinfo(TileID As UShort, NewProps As Byte()) Implements AbiathRPC.Bindings.IAbiathRpcServer.UpdateTileinfo
        RequireAuthentication()
        If TileProperties Is Nothing Then Throw New InvalidOperationException("Tileinfo not loaded")
        ' The length picks the tile set: 2 bytes is a back-tile entry and 8 bytes is a fore-tile
        ' entry.
        If NewProps.Length <> 2 And NewProps.Length <> 8 Then Throw New InvalidOperationException("Bad properties data")
        Dim IsBack = NewProps.Length = 2
        Dim Info = BytesToTileinfoEntry(NewProps)
        SyncLock LevelsLock
            If IsBack Then
                ' TileID must be a valid index into the chosen array.
                TileProperties.BackTiles(TileID) = Info
            Else
                TileProperties.ForeTiles(TileID) = Info
            End If
            LevelsChanged = True
        End SyncLock
        NotifyOtherClients(Sub(c) c.TileinfoChanged(TileID, NewProps))
    End Sub

    ''' <summary>
    ''' Returns Nothing when no tile properties are loaded. Otherwise it serializes them under
    ''' LevelsLock so a concurrent UpdateTileinfo cannot change them halfway through.
    ''' </summary>
    Public Function DownloadTileinfo() As TileinfoInformation Implements AbiathRPC.Bindings.IAbiathRpcServer.DownloadTileinfo
        RequireAuthentication()
        If TileProperties Is Nothing Then Return Nothing
        Dim Info As New TileinfoInformation With {.BackTiles = Config.TileInfo.BackTileCount, .ForeTiles = Config.TileInfo.ForeTileCount}
        SyncLock LevelsLock
            Using ms = New MemoryStream
                TileProperties.ToFile(ms)
                ms.Position = 0
                ' VB array bounds are upper indexes, so Length-1 gives exactly Length bytes. A
                ' 10-byte stream yields Byte(9), which has 10 elements.
                Dim Bytes = New Byte(CInt(ms.Length - 1)) {}
                ms.Read(Bytes, 0, CInt(ms.Length))
                Info.TliData = Bytes
            End Using
        End SyncLock
        Return Info
    End Function
End Class
