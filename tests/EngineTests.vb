Imports System.Net
Imports System.Net.Sockets
Imports LicenseClient.Core
Imports TCPCommunicator
Imports TuTNet

' The licence client engine behind the host check, created directly, serving requests on a
' free port of 127.0.0.1 through ProtocolMessageHandler and MessageDispatcher.
Public Class EngineTests

    ' Keeps the engine's log lines out of the test output, and keeps them.
    Private Class QuietLogger
        Inherits TuTLogger.Logger
        Public ReadOnly Lines As New List(Of String)
        Public Sub New()
            MyBase.New("test")
        End Sub
        Protected Overrides Sub WriteLine(line As String)
            SyncLock Lines
                Lines.Add(line)
            End SyncLock
        End Sub
    End Class

    Private Class Ask
        Inherits Request
        Public Sub New(flag As Byte, caller As String)
            MyBase.New(64, {flag}, 1, caller, Nothing)
        End Sub
    End Class

    ' Records the service's reply to outer type 64: a response or an error, one flag byte each.
    Private Class Reply
        Inherits MessageHandlerSpecific
        Public IsError As Boolean
        Public Flag As Byte
        Public Data As String

        Public Sub New()
            MyBase.New(64, 1, 1, 1, 10000, Nothing)
        End Sub

        Protected Overrides Function HandleRequest(flags As Byte(), data As String, ByRef stream As Contracts.BaseProtocolStream, ByRef err As Exception) As ResponseBase
            Return Nothing
        End Function

        Protected Overrides Function HandleResponse(flags As Byte(), data As String, ByRef stream As Contracts.BaseProtocolStream, ByRef err As Exception) As ResponseBase
            Flag = flags(0)
            Me.Data = data
            Return Nothing
        End Function

        Protected Overrides Function HandleError(flags As Byte(), data As String, ByRef err As Exception) As ResponseBase
            IsError = True
            Flag = flags(0)
            Me.Data = data
            Return Nothing
        End Function

        Protected Overrides Function CreateErrorResponse(message As String, ex As Exception) As ErrorResponse
            Return New TuTNet_ClientErrorResponse(ConvertErrorResponseToString(message, ex))
        End Function
    End Class

    Private Shared Function StartEngine() As LicenseClientEngine
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim logger As New QuietLogger()
        Dim engine As New LicenseClientEngine(logger, New LicenseClientConfig With {.RequestPort = port})
        engine.Initialize(logger)
        engine.GetClientInfo().StartLCSRequestProcessing()
        Return engine
    End Function

    Private Shared Function Send(engine As LicenseClientEngine, flag As Byte) As Reply
        Dim reply As New Reply()
        Dim client As New CommunicatorClient(New TCPProtocolClient(IPAddress.Loopback, engine.Config.RequestPort, 5000))
        client.AddMsgHandler(reply)
        client.SendRequest(New Ask(flag, "tester"), Nothing)
        Return reply
    End Function

    <Fact>
    Public Sub EngineAnswersUntilStopped()
        Dim engine As LicenseClientEngine = StartEngine()
        Try
            Dim test As Reply = Send(engine, ProtocolEvents.State.TestConnection)
            Assert.False(test.IsError)
            Assert.Equal(CByte(ProtocolEvents.State.TestConnection), test.Flag)
            Assert.Contains("tester", test.Data)

            Dim status As Reply = Send(engine, ProtocolEvents.State.GetStatus)
            Assert.False(status.IsError)
            Assert.Contains("Running", status.Data)
            Assert.Contains(":" & engine.Config.RequestPort & " open", status.Data)
        Finally
            engine.GetClientInfo().StopLCSWrapper()
        End Try
        Assert.Throws(Of CommunicatorException)(Sub() Send(engine, ProtocolEvents.State.TestConnection))
        Assert.Equal("Stopped", engine.GetClientInfo().GetStatus().State)
    End Sub

    ' The licence server stand-in refuses, the dongle stand-in finds none, an unknown flag has no
    ' state: each is an error reply carrying the request's state (None, with the known flags, for the
    ' unknown flag), and not a failure of the request processing besides.
    <Theory>
    <InlineData(1, 1, "refused Logon")>
    <InlineData(36, 36, "refused SetRegistration")>
    <InlineData(24, 24, "No dongle")>
    <InlineData(99, 0, "(0|1|4|5|8|9|10|11|16|")>
    Public Sub FailuresBecomeErrorRepliesWithTheirState(flag As Byte, state As Byte, text As String)
        Dim engine As LicenseClientEngine = StartEngine()
        Try
            Dim reply As Reply = Send(engine, flag)
            Assert.True(reply.IsError)
            Assert.Equal(state, reply.Flag)
            Assert.Contains(text, reply.Data)
            Assert.DoesNotContain(DirectCast(engine.Logger, QuietLogger).Lines, Function(line) line.Contains("Request processing reported an exception."))
        Finally
            engine.Shutdown()
        End Try
    End Sub

End Class
