Imports System.IO
Imports System.ServiceModel
Imports AbiathRPC.Bindings
Imports FMod
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Holds the server process's shared state. Main fills it in before opening the service host. After
''' that, SaveLevels and Every10Minutes read it again from the timer thread.
''' </summary>
Module Server
    ''' <summary>
    ''' Loaded from abiathrpc.aconf at startup and written back to the same file at shutdown, so the
    ''' password hashing done in Main is kept for later runs.
    ''' </summary>
    Public Config As New ArpcServerConfig
    ''' <summary>
    ''' Maps each level number to its converted LevelInformation. SaveLevels turns this dictionary
    ''' back into the map files.
    ''' </summary>
    Public LevelInfo As New Dictionary(Of Integer, LevelInformation)
    ''' <summary>
    ''' Maps a Guid made new on every start to its level number. The same Guid's bytes go into the
    ''' level's UniqueID, so level IDs differ from one run to the next.
    ''' </summary>
    Public LevelPositions As New Dictionary(Of Guid, Integer)


    Public BackTileBytes As Byte()
    Public ForeTileBytes As Byte()
    ''' <summary>
    ''' Stays Nothing when no tileinfo file is configured; SaveLevels checks for that before
    ''' writing.
    ''' </summary>
    Public TileProperties As GalaxyTiles
    ''' <summary>
    ''' Nothing unless Config.ClientAdeps names a file.
    ''' </summary>
    Public ClientConfigOverride As String
    ''' <summary>
    ''' SaveLevels clears this flag. SaveLevelsIfNeeded reads it before taking any lock.
    ''' </summary>
    Public LevelsChanged As Boolean

#Region "Levels Locks"
    ''' <summary>
    ''' LevelsLock serializes level saving. ClientsLock guards ServerInstances.
    ''' </summary>
    Public LevelsLock As New Object
    Public ClientsLock As New Object
#End Region

    <STAThread>
    Public Sub Main()
        ' Load configuration
        Config.Load("abiathrpc.aconf")

        ' Prepare un-hashed passwords
        For Each User In Config.AllowedUsers
            ' Only non-empty passwords that are not yet hashed get hashed. Setting the flag means
            ' the shutdown Save writes the hash, and later runs don't hash it a second time. For
            ' example, "abc" becomes the base64 of a 64-byte SHA-512 digest, which is 88
            ' characters.
            If User.Password <> "" And User.PasswordIsHashed = False Then
                User.PasswordIsHashed = True
                User.Password = HashPassword(User.Password)
            End If
        Next

        LogLine("Configuration prepared.")

        ' ReadAllBytes throws if a tileset file is missing, which ends startup before the host
        ' opens.
        BackTileBytes = File.ReadAllBytes(Config.BackTiles)
        ForeTileBytes = File.ReadAllBytes(Config.ForeTiles)

        LogLine("Tilesets loaded.")

        Dim Levels = GalaxyLevels.FromFiles(Config.GameMaps, Config.MapHead, Nothing, True)
        For Each Level In Levels.Levels
            Dim converted = Conversion.LevelInfoFromRealLevel(Level.Value)
            ' A new Guid is made for each level, so LevelPositions and UniqueID agree only within
            ' this run.
            Dim levelGuid = Guid.NewGuid
            converted.UniqueID = levelGuid.ToByteArray
            LevelPositions.Add(levelGuid, Level.Key)
            LevelInfo.Add(Level.Key, converted)
        Next

        ' Client version of ADEPS modifications
        If Config.ClientAdeps <> "" Then
            ClientConfigOverride = File.ReadAllText(Config.ClientAdeps)
        End If

        LogLine("Levels loaded.")

        ' Tileinfo
        If Config.TileInfo IsNot Nothing AndAlso Config.TileInfo.TileinfoFile <> "" Then
            TileProperties = GalaxyTiles.FromFile(Config.TileInfo.TileinfoFile, Config.TileInfo.BackTileCount, Config.TileInfo.ForeTileCount)
            LogLine("Tileinfo loaded.")
        End If

        Dim tcpBinding As New NetTcpBinding
        tcpBinding.Name = "AbiathRPC"
        ' 2^30 bytes. Under WCF's buffered transfer, MaxBufferSize must equal
        ' MaxReceivedMessageSize or opening the host fails, so both are set to the same value.
        tcpBinding.MaxReceivedMessageSize = 1073741824
        tcpBinding.MaxBufferSize = 1073741824
        tcpBinding.MaxBufferPoolSize = Int32.MaxValue
        ' These reader quotas bound deserialization: arrays may hold up to 12582912 elements,
        ' while strings and bytes per read are limited only by Int32.MaxValue.
        tcpBinding.ReaderQuotas.MaxArrayLength = 12582912
        tcpBinding.ReaderQuotas.MaxStringContentLength = Int32.MaxValue
        tcpBinding.ReaderQuotas.MaxBytesPerRead = Int32.MaxValue
        ' Turns on a reliable session with in-order delivery on the TCP channel.
        If tcpBinding.ReliableSession IsNot Nothing Then tcpBinding.ReliableSession.Enabled = True
        If tcpBinding.ReliableSession IsNot Nothing Then tcpBinding.ReliableSession.Ordered = True
        ' Messages travel without WCF transport security or Windows authentication. Users are
        ' checked through CheckPassword instead.
        tcpBinding.Security.Mode = SecurityMode.None

        ' Full binding
        Dim fullBind As New EndpointAddress("net.tcp://" & Config.Binding & ":" & Config.Port & "/" & tcpBinding.Name)

        ' Set up hosts for given endpoint addresses of supplied bindings
        Dim serverHost As New ServiceHost(GetType(RpcServer), New Uri() {fullBind.Uri})

        ' Add new endpoints for the new behaviour
        serverHost.AddServiceEndpoint(GetType(IAbiathRpcServer), tcpBinding, fullBind.Uri.OriginalString)
        serverHost.Open()

        LogLine("Opened service host.")

        ' First fires after 600000 ms (ten minutes), then every ten minutes, on a thread-pool
        ' thread. Because of that it runs alongside service calls, which is why the locks exist.
        ' Keeping the timer in a field keeps it alive.
        SaveTimer = New System.Threading.Timer(Sub(s) Every10Minutes(), Nothing, 600000, 600000)

        ' The main thread polls every 100 ms, and any key press begins shutdown. The key is never
        ' read from the console.
        While Not Console.KeyAvailable
            Threading.Thread.Sleep(100)
        End While

        ' The config is saved before the levels are flushed, so hashed passwords persist even if
        ' the level save throws.
        Config.Save("abiathrpc.aconf")
        SaveLevelsIfNeeded()
    End Sub

    ''' <summary>
    ''' Pruned every ten minutes by Every10Minutes while ClientsLock is held.
    ''' </summary>
    Public ServerInstances As New List(Of RpcServer)
    Public SaveTimer As System.Threading.Timer

    Public Sub LogLine(Text As String)
        Console.WriteLine(Now.ToString & ": " & Text)
    End Sub

    ''' <summary>
    ''' Rewrites the game maps and map head from the whole of LevelInfo; the caller is expected to
    ''' hold LevelsLock. LevelsChanged is cleared only after writing succeeds, so if ToFiles throws,
    ''' the next tick tries again.
    ''' </summary>
    Public Sub SaveLevels()
        Dim l As New GalaxyLevels
        l.Levels = Conversion.GalaxyLevelsFromLevelInfo(LevelInfo)
        l.ToFiles(Config.GameMaps, Config.MapHead, True, True)
        If TileProperties IsNot Nothing Then
            TileProperties.ToFile(Config.TileInfo.TileinfoFile)
        End If
        LevelsChanged = False
        LogLine("Levels saved")
    End Sub

    ''' <summary>
    ''' The flag is checked before the lock is taken. A change flagged after this check waits for
    ''' the next tick or for shutdown.
    ''' </summary>
    Public Sub SaveLevelsIfNeeded()
        If LevelsChanged Then
            SyncLock (LevelsLock)
                SaveLevels()
            End SyncLock
        End If
    End Sub

    Public Sub Every10Minutes()
        SaveLevelsIfNeeded()

        SyncLock (ClientsLock)
            Dim InitialCount = ServerInstances.Count
            ' Drops servers whose client channel is Faulted or Closed. On Mono, detected through
            ' the Mono.Runtime type, it checks the service context's state instead. Elsewhere it
            ' pings the client and drops it if the ping throws. Pings run while ClientsLock is
            ' held, so a slow client delays other users of the lock.
            ServerInstances.RemoveAll(Function(serv)
                                          Dim comm = DirectCast(serv.Client, ICommunicationObject)
                                          If comm.State = CommunicationState.Faulted Or comm.State = CommunicationState.Closed Then
                                              Return True
                                          ElseIf Type.GetType("Mono.Runtime") IsNot Nothing Then
                                              Return serv.Context.State = CommunicationState.Faulted Or serv.Context.State = CommunicationState.Closed
                                          Else
                                              Try
                                                  serv.Client.Ping()
                                                  Return False
                                              Catch ex As Exception
                                                  Return True
                                              End Try
                                          End If
                                      End Function)
            Dim DeleteCount = (InitialCount - ServerInstances.Count)
            If DeleteCount > 0 Then
                LogLine("Removed " & DeleteCount & " closed connections")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The same password always gives the same base64 string, and CheckPassword relies on that.
    ''' </summary>
    Public Function HashPassword(Password As String) As String
        Using SHA512Provider As New SHA512CryptoServiceProvider
            Return Convert.ToBase64String(SHA512Provider.ComputeHash(Encoding.UTF8.GetBytes(Password)))
        End Using
    End Function

    ''' <summary>
    ''' Hashed records are compared by hashing the supplied password. Records still unhashed after
    ''' Main's startup loop have an empty stored password and are compared as plain text.
    ''' </summary>
    Public Function CheckPassword(Record As ArpcUserPrivileges, Password As String) As Boolean
        If Record.PasswordIsHashed Then
            Return (HashPassword(Password) = Record.Password)
        Else
            Return (Password = Record.Password)
        End If
    End Function

End Module
