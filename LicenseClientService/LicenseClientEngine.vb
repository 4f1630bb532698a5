Namespace LicenseClient.Core

    ''' <summary>
    ''' The licence client: its state (Created, Initialized, Running, Stopped, ShutDown), the
    ''' licences it holds per client and the clients' last keep-alives. Its client-info object serves
    ''' client requests on the configured request port.
    ''' </summary>
    Friend NotInheritable Class LicenseClientEngine

        Friend Enum EngineState
            Created
            Initialized
            Running
            Stopped
            ShutDown
        End Enum

        Private ReadOnly _lock As New Object
        Private _logger As TuTLogger.Logger
        Private _state As EngineState = EngineState.Created
        Private ReadOnly _held As New Dictionary(Of String, List(Of String))
        Private ReadOnly _keepAlive As New Dictionary(Of String, DateTime)
        Private ReadOnly _info As LicenseClientInfo

        Friend ReadOnly Property Config As LicenseClientConfig

        Friend Sub New(logger As TuTLogger.Logger, config As LicenseClientConfig)
            _logger = logger
            Me.Config = config
            _info = New LicenseClientInfo(Me)
        End Sub

        Friend ReadOnly Property Logger As TuTLogger.Logger
            Get
                Return _logger
            End Get
        End Property

        Friend Property State As EngineState
            Get
                SyncLock _lock
                    Return _state
                End SyncLock
            End Get
            Set(value As EngineState)
                SyncLock _lock
                    _state = value
                End SyncLock
                _logger.Log(TuTLogger.Level.Debug, TuTLogger.Target.File, 1, Nothing, "License client state: " & value.ToString(), String.Empty, String.Empty, String.Empty)
            End Set
        End Property

        Friend Sub Initialize(logger As TuTLogger.Logger)
            _logger = logger
            State = EngineState.Initialized
        End Sub

        Friend Function GetClientInfo() As LicenseClientInfo
            Return _info
        End Function

        ''' <summary>Stops request processing if it runs, drops all licences and keep-alives.</summary>
        Friend Sub Shutdown()
            _info.StopLCSWrapper()
            SyncLock _lock
                _held.Clear()
                _keepAlive.Clear()
            End SyncLock
            State = EngineState.ShutDown
        End Sub

        ''' <summary>Keeps the licences the licence server granted to a client.</summary>
        Friend Sub Hold(client As String, licence As String)
            SyncLock _lock
                If Not _held.ContainsKey(client) Then _held(client) = New List(Of String)
                _held(client).Add(licence)
            End SyncLock
        End Sub

        Friend Function HeldBy(client As String) As String()
            SyncLock _lock
                Return If(_held.ContainsKey(client), _held(client).ToArray(), New String() {})
            End SyncLock
        End Function

        ''' <summary>Drops a client's licences and returns how many it held.</summary>
        Friend Function Release(client As String) As Integer
            SyncLock _lock
                Dim count As Integer = HeldBy(client).Length
                _held.Remove(client)
                Return count
            End SyncLock
        End Function

        Friend Function KeepAlive(client As String) As DateTime
            SyncLock _lock
                _keepAlive(client) = DateTime.Now
                Return _keepAlive(client)
            End SyncLock
        End Function

        ''' <summary>The engine's state, request port, licences held and clients kept alive.</summary>
        Friend Function GetStatus() As Payload
            SyncLock _lock
                Return New Payload(_state.ToString(), String.Format("request port {0}:{1} {2}; licences held: {3}; clients kept alive: {4}",
                                                                     Config.RequestAddress, Config.RequestPort, If(_info.IsProcessing, "open", "closed"),
                                                                     _held.Values.Sum(Function(l) l.Count), _keepAlive.Count))
            End SyncLock
        End Function

    End Class

    ''' <summary>
    ''' The engine's request processing (LCS: licence client service): a TuTNet CommunicatorServer
    ''' over TCP at the config's request address and port, with ProtocolMessageHandler registered.
    ''' </summary>
    Friend NotInheritable Class LicenseClientInfo

        Private ReadOnly _engine As LicenseClientEngine
        Private _server As TuTNet.CommunicatorServer

        Friend Sub New(engine As LicenseClientEngine)
            _engine = engine
        End Sub

        Friend ReadOnly Property IsProcessing As Boolean
            Get
                Return _server IsNot Nothing
            End Get
        End Property

        Friend Sub StartLCSRequestProcessing()
            Dim config As LicenseClientConfig = _engine.Config
            If _server IsNot Nothing Then Throw New InvalidOperationException("Request processing runs already.")
            ' The communicator opens its listener inside an Async Sub, where a failure could not be
            ' caught here: a port already taken is found out first.
            Dim probe As New Net.Sockets.TcpListener(config.RequestAddress, config.RequestPort)
            probe.Start()
            probe.Stop()

            Dim logger As TuTLogger.Logger = _engine.Logger
            Dim server As New TuTNet.CommunicatorServer(New TCPCommunicator.TCPProtocolServer(config.RequestAddress, config.RequestPort, config.TCPTimeout),
                Sub(msg As String) logger.Log(TuTLogger.Level.Debug, TuTLogger.Target.File, 1, Nothing, msg, String.Empty, String.Empty, String.Empty),
                Sub(ex As Exception) logger.Log(TuTLogger.Level.Warning, TuTLogger.Target.File, 1, ex, "Request processing reported an exception.", String.Empty, String.Empty, String.Empty))
            server.AddMsgHandler(New ProtocolMessageHandler(logger, config.CallTimeout, New MessageDispatcher(_engine, New ServiceReference1.LicenseServerClient())))
            ' Run off the caller's synchronization context; the listener is open when this returns.
            Task.Run(AddressOf server.RunServerAsync).Wait()
            _server = server
            _engine.State = LicenseClientEngine.EngineState.Running
        End Sub

        Friend Sub StopLCSWrapper()
            If _server Is Nothing Then Return
            _server.Dispose()
            _server = Nothing
            _engine.State = LicenseClientEngine.EngineState.Stopped
        End Sub

        Friend Function GetStatus() As Payload
            Return _engine.GetStatus()
        End Function

    End Class

End Namespace
