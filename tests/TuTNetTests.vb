Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports TuTNet
Imports TCPCommunicator

' TuTNet's CommunicatorServer and CommunicatorClient over TCPCommunicator on 127.0.0.1.
Public Class TuTNetTests

    Private Class TestRequest
        Inherits Request
        Public Sub New(outerType As Byte, data As String)
            MyBase.New(outerType, Nothing, 0, data, Nothing)
        End Sub
    End Class

    Private Class TestResponse
        Inherits Response
        Public Sub New(outerType As Byte, data As String)
            MyBase.New(outerType, Nothing, 0, data, Nothing)
        End Sub
    End Class

    Private Class TestError
        Inherits ErrorResponse
        Public Sub New(outerType As Byte, code As Byte, data As String)
            MyBase.New(outerType, {code}, 1, data)
        End Sub
    End Class

    ' Server side: echoes, refuses "fail" with code 7, reports an error for "report"; a slow one
    ' outlasts its call timeout.
    ' Client side: records what comes back. Its own error responses carry code 9.
    Private Class RecordingHandler
        Inherits MessageHandlerSpecific
        Public Received As String
        Public ErrorFlags As Byte()
        Private ReadOnly slow As Boolean

        Public Sub New(type As Byte, Optional slow As Boolean = False)
            MyBase.New(type, 0, 0, 1, If(slow, 300, 10000), AddressOf Ignore)
            Me.slow = slow
        End Sub

        Private Shared Sub Ignore(ex As Exception)
        End Sub

        Protected Overrides Function HandleRequest(flags As Byte(), data As String, ByRef stream As Contracts.BaseProtocolStream, ByRef err As Exception) As ResponseBase
            If slow Then Thread.Sleep(2000)
            If data = "fail" Then Return New TestError(Type, 7, "refused")
            If data = "report" Then err = New Exception("reported")
            Return New TestResponse(Type, "echo:" & data)
        End Function

        Protected Overrides Function HandleResponse(flags As Byte(), data As String, ByRef stream As Contracts.BaseProtocolStream, ByRef err As Exception) As ResponseBase
            Received = data
            Return Nothing
        End Function

        Protected Overrides Function HandleError(flags As Byte(), data As String, ByRef err As Exception) As ResponseBase
            ErrorFlags = flags
            Received = data
            Return Nothing
        End Function

        Protected Overrides Function CreateErrorResponse(message As String, ex As Exception) As ErrorResponse
            Return New TestError(Type, 9, message)
        End Function
    End Class

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ' Starts a server with handlers of outer types 10 and 12 (slow); serverErrors collects its
    ' reports.
    Private Shared Function StartServer(port As Integer, serverErrors As List(Of Exception)) As CommunicatorServer
        Dim server As New CommunicatorServer(New TCPProtocolServer(IPAddress.Loopback, port, 5000),
                                             Sub(msg As String)
                                             End Sub,
                                             Sub(ex As Exception)
                                                 SyncLock serverErrors
                                                     serverErrors.Add(ex)
                                                 End SyncLock
                                             End Sub)
        server.AddMsgHandler(New RecordingHandler(10))
        server.AddMsgHandler(New RecordingHandler(12, slow:=True))
        ' Started off the test's synchronization context, so that its continuation never waits
        ' for a test thread; the listener is up when this returns.
        Task.Run(AddressOf server.RunServerAsync).Wait()
        Return server
    End Function

    ' Stands for a caller's synchronization context: what RunServerAsync, an Async Sub, throws is
    ' posted here instead of ending the test process.
    Private Class CatchingContext
        Inherits SynchronizationContext
        Public ReadOnly Thrown As New List(Of Exception)

        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            Try
                d(state)
            Catch ex As Exception
                SyncLock Thrown
                    Thrown.Add(ex)
                End SyncLock
            End Try
        End Sub
    End Class

    ' A server on the given port of 127.0.0.1 with the handler of outer type 10, started in
    ' context; log collects its log lines.
    Private Shared Function StartInContext(port As Integer, timeout As Integer, log As List(Of String), context As CatchingContext) As CommunicatorServer
        Dim server As New CommunicatorServer(New TCPProtocolServer(IPAddress.Loopback, port, timeout),
                                             Sub(msg As String)
                                                 SyncLock log
                                                     log.Add(msg)
                                                 End SyncLock
                                             End Sub,
                                             Sub(ex As Exception)
                                             End Sub)
        server.AddMsgHandler(New RecordingHandler(10))
        Task.Run(Sub()
                     SynchronizationContext.SetSynchronizationContext(context)
                     Try
                         server.RunServerAsync()
                     Finally
                         SynchronizationContext.SetSynchronizationContext(Nothing)
                     End Try
                 End Sub).Wait()
        Return server
    End Function

    Private Shared Function SendTo(port As Integer, outerType As Byte, data As String, handler As RecordingHandler) As RecordingHandler
        Dim client As New CommunicatorClient(New TCPProtocolClient(IPAddress.Loopback, port, 5000))
        client.AddMsgHandler(handler)
        client.SendRequest(New TestRequest(outerType, data), Nothing)
        Return handler
    End Function

    <Fact>
    Public Sub RequestGetsTheHandlersResponse()
        Dim port As Integer = FreePort()
        Using server As CommunicatorServer = StartServer(port, New List(Of Exception))
            Dim h As RecordingHandler = SendTo(port, 10, "hello", New RecordingHandler(10))
            Assert.Equal("echo:hello", h.Received)
            Assert.Null(h.ErrorFlags)
        End Using
    End Sub

    ' The handler's own error response, and the one built when it runs past its call timeout.
    <Theory>
    <InlineData(10, 7)>
    <InlineData(12, 9)>
    Public Sub ErrorResponseReachesClientHandleError(type As Byte, code As Byte)
        Dim port As Integer = FreePort()
        Using server As CommunicatorServer = StartServer(port, New List(Of Exception))
            Dim h As RecordingHandler = SendTo(port, type, "fail", New RecordingHandler(type))
            Assert.Equal(New Byte() {code}, h.ErrorFlags)
            Assert.False(String.IsNullOrEmpty(h.Received))
        End Using
    End Sub

    ' An error the handler sets beside its response reaches the server's exception report.
    <Fact>
    Public Sub HandlerErrorReachesTheServersReport()
        Dim port As Integer = FreePort()
        Dim errors As New List(Of Exception)
        Using server As CommunicatorServer = StartServer(port, errors)
            Assert.Equal("echo:report", SendTo(port, 10, "report", New RecordingHandler(10)).Received)
            Assert.Equal("reported", Assert.Single(errors).Message)
        End Using
    End Sub

    ' Stopped and run again, the same server serves again.
    <Fact>
    Public Sub RestartedServerServesAgain()
        Dim port As Integer = FreePort()
        Using server As CommunicatorServer = StartServer(port, New List(Of Exception))
            server.StopServer()
            Task.Run(AddressOf server.RunServerAsync).Wait()
            ' Time for the new run's loop to reach its first wait before the client comes.
            Thread.Sleep(500)
            Assert.Equal("echo:again", SendTo(port, 10, "again", New RecordingHandler(10)).Received)
        End Using
    End Sub

    ' A start that fails (the port is taken) is reported to the caller's context and leaves the
    ' server inactive, so StopServer has nothing to wait for.
    <Fact>
    Public Sub FailedStartLeavesTheServerInactive()
        Dim taken As New TcpListener(IPAddress.Loopback, 0)
        taken.Start()
        Dim log As New List(Of String)
        Dim context As New CatchingContext()
        Try
            Using server As CommunicatorServer = StartInContext(CType(taken.LocalEndpoint, IPEndPoint).Port, 5000, log, context)
                Assert.Single(context.Thrown)
                server.StopServer()
                Assert.Equal("communicator_stopRequest_frucstrated", log.Last())
            End Using
        Finally
            taken.Stop()
        End Try
    End Sub

    ' StopServer gives up while a silent client holds the loop; when the loop ends later, the run
    ' ends without an error.
    <Fact>
    Public Sub LoopEndingAfterAStopTimeoutEndsQuietly()
        Dim port As Integer = FreePort()
        Dim log As New List(Of String)
        Dim context As New CatchingContext()
        Using server As CommunicatorServer = StartInContext(port, 3000, log, context)
            Using silent As New TcpClient()
                silent.Connect(IPAddress.Loopback, port)
                Thread.Sleep(300)
                server.StopServer()
                Assert.Contains("Server shutdown timed out after 2000ms.", log)
                Assert.True(SpinWait.SpinUntil(Function() log.Contains("communicator_stop") OrElse context.Thrown.Count > 0, 10000))
                Assert.Empty(context.Thrown)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OuterTypeWithoutHandlerFailsAndServerKeepsServing()
        Dim port As Integer = FreePort()
        Dim errors As New List(Of Exception)
        Using server As CommunicatorServer = StartServer(port, errors)
            Assert.Throws(Of CommunicatorAggregateException)(Sub() SendTo(port, 11, "hello", New RecordingHandler(11)))
            ' The server reports the dropped message; the report may follow the client's failure.
            Assert.True(SpinWait.SpinUntil(Function() errors.Count > 0, 5000))
            Assert.Equal("echo:again", SendTo(port, 10, "again", New RecordingHandler(10)).Received)
        End Using
    End Sub

    ' Nobody listens: the connect fails. Someone listens but never answers: the read times out.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub UnansweredConnectionRaisesCommunicatorException(listening As Boolean)
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Dim port As Integer = CType(silent.LocalEndpoint, IPEndPoint).Port
        If Not listening Then silent.Stop()
        Try
            Dim client As New CommunicatorClient(New TCPProtocolClient(IPAddress.Loopback, port, 500))
            client.AddMsgHandler(New RecordingHandler(10))
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() client.SendRequest(New TestRequest(10, "hello"), Nothing))
            If listening Then
                Assert.IsType(Of CommunicatorAggregateException)(ex)
            Else
                Assert.IsType(Of CommunicatorException)(ex)
                Assert.IsType(Of Contracts.BaseProtocolException)(ex.InnerException)
            End If
        Finally
            If listening Then silent.Stop()
        End Try
    End Sub

    ' 0 to 4 flag bytes; with length 0 any flags are dropped, otherwise 1 to flagLength of them.
    <Theory>
    <InlineData(0, 2, True)>
    <InlineData(4, 3, True)>
    <InlineData(5, 5, False)>
    <InlineData(-1, 1, False)>
    <InlineData(1, 2, False)>
    <InlineData(2, 0, False)>
    Public Sub MessageFlagRules(flagLength As Integer, flagCount As Integer, valid As Boolean)
        Dim make As Func(Of MessageObject) = Function() New TestResponseWithFlags(New Byte(flagCount - 1) {}, flagLength)
        If valid Then
            Dim m As MessageObject = make()
            Assert.Equal(If(flagLength = 0, 0, flagCount), If(m.Flags Is Nothing, 0, m.Flags.Length))
        Else
            Assert.ThrowsAny(Of Exception)(Function() make())
        End If
    End Sub

    Private Class TestResponseWithFlags
        Inherits Response
        Public Sub New(flags As Byte(), flagLength As Integer)
            MyBase.New(10, flags, flagLength, "x", Nothing)
        End Sub
    End Class
End Class
