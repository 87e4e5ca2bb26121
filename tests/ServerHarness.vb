''' <summary>
''' Runs the server program from its build output on a copy of the shipped data, on a free port,
''' under a pseudo-terminal so that a key press stops it as it would a user's console;
''' or runs Server.Main in this process (once a process), in that copy as current folder until disposed.
''' </summary>
Public Class ServerProcess
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "arpc-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Port As Integer
    Public ReadOnly Output As New Text.StringBuilder
    Public ReadOnly Sessions As New List(Of Session)
    Private ReadOnly Proc As Process
    ''' <summary>
    ''' Captured before an in-process run changes the current folder, so Dispose can restore it.
    ''' </summary>
    Private ReadOnly StartFolder As String = Environment.CurrentDirectory

    Sub New(Optional ConfigEdit As Func(Of String, String) = Nothing, Optional InProcess As Boolean = False)
        Directory.CreateDirectory(Folder)
        ' Copies everything in the test output folder, including the server program and its
        ' configuration file.
        For Each FileName In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            File.Copy(FileName, Path.Combine(Folder, Path.GetFileName(FileName)))
        Next
        Directory.CreateDirectory(Path.Combine(Folder, "verimaps"))
        File.Copy(KeyPath("veri.acert"), Path.Combine(Folder, "verimaps", "veri.acert"))
        ' Binding to port 0 lets the system pick a free port, which is read and released for the
        ' server to take.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Port = DirectCast(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
        ' Only the exact text "Port = 3150" is replaced; the optional edit then runs on the
        ' result.
        Dim Conf = File.ReadAllText(ConfigPath).Replace("Port = 3150", "Port = " & Port)
        File.WriteAllText(ConfigPath, If(ConfigEdit Is Nothing, Conf, ConfigEdit(Conf)))
        If InProcess Then
            Environment.CurrentDirectory = Folder
            ' The server runs on a background thread, and a non-null SaveTimer is taken as the
            ' sign that it has started. Proc stays Nothing, so PressKey is for child processes
            ' only.
            Call New Threading.Thread(Sub() Server.Main()) With {.IsBackground = True}.Start()
            WaitFor(Function() Server.SaveTimer IsNot Nothing, "the server to start")
            Return
        End If
        ' script runs the server under a pseudo-terminal (quiet, flushing, returning the child's
        ' exit code) with its typescript sent to /dev/null. This lets a key written to standard
        ' input reach the server as console input.
        Proc = New Process With {.StartInfo = New ProcessStartInfo("script", "-qfec ""mono AbiathRPCServer.exe"" /dev/null") With {
            .WorkingDirectory = Folder, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}}
        ' Lines arrive on another thread, so they are appended under the same lock that Text reads
        ' under.
        AddHandler Proc.OutputDataReceived, Sub(s, e)
                                                SyncLock Output
                                                    Output.AppendLine(e.Data)
                                                End SyncLock
                                            End Sub
        Proc.Start()
        Proc.BeginOutputReadLine()
        WaitFor(Function() Text.Contains("Opened service host."), "the server to start")
    End Sub

    Public ReadOnly Property ConfigPath As String
        Get
            Return Path.Combine(Folder, "abiathrpc.aconf")
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            SyncLock Output
                Return Output.ToString
            End SyncLock
        End Get
    End Property

    ''' <summary>Presses a key and waits for the server to save and exit.</summary>
    Public Sub PressKey()
        ' Any key does. q is sent and flushed, then up to 30 seconds are allowed for the save and
        ' exit.
        Proc.StandardInput.Write("q")
        Proc.StandardInput.Flush()
        Assert.True(Proc.WaitForExit(30000), "the server did not exit on a key press")
    End Sub

    Public Shared Function KeyPath(Name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "verimaps", Name)
    End Function

    ''' <summary>Signs on as the sample VeriMaps user, signing the challenge with the given key.</summary>
    Public Function ConnectVeriMaps(KeyFile As String, ByRef Accepted As Boolean) As Session
        ' Signs on without a password, then signs the server's challenge joined with a fresh GUID
        ' mixin: SHA-256 hash, PKCS #1 v1.5 signature, and the key read from its XML file.
        Dim S = Connect("veri")
        Dim Mixin = Guid.NewGuid.ToByteArray
        Using Rsa As New Security.Cryptography.RSACryptoServiceProvider, Sha = Security.Cryptography.SHA256.Create
            Rsa.FromXmlString(File.ReadAllText(KeyPath(KeyFile)))
            Dim Signer As New Security.Cryptography.RSAPKCS1SignatureFormatter(Rsa)
            Signer.SetHashAlgorithm("SHA256")
            Accepted = S.Server.AuthenticateVeriMaps(Mixin, Signer.CreateSignature(Sha.ComputeHash(S.Options.CryptoChallenge.Concat(Mixin).ToArray)))
        End Using
        Return S
    End Function

    Public Function Connect(Name As String, Optional Password As String = Nothing) As Session
        Dim S As New Session(Port)
        ' Recorded so that AbortSessions can sign it off and drop it.
        Sessions.Add(S)
        S.Options = S.Server.SignOn(Name)
        ' A password of Nothing skips password authentication; any other password must be
        ' accepted.
        If Password IsNot Nothing Then Assert.True(S.Server.AuthenticatePassword(Password))
        Return S
    End Function

    ''' <summary>Signs off and drops the sessions opened so far, since the server serves only so
    ''' many at once and relays to every signed-on one.</summary>
    Public Sub AbortSessions()
        For Each S In Sessions
            Try
                ' SignOff is skipped once the child process has exited, and a fault from it is
                ' ignored. The channel is aborted in every case.
                If Proc Is Nothing OrElse Not Proc.HasExited Then S.Server.SignOff()
            Catch ex As FaultException
            End Try
            DirectCast(S.Server, ICommunicationObject).Abort()
        Next
        Sessions.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        AbortSessions()
        If Proc IsNot Nothing AndAlso Not Proc.HasExited Then
            Proc.Kill()
            Proc.WaitForExit() 'A second Dispose must not kill it again before Mono sees it gone
        End If
        ' Set back before the copy is deleted, so this process is not left in a removed folder.
        Environment.CurrentDirectory = StartFolder
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Checks first, then polls every 50 ms for up to 30 seconds, throwing a TimeoutException that
    ''' names What.
    ''' </summary>
    Public Shared Sub WaitFor(Condition As Func(Of Boolean), What As String)
        Dim Watch = Stopwatch.StartNew
        While Not Condition()
            If Watch.ElapsedMilliseconds > 30000 Then Throw New TimeoutException("Waited in vain for " & What)
            Threading.Thread.Sleep(50)
        End While
    End Sub
End Class

''' <summary>A plain WCF client of the server that records every callback it gets.</summary>
<CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class Session
    Implements IAbiathRpcClient

    Public Server As IAbiathRpcServer
    Public Options As AuthenticationOptions
    ''' <summary>
    ''' Each entry is a callback name followed by its arguments. CallbackBehavior lets callbacks
    ''' arrive concurrently on WCF threads instead of the caller's synchronization context.
    ''' </summary>
    Public ReadOnly Calls As New Concurrent.ConcurrentQueue(Of Object())

    Sub New(Port As Integer)
        ' Size and array limits are raised above WCF's defaults so that large replies, such as the
        ' whole level set, fit.
        Dim Binding As New NetTcpBinding With {.MaxReceivedMessageSize = 1073741824}
        Binding.Security.Mode = SecurityMode.None
        Binding.ReaderQuotas.MaxArrayLength = 12582912
        ' InstanceContext(Me) makes this object the target of the server's callbacks.
        Dim Factory As New DuplexChannelFactory(Of IAbiathRpcServer)(New InstanceContext(Me), Binding, New EndpointAddress("net.tcp://localhost:" & Port & "/AbiathRPC"))
        Server = Factory.CreateChannel()
    End Sub

    ''' <summary>Waits for a callback of the given name and returns its arguments.</summary>
    Public Function Received(Name As String) As Object()
        ' Calls are never removed, so asking again for the same name returns the first such
        ' callback's arguments, without the name.
        ServerProcess.WaitFor(Function() Calls.Any(Function(c) c(0).Equals(Name)), Name)
        Return Calls.First(Function(c) c(0).Equals(Name)).Skip(1).ToArray
    End Function

    Public Function Ping() As Integer Implements IAbiathRpcClient.Ping
        Return 1
    End Function

    Public Sub TilesChanged(LevelID As Byte(), Info As List(Of ChangedTileInformation)) Implements IAbiathRpcClient.TilesChanged
        Calls.Enqueue({"TilesChanged", LevelID, Info})
    End Sub

    Public Sub PlanesChanged(LevelID As Byte(), Info As Dictionary(Of Byte, UShort())) Implements IAbiathRpcClient.PlanesChanged
        Calls.Enqueue({"PlanesChanged", LevelID, Info})
    End Sub

    Public Sub LevelDeleted(ID As Byte()) Implements IAbiathRpcClient.LevelDeleted
        Calls.Enqueue({"LevelDeleted", ID})
    End Sub

    Public Sub LevelCreated(Position As Byte, Info As LevelInformation) Implements IAbiathRpcClient.LevelCreated
        Calls.Enqueue({"LevelCreated", Position, Info})
    End Sub

    Public Sub TileinfoChanged(TileID As UShort, NewProps As Byte()) Implements IAbiathRpcClient.TileinfoChanged
        Calls.Enqueue({"TileinfoChanged", TileID, NewProps})
    End Sub
End Class
