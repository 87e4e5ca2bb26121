Imports Abiathar, Abiathar.Interop, FMod
Imports System.Security.Cryptography
Imports AbiathRPC.Bindings
Imports System.ServiceModel

Public Class AbiathRpcExtension : Implements IAbiatharExtensionServer, IAbiatharExtension
    ''' <summary>
    ''' The dialogs are created once with the extension and reused on every click, not rebuilt each
    ''' time.
    ''' </summary>
    Dim ConSettingsDialog As New ConnectionSettings
    Dim ChPassDialog As New ChangePassword
    Dim AdminToolsDialog As New AdminTools
    Dim SaveLocalDialog As New SaveLocal

    ''' <summary>
    ''' RpcConnected gates the notify, scan and close methods. Only SetConnected sets it, and only
    ''' CloseConnection clears it.
    ''' </summary>
    Public RpcConnected As Boolean
    Public State As IAbiatharState
    Public Server As IAbiathRpcServer
    Public MyUsername As String
    Public AbiatharForm As Main
    Public RpcMenuRoot As ToolStripMenuItem
    ''' <summary>
    ''' Both queues are keyed by local level number. NotifyTileChange keeps at most one tile entry
    ''' per level, plane and X/Y. NotifyPlaneChange removes tile entries for any plane that is
    ''' queued whole.
    ''' </summary>
    Public PendingTileChanges As List(Of Tuple(Of Byte, ChangedTileInformation))
    Public PendingPlaneUpdates As List(Of Tuple(Of Byte, Byte))
    ''' <summary>
    ''' These two maps are inverses. One maps a local level number to the server's 16-byte ID, and
    ''' the other maps a Guid built from those bytes back to the number. The reverse map is keyed by
    ''' Guid because a Byte() key would compare by reference.
    ''' </summary>
    Public ServerIdsByLocalId As Dictionary(Of Byte, Byte())
    Public LocalIdsByServerId As Dictionary(Of Guid, Byte)
    ''' <summary>
    ''' Each key is a TaggedGalaxyLevel wrapper placed into Main.Levels by ScanForLevelSetChanges,
    ''' and its value is the plain level it replaced. FindLevelID uses this map to resolve a wrapper
    ''' that still holds the old object.
    ''' </summary>
    Public LevelSwaps As Dictionary(Of TaggedGalaxyLevel, GalaxyLevel)
    ''' <summary>
    ''' Index 0 holds background tile properties and index 1 holds foreground ones. The field stays
    ''' Nothing when the server sends no tileinfo, which hides tileinfo export and makes
    ''' SearchAndSubmitTileinfoChanges do nothing.
    ''' </summary>
    Public LastTileinfoState As List(Of ULong)()
    ''' <summary>
    ''' While this is True, NotifyTileChange, NotifyPlaneChange and ScanForLevelSetChanges return at
    ''' once, so changes being applied from the server are not queued again.
    ''' </summary>
    Public PerformingUpdateFromServer As Boolean
    ''' <summary>
    ''' LoadExtensions sets this, giving other classes a reach to the one loaded extension.
    ''' </summary>
    Public Shared Instance As AbiathRpcExtension

    ''' <summary>
    ''' Load failures are deliberately ignored.
    ''' </summary>
    Sub ExtensionLoadFail(ByVal Extension As IAbiatharExtension, ByVal Problem As Exception) Implements IAbiatharExtensionServer.ExtensionLoadFail
        'Doesn't matter if we crash on load
    End Sub

    ''' <summary>
    ''' The extension server returns itself as its only extension and records itself in Instance at
    ''' the same moment.
    ''' </summary>
    Function LoadExtensions() As List(Of IAbiatharExtension) Implements IAbiatharExtensionServer.LoadExtensions
        Instance = Me
        Return {CType(Me, IAbiatharExtension)}.ToList
    End Function

    Public ReadOnly Property Metadata As AbiatharExtensionMetadata Implements IAbiatharExtension.Metadata
        Get
            Return New AbiatharExtensionMetadata() With
                {.Author = "Norvara", .Version = "1.0", .Description = "Client-server level editing collaboration", _
                .LongDescription = "Connects to an AbiathRPC server to collaborate with other editors live. Use ""File | Connect AbiathRPC"" to begin.", .Name = "AbiathRPC", _
                .Measurements = AddressOf GetMeasurement, .Logo = My.Resources.group_link}
        End Get
    End Property

    ''' <summary>
    ''' Answers host measurement queries by name. Unknown names give Nothing.
    ''' </summary>
    Private Function GetMeasurement(ByVal Name As String) As Object
        Select Case Name
            Case "AbiathRPC"
                Return "1.0"
            Case "RpcConnected"
                Return RpcConnected
            Case Else
                Return Nothing
        End Select
    End Function

    <AbiatharEventBus()>
    Sub ExtensionsReady(ByVal EventData As AbiatharExtensionsLoadedEvent)
        Dim Creator As New AbiathRpcStateCreator(EventData.State)
        State = Creator.CreateStateWrapper
        Main.WireupStateWrapper = State
    End Sub

    <AbiatharEventBus()>
    Sub AddMenuItems(ByVal EventData As AbiatharSetupMenuStripEvent)
        ' Every later UI call goes through this form reference, so this event has to run before a
        ' connection can be made.
        AbiatharForm = EventData.MenuStrip.FindForm
        Dim FileMenu = DirectCast(EventData.MenuStrip.Items(0), ToolStripMenuItem)
        Dim ConnectItem = New ToolStripMenuItem("Connect AbiathRPC", My.Resources.connect, AddressOf ConnectClicked)
        ' Index 2 makes the connect item the third entry of the first menu on the strip, which is
        ' treated as the File menu.
        FileMenu.DropDownItems.Insert(2, ConnectItem)

        ' The RPC menu is hidden until SetConnected shows it, and CloseConnection hides it again.
        RpcMenuRoot = New ToolStripMenuItem("RPC") With {.Visible = False}
        EventData.MenuStrip.Items.Add(RpcMenuRoot)

        Dim ChangePassItem = New ToolStripMenuItem("Change Password", My.Resources.key_add, AddressOf ChangePassClicked)
        RpcMenuRoot.DropDownItems.Add(ChangePassItem)
        Dim ExportLocalItem = New ToolStripMenuItem("Download", My.Resources.package_green, AddressOf ExportLocalClicked)
        RpcMenuRoot.DropDownItems.Add(ExportLocalItem)
        Dim AdministerUsersItem = New ToolStripMenuItem("Administration Tools", My.Resources.lock_edit, AddressOf AdministerUsersClicked)
        RpcMenuRoot.DropDownItems.Add(AdministerUsersItem)

        ' Closing the file also ends the session. CloseConnection returns at once when not
        ' connected.
        Dim CloseFileItem = FileMenu.DropDownItems.Find("CloseToolStripMenuItem", False)(0)
        AddHandler CloseFileItem.Click, Sub(Sender As Object, E As EventArgs)
                                            CloseConnection()
                                        End Sub

        ' The item is searched for recursively under every top-level menu, and First throws if
        ' none is named DeleteToolStripMenuItem. After a delete, the rescan sends the removal to
        ' the server.
        Dim DeleteLevelItem = AbiatharForm.MainMenuStrip.Items.OfType(Of ToolStripMenuItem).SelectMany(Function(m) m.DropDownItems.Find("DeleteToolStripMenuItem", True)).First
        AddHandler DeleteLevelItem.Click, Sub(Sender As Object, E As EventArgs) ScanForLevelSetChanges()

        ' The label is not public, so Reflect reads it. Its text changes are routed to
        ' LevelLabelChanged.
        Dim LevelNameLabel = Reflect.ForceGetProperty(Of ToolStripStatusLabel)(AbiatharForm, "LabelLevelName")
        AddHandler LevelNameLabel.TextChanged, Sub(Sender As Object, E As EventArgs) LevelLabelChanged()
    End Sub

    <AbiatharEventBus()>
    Sub AddLevelPlanes(ByVal EventData As AbiatharLevelViewStateInitializeEvent)
        ' A WatchdogRenderPlane is added for each of planes 0, 1 and 2 of every new level view.
        For I As Byte = 0 To 2 'Maybe support more planes some day
            EventData.Planes.Add(New WatchdogRenderPlane(I))
        Next
        ' A level view is initialized for newly shown levels, so each one triggers a check for
        ' locally added or deleted levels.
        ScanForLevelSetChanges()
    End Sub

    <AbiatharEventBus()>
    Sub AbiatharClosing(ByVal EventData As AbiatharClosingEvent)
        ' The host's ChangesMade flag is reset as the editor closes, whether or not a session is
        ' open.
        Main.ChangesMade = False
    End Sub

#Region "Menu Item Handlers"

    Private Sub ConnectClicked(ByVal Sender As Object, ByVal E As EventArgs)
        ConSettingsDialog.VeriMapsCert = Main.VeriMapsCert
        If ConSettingsDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' An unchecked CheckPassword means VeriMaps sign-in. The port's decimal value is
            ' narrowed to Integer on the call.
            TryConnect(ConSettingsDialog.TextServerAddress.Text, ConSettingsDialog.NumPort.Value, Not ConSettingsDialog.CheckPassword.Checked, _
                       ConSettingsDialog.TextUsername.Text, ConSettingsDialog.TextPassword.Text)
        End If
    End Sub

    Private Sub ChangePassClicked(ByVal Sender As Object, ByVal E As EventArgs)
        ' Result values other than the three handled below produce no message.
        ChPassDialog.ConfigureDialog(False)
        If ChPassDialog.ShowDialog() = DialogResult.OK Then
            Dim Result = Server.ChangePassword(ChPassDialog.TextOldPass.Text, ChPassDialog.TextNewPass.Text)
            Select Case Result
                Case PasswordChangeStatus.Success
                    MsgBox("Password changed successfully.", MsgBoxStyle.Information)
                Case PasswordChangeStatus.NoPasswordAllowed
                    MsgBox("This account does not have a password.", MsgBoxStyle.Exclamation)
                Case PasswordChangeStatus.IncorrectPassword
                    MsgBox("The original password was incorrect.", MsgBoxStyle.Exclamation)
            End Select
        End If
    End Sub

    Private Sub ExportLocalClicked(ByVal Sender As Object, ByVal E As EventArgs)
        ' Tileinfo export is offered only when the server supplied tileinfo at connect time.
        Dim IncludeTileinfo = LastTileinfoState IsNot Nothing
        SaveLocalDialog.LabelTileinfo.Visible = IncludeTileinfo
        SaveLocalDialog.TextTileinfo.Visible = IncludeTileinfo
        If SaveLocalDialog.ShowDialog = DialogResult.OK Then
            Try
                Dim MapsFilePath = IO.Path.Combine(SaveLocalDialog.TextFolder.Text, SaveLocalDialog.TextGamemaps.Text)
                Dim HeadFilePath = IO.Path.Combine(SaveLocalDialog.TextFolder.Text, SaveLocalDialog.TextMaphead.Text)
                ' The current level dictionary is wrapped in a fresh GalaxyLevels for writing. A
                ' failure while writing the maps, the header or the tileinfo falls into the Catch
                ' below and is shown with its message.
                Dim LevelSet = New GalaxyLevels() With {.Levels = Main.Levels.Levels}
                LevelSet.ToFiles(MapsFilePath, HeadFilePath, True, True)
                If IncludeTileinfo Then
                    Dim TileFilePath = IO.Path.Combine(SaveLocalDialog.TextFolder.Text, SaveLocalDialog.TextTileinfo.Text)
                    Main.TileInfo.ToFile(TileFilePath)
                End If
                MsgBox("The remote levels were saved successfully.", MsgBoxStyle.Information)
            Catch Ex As Exception
                MsgBox("Could not save the levels: " & Ex.Message, MsgBoxStyle.Exclamation)
            End Try
        End If
    End Sub

    Private Sub AdministerUsersClicked(ByVal Sender As Object, ByVal E As EventArgs)
        ' The access level result is used as a Boolean. False blocks the administration dialog.
        Dim IsAdmin = Server.GetAccessLevel
        If Not IsAdmin Then
            MsgBox("Only server administrators can use the administration tools.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        AdminToolsDialog.ShowDialog()
    End Sub

#End Region

#Region "Connection Management"

    ''' <summary>
    ''' The steps run in order: build the channel, sign on, authenticate, check the version, then
    ''' SetConnected. Server is assigned only after SetConnected returns, so an early exit leaves it
    ''' unchanged.
    ''' </summary>
    Private Sub TryConnect(ByVal Address As String, ByVal Port As Integer, ByVal VeriMaps As Boolean, ByVal Username As String, ByVal Password As String)
        If VeriMaps Then
            ' With VeriMaps the typed username is ignored. The certificate name is used instead
            ' and later stored in MyUsername.
            Username = Main.VeriMapsCert.Name
        End If
        ' Messages may reach 1 GiB (1024*1024*1024) and arrays 12 MiB (12,582,912 elements),
        ' leaving room for whole level sets and tileset bitmaps in single replies.
        Dim Binding As New ServiceModel.NetTcpBinding() With {.MaxReceivedMessageSize = 1024 * 1024 * 1024}
        Binding.Security.Mode = SecurityMode.None
        Binding.MaxBufferSize = Integer.MaxValue
        Binding.MaxBufferPoolSize = Integer.MaxValue
        Binding.ReaderQuotas.MaxArrayLength = 12 * 1024 * 1024
        Binding.ReaderQuotas.MaxStringContentLength = Integer.MaxValue
        Binding.ReaderQuotas.MaxBytesPerRead = Integer.MaxValue
        ' The guards skip these settings when the binding has no reliable session. Ordered
        ' delivery keeps calls in the order they were sent.
        If Binding.ReliableSession IsNot Nothing Then Binding.ReliableSession.Enabled = True
        If Binding.ReliableSession IsNot Nothing Then Binding.ReliableSession.Ordered = True
        Dim ServerEndpoint As New EndpointAddress("net.tcp://" & Address & ":" & Port & "/AbiathRPC")
        ' A duplex factory lets the server call back into the client. The callback object is the
        ' new RpcClient held by the InstanceContext.
        Dim ServmanNet As New DuplexChannelFactory(Of IAbiathRpcServer)(GetType(RpcClient), Binding, ServerEndpoint)
        Dim ClientContext As New InstanceContext(New RpcClient())

        Dim NewServer As IAbiathRpcServer

        Try
            NewServer = ServmanNet.CreateChannel(ClientContext)
            Dim AuthOptions = NewServer.SignOn(Username)
            ' A null reply to SignOn means the server refused this user, and the channel is
            ' aborted before any credentials are sent.
            If AuthOptions Is Nothing Then
                ServmanNet.Abort()
                MsgBox("Permission to connect is denied.", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            ' If the user chose a password but the server does not allow password sign-in, the
            ' client aborts rather than sending the password.
            If Not VeriMaps And Not AuthOptions.PasswordAuthAllowed Then
                ServmanNet.Abort()
                MsgBox("The server did not offer password authentication.", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            ' NoAuthNeeded is tested first, so it takes precedence over both VeriMaps and the
            ' password. An empty password is sent as a formality.
            If AuthOptions.NoAuthNeeded Then
                'Don't bother authenticating
                NewServer.AuthenticatePassword("")
            ElseIf VeriMaps Then
                'VeriMaps authentication
                Dim RandomBytes = Guid.NewGuid().ToByteArray()
                ' The server's challenge is joined with 16 fresh Guid bytes and hashed with
                ' SHA-256, so a challenge of n bytes gives n+16 bytes in and 32 bytes out. The
                ' random bytes travel with the signature so the server can rebuild the same input.
                Dim HashableBytes() As Byte
                Dim SignatureBytes() As Byte
                Using Hash = SHA256.Create
                    HashableBytes = Hash.ComputeHash(AuthOptions.CryptoChallenge.Concat(RandomBytes).ToArray)
                End Using
                Using RSA As New RSACryptoServiceProvider
                    RSA.ImportParameters(Main.VeriMapsCert.RSA)
                    ' This formatter signs an already-computed hash with PKCS#1 v1.5, which is why
                    ' the digest is made separately above. SetHashAlgorithm must name the same
                    ' algorithm that produced it.
                    Dim Signature = New RSAPKCS1SignatureFormatter(RSA)
                    Signature.SetHashAlgorithm("SHA256")
                    SignatureBytes = Signature.CreateSignature(HashableBytes)
                End Using
                If Not NewServer.AuthenticateVeriMaps(RandomBytes, SignatureBytes) Then
                    ServmanNet.Abort()
                    MsgBox("The server could not validate the VeriMaps signature.", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
            Else
                'Password authentication
                If Not NewServer.AuthenticatePassword(Password) Then
                    ServmanNet.Abort()
                    MsgBox("Password incorrect.", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
            End If
        Catch Ex As Exception
            ServmanNet.Abort()
            MsgBox("The AbiathRPC server is unavailable.", MsgBoxStyle.Exclamation)
            Exit Sub
        End Try

        ' MyUsername is set before the version check, so it keeps this name even if the user then
        ' declines a version mismatch.
        MyUsername = Username

        Try
            ' The client sends its own version and receives the server's. Declining the mismatch
            ' prompt aborts the factory before any editor state is touched.
            Dim VersionCheck = NewServer.GetServerVersion(AbiathRpcVersion.Current)
            If VersionCheck <> AbiathRpcVersion.Current Then
                If MsgBox("The server version (" & VersionCheck & ") is different than the client version (1.0)!" &
                          "This mismatch may cause undesirable behavior. Connect anyway?", MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.Critical) _
                    <> MsgBoxResult.Yes Then
                    ServmanNet.Abort()
                    Exit Sub
                End If
            End If
            ' SetConnected works from NewServer directly, since Server is still unset at this
            ' point. Errors while downloading land in the Catch below.
            SetConnected(NewServer, Address)
            Server = NewServer
        Catch Ex As Exception
            MsgBox("Failed to open the remote level set.", MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' The editor's open files are replaced with server data. A deps config is built in memory,
    ''' tilesets and tileinfo are downloaded, render caches are reset, the levels are loaded and the
    ''' level-ID maps are rebuilt. The queues are recreated first so edits start from empty.
    ''' </summary>
    Private Sub SetConnected(ByVal NewServer As IAbiathRpcServer, ByVal ServerName As String)
        RpcConnected = True
        PendingTileChanges = New List(Of Tuple(Of Byte, ChangedTileInformation))
        PendingPlaneUpdates = New List(Of Tuple(Of Byte, Byte))

        'Load tileinfo and tileset manually
        Dim NewTileinfo As New AbiatharDependencyFile
        NewTileinfo.Config = New Dictionary(Of String, FleexConfig)
        Dim TilesetConfig As New AbiatharFileConfig
        ' These fixed defaults describe the remote files, and the adeps fragment loaded below can
        ' add to them. MapSource is an enum field set to 1 through reflection.
        TilesetConfig.DefaultSet = "K4"
        TilesetConfig.MapFiles = New AbiatharFileConfig.MapFileConfig
        TilesetConfig.MapType = "Carmack"
        TilesetConfig.CreationInfo = New AbiatharFileConfig.DepsFileCreationInfo
        Reflect.ForceSetEnumField(TilesetConfig.CreationInfo, "MapSource", 1)
        TilesetConfig.TileInfoLoader = New AbiatharFileConfig.TileinfoUsageConfig
        TilesetConfig.ModifySignature = True
        TilesetConfig.InfoplaneTileCount = 90

        Dim NewTileinfoInfo = NewServer.DownloadTileinfo
        Dim NewTilesetBytes = NewServer.DownloadTilesets

        ' Element 0 of the download is the unmasked background tileset, and element 1 is the
        ' masked foreground tileset.
        Dim NewUnmaskedTileset = BitmapFromBytes(NewTilesetBytes(0))
        Dim NewMaskedTileset = BitmapFromBytes(NewTilesetBytes(1))

        ' Without tileinfo, tile counts come from bitmap area divided by 256, one 16×16 tile each.
        ' A 256×512 bitmap gives 131072/256 = 512 tiles. Any fraction is rounded by CInt below.
        Dim BackTileCount As Double = If(NewTileinfoInfo Is Nothing, (NewUnmaskedTileset.Width * NewUnmaskedTileset.Height) / 256, NewTileinfoInfo.BackTiles)
        Dim ForeTileCount As Double = If(NewTileinfoInfo Is Nothing, (NewMaskedTileset.Width * NewMaskedTileset.Height) / 256, NewTileinfoInfo.ForeTiles)
        ' Foreground tiles start one entry after the background tile start.
        TilesetConfig.EgaSettings = New AbiatharFileConfig.GraphSettings() With {.EgaHeadEntryLength = 3, .BackTileStart = 1, .BackTileCount = CInt(BackTileCount),
            .ForeTileStart = .BackTileStart + 1, .ForeTileCount = CInt(ForeTileCount)}

        Dim AdepsTileset = NewServer.DownloadAdepsFragment
        ' The fragment text is written into a MemoryStream, flushed, and rewound to position 0 so
        ' the reader sharing the stream sees it from the start. TilesetConfig.Load then reads it
        ' over the defaults set above.
        If AdepsTileset <> "" Then
            Using NewFile As New IO.MemoryStream
                Using Writer As New IO.StreamWriter(NewFile)
                    Using Reader As New IO.StreamReader(NewFile)
                        Writer.Write(AdepsTileset)
                        Writer.Flush()
                        NewFile.Position = 0
                        TilesetConfig.Load(Reader)
                    End Using
                End Using
            End Using
        End If

        NewTileinfo.Config.Add("Core", TilesetConfig)

        ' The assembled config is given to the host as its open dependency file before the caches
        ' tied to the old tiles are cleared.
        AbiatharForm.OpenDepsFile(NewTileinfo, "")

        ' Cached tile images, level views and property overlays from the previous tileset are
        ' discarded so nothing is drawn with stale graphics.
        For Each Item In Main.TileCache
            Item.Clear()
        Next
        Main.LevelViewStates.Clear()
        PropertyRenderPlane.ClearOverlayCache()
        PropertyRenderPlane.ClearTileOverlayCache()

        If NewTileinfoInfo IsNot Nothing Then
            ' The tileinfo is parsed with the computed counts. A snapshot of each tile property is
            ' then taken through State. The loops run 1..N and read index I-1, so N tiles fill
            ' indexes 0..N-1.
            TilesetConfig.TileInfoLoader.UseTileinfo = True
            Using TileinfoStream As New IO.MemoryStream(NewTileinfoInfo.TliData)
                Main.TileInfo = GalaxyTiles.FromFile(TileinfoStream, CUShort(BackTileCount), CUShort(ForeTileCount))
            End Using
            LastTileinfoState = {New List(Of ULong), New List(Of ULong)}
            For I As Double = 1 To BackTileCount
                LastTileinfoState(0).Add(State.TileinfoAccessor.BackgroundTileProp(CUShort(I - 1)))
            Next
            For I As Double = 1 To ForeTileCount
                LastTileinfoState(1).Add(State.TileinfoAccessor.ForegroundTileProp(CUShort(I - 1)))
            Next
        End If

        Dim GraphicsWrapper As New BitmapGraphics() With
            {.UnmaskedBmp = NewUnmaskedTileset, .MaskedBmp = NewMaskedTileset}
        Main.Graphics = New AbiatharGraphics() With {.MainGraphics = GraphicsWrapper}

        ' Levels arrive as a dictionary and are wrapped in a proxy. The first key becomes the
        ' current level, and First throws if the server sent no levels.
        Dim NewLevels = NewServer.DownloadAllLevels
        Main.Levels = New AbiathRpcLevelsProxy(NewLevels)
        AbiatharForm.UpdateLevelsList()
        AbiatharForm.UpdateLevelLabel()
        AbiatharForm.SetCurLevel(Main.Levels.Levels.First.Key)
        AbiatharForm.Repaint(False, True, False)

        AbiatharForm.Text = "Abiathar - AbiathRPC: " & ServerName
        RpcMenuRoot.Visible = True
        ' The menu-disabling pass runs here and again on every level label change.
        DisableUnusableMenus()

        ' Keys are narrowed with CByte, so local level numbers must fit 0..255. A repeated server
        ' ID would make Add throw.
        ServerIdsByLocalId = New Dictionary(Of Byte, Byte())
        LocalIdsByServerId = New Dictionary(Of Guid, Byte)
        For Each Pair In NewLevels
            ServerIdsByLocalId.Add(CByte(Pair.Key), Pair.Value.UniqueID)
            LocalIdsByServerId.Add(New Guid(Pair.Value.UniqueID), CByte(Pair.Key))
        Next
        ' LevelSwaps starts empty for each connection.
        LevelSwaps = New Dictionary(Of TaggedGalaxyLevel, GalaxyLevel)
    End Sub

    ''' <summary>
    ''' A label change with Main.Levels set to Nothing means the file was closed, so the session is
    ''' ended too.
    ''' </summary>
    Private Sub LevelLabelChanged()
        If RpcConnected Then
            DisableUnusableMenus()
            If Main.Levels Is Nothing Then
                CloseConnection()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each name gets the suffix "ToolStripMenuItem" and is searched recursively under every
    ''' top-level menu. First throws if any listed item is missing.
    ''' </summary>
    Private Sub DisableUnusableMenus()
        For Each Name In {"Save", "Reload", "Reconfig", "TimeMachine", "InfoplaneOverride", "ColorMappings", "AudioFiles", "SongMappings",
                          "Patches", "VeriMapsSignature", "HighSpeedMode", "WritePatches", "Undo", "Redo"}
            AbiatharForm.MainMenuStrip.Items.OfType(Of ToolStripMenuItem).SelectMany(Function(m) m.DropDownItems.Find(Name & "ToolStripMenuItem", True)).First.Enabled = False
        Next
    End Sub

    ''' <summary>
    ''' Errors from SignOff or Close are swallowed so the local state below is reset either way. The
    ''' pending queues are left as they are, and SetConnected replaces them on the next connection.
    ''' </summary>
    Private Sub CloseConnection()
        If Not RpcConnected Then Exit Sub
        Try
            Server.SignOff()
            CType(Server, ICommunicationObject).Close()
        Catch Ex As Exception
        End Try
        ServerIdsByLocalId = Nothing
        LocalIdsByServerId = Nothing
        LevelSwaps = Nothing
        LastTileinfoState = Nothing
        RpcMenuRoot.Visible = False
        Server = Nothing
        RpcConnected = False
    End Sub

    Private Function BitmapFromBytes(ByVal Bytes() As Byte) As Bitmap
        Dim Stream As New IO.MemoryStream(Bytes) 'Left open: the bitmap reads from it for as long as it lives
        Return Bitmap.FromStream(Stream)
    End Function

#End Region

#Region "Change Flagging"

    ''' <summary>
    ''' A tile edit is dropped when its whole plane is already queued, because the plane upload
    ''' carries it. Otherwise any earlier entry at the same spot is replaced and the new one is
    ''' moved to the end. For example, 5→7 then 7→9 leaves a single entry with OldTile 7 and NewTile
    ''' 9.
    ''' </summary>
    Public Sub NotifyTileChange(ByVal Level As Byte, ByVal Plane As Byte, ByVal X As UShort,
                                ByVal Y As UShort, ByVal OldTile As UShort, ByVal NewTile As UShort)
        If PerformingUpdateFromServer Or Not RpcConnected Then Exit Sub
        If PendingPlaneUpdates.Any(Function(t) t.Item1 = Level And t.Item2 = Plane) Then Exit Sub
        Dim ExistingEntry = PendingTileChanges.FirstOrDefault(Function(t) t.Item1 = Level And t.Item2.Plane = Plane And t.Item2.X = X And t.Item2.Y = Y)
        If ExistingEntry IsNot Nothing Then
            PendingTileChanges.Remove(ExistingEntry)
        End If
        PendingTileChanges.Add(Tuple.Create(Level, New ChangedTileInformation() With
                           {.Plane = Plane, .X = X, .Y = Y, .OldTile = OldTile, .NewTile = NewTile}))
    End Sub

    ''' <summary>
    ''' Queuing a whole plane removes that plane's tile entries, since the full upload makes them
    ''' redundant. ToList takes a copy first because removing from the list while enumerating Where
    ''' over it would throw.
    ''' </summary>
    Public Sub NotifyPlaneChange(ByVal Level As Byte, ByVal Plane As Byte)
        If PerformingUpdateFromServer Or Not RpcConnected Then Exit Sub
        If PendingPlaneUpdates.Any(Function(t) t.Item1 = Level And t.Item2 = Plane) Then Exit Sub
        PendingPlaneUpdates.Add(Tuple.Create(Level, Plane))
        For Each FoundEntry In PendingTileChanges.Where(Function(t) t.Item1 = Level And t.Item2.Plane = Plane).ToList
            PendingTileChanges.Remove(FoundEntry)
        Next
    End Sub

    ''' <summary>
    ''' Tile batches are sent one UpdateTiles call per level, then whole planes one UpdatePlanes
    ''' call per level. Plane arrays are read from the level at submit time, so a 64×32 level sends
    ''' 2048 values per plane. A level missing from ServerIdsByLocalId throws, and then neither
    ''' queue is cleared.
    ''' </summary>
    Public Sub SubmitUpdates()
        For Each Level In PendingTileChanges.GroupBy(Function(t) t.Item1)
            Server.UpdateTiles(ServerIdsByLocalId(Level.Key), Level.Select(Function(t) t.Item2).ToList)
        Next
        For Each Level In PendingPlaneUpdates.GroupBy(Function(t) t.Item1)
            ' Plane numbers are unique per level because NotifyPlaneChange deduplicates, so
            ' ToDictionary cannot hit a duplicate key.
            Server.UpdatePlanes(ServerIdsByLocalId(Level.Key), Level.ToDictionary(Function(t) t.Item2,
                            Function(PlaneTuple)
                                Dim TheLevel = Main.Levels.Levels(PlaneTuple.Item1)
                                Dim NewPlane(0 To TheLevel.Width * TheLevel.Height - 1) As UShort
                                Bindings.Conversion.CopyPlaneFromGalaxyLevel(TheLevel, PlaneTuple.Item2, NewPlane, 0)
                                Return NewPlane
                            End Function))
        Next
        PendingTileChanges.Clear()
        PendingPlaneUpdates.Clear()
    End Sub

#End Region

#Region "Level Change Handling"

    ''' <summary>
    ''' The wrapper's inner GalaxyLevel is read through reflection. A level matches either by
    ''' reference or through LevelSwaps when its entry was replaced by a tagged wrapper. First
    ''' throws when nothing matches.
    ''' </summary>
    Public Function FindLevelID(ByVal Level As IAbiatharLevelWrapper) As Byte
        Dim Raw = Reflect.ForceGetProperty(Of GalaxyLevel)(Level, "GalaxyLevel")
        Return Main.Levels.Levels.First(Function(kv) kv.Value Is Raw Or (LevelSwaps IsNot Nothing AndAlso LevelSwaps.ContainsKey(DirectCast(kv.Value, TaggedGalaxyLevel)) AndAlso LevelSwaps(DirectCast(kv.Value, TaggedGalaxyLevel)) Is Raw)).Key
    End Function

    Public Sub ScanForLevelSetChanges()
        ' Deleted levels are mapped IDs that are no longer in Main.Levels. Added levels are any
        ' entries that are not yet a TaggedGalaxyLevel. Both lists are materialized with ToList
        ' before the loops change the dictionaries.
        If PerformingUpdateFromServer Or ServerIdsByLocalId Is Nothing Or Not RpcConnected Then Exit Sub

        Dim DeletedLevels = (From kv In ServerIdsByLocalId
                             Where Not Main.Levels.Levels.ContainsKey(kv.Key)).ToList
        Dim AddedLevels = (From kv In Main.Levels.Levels
                           Where TypeOf kv.Value IsNot TaggedGalaxyLevel).ToList

        ' The stored server ID is sent to the server and removed from both maps.
        For Each DeletedLevel In DeletedLevels
            Server.DeleteLevel(DeletedLevel.Value)
            ServerIdsByLocalId.Remove(DeletedLevel.Key)
            LocalIdsByServerId.Remove(New Guid(DeletedLevel.Value))
        Next

        ' The server returns an ID for each new level. The entry is then swapped for a wrapper
        ' tagged with that Guid, so later scans no longer count it as new. LevelSwaps remembers
        ' the original object for FindLevelID.
        For Each AddedLevel In AddedLevels
            Dim NewId = Server.CreateLevel(AddedLevel.Key, Bindings.Conversion.LevelInfoFromRealLevel(AddedLevel.Value))
            ServerIdsByLocalId(AddedLevel.Key) = NewId
            Dim ServerGuid = New Guid(NewId)
            LocalIdsByServerId(ServerGuid) = AddedLevel.Key
            Dim NewObj = New TaggedGalaxyLevel(AddedLevel.Value) With {.Tag = ServerGuid}
            LevelSwaps.Add(NewObj, AddedLevel.Value)
            Main.Levels.Levels(AddedLevel.Key) = NewObj
        Next
        ' If the current level's object was just replaced, it is reselected so the view shows the
        ' tagged wrapper.
        If AddedLevels.Any(Function(kv) kv.Key = Main.CurLevelID) Then
            AbiatharForm.SetCurLevel(Main.CurLevelID)
        End If

        ' Undo history and the changed flag are reset after every completed scan, even when
        ' nothing was added or deleted.
        Main.UndoStack.Clear()
        Main.ChangesMade = False
    End Sub

#End Region

    ''' <summary>
    ''' The stored snapshot is compared with the live property of each tile. A difference sends that
    ''' tile's full tileinfo entry and updates the snapshot, so unchanged tiles cost no calls. Only
    ''' indexes within the snapshot's length are checked.
    ''' </summary>
    Public Sub SearchAndSubmitTileinfoChanges()
        If LastTileinfoState Is Nothing Then Exit Sub

        For I As Integer = 0 To LastTileinfoState(0).Count - 1
            Dim Read = State.TileinfoAccessor.BackgroundTileProp(CUShort(I))
            If LastTileinfoState(0)(I) <> Read Then
                Server.UpdateTileinfo(CUShort(I), Bindings.Conversion.BytesFromTileinfoEntry(Main.TileInfo.BackTiles(I)))
                LastTileinfoState(0)(I) = Read
            End If
        Next

        For I As Integer = 0 To LastTileinfoState(1).Count - 1
            Dim Read = State.TileinfoAccessor.ForegroundTileProp(CUShort(I))
            If LastTileinfoState(1)(I) <> Read Then
                Server.UpdateTileinfo(CUShort(I), Bindings.Conversion.BytesFromTileinfoEntry(Main.TileInfo.ForeTiles(I)))
                LastTileinfoState(1)(I) = Read
            End If
        Next
    End Sub

End Class
