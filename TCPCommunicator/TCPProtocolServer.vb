' Listens for TCP clients on one IP and port and wraps each accepted connection in a
' TCPProtocolStream. Start creates and starts a TcpListener, and Stop stops it and drops it. The
' started flag lets each run only after the other, so starting twice or stopping without a start
' throws BaseProtocolException. AcceptClient is declared Private, so it can only be reached
' through an IBaseProtocolServer reference.
Imports System.Net
Imports System.Net.Sockets
Imports TuTNet.Contracts

Public Class TCPProtocolServer
    Implements IBaseProtocolServer

    Private timeout As Integer
    Private ip As IPAddress
    Private port As Integer
    Private server As TcpListener
    ''' <summary>
    ''' True from a successful Start until the next Stop, and it guards both methods against
    ''' repeated calls.
    ''' </summary>
    Private started As Boolean

    Public Sub New(ip As IPAddress, port As Integer, timeout As Integer)
        If ip Is Nothing Then
            Throw New ArgumentNullException("The IP is not allowed to be nothing")
        End If

        If (port < IPEndPoint.MinPort) Or (port > IPEndPoint.MaxPort) Then
            Throw New ArgumentOutOfRangeException(String.Format("The given port[{0}] is not between the" &
                                                  " allowed range[{1},{2}]", port, IPEndPoint.MinPort, IPEndPoint.MaxPort))
        End If

        Me.ip = ip
        Me.port = port
        Me.timeout = timeout
    End Sub


    Public Event ConnectionClosed As IBaseProtocolServer.ConnectionClosedEventHandler Implements IBaseProtocolServer.ConnectionClosed


    Public Sub Start() Implements IBaseProtocolServer.Start
        TryOpen()
    End Sub

    Private Sub TryOpen()
        If Not started Then
            ' A new listener is built on every Start, so a stopped server can be started again.
            Me.server = New TcpListener(ip, port)
            Try
                Me.server.Start()
            Catch e As SocketException
                Throw New BaseProtocolException("An exception has occured during the starting of the TCPServer.", e)
            End Try

            ' Set only after the listener has started, so a failed Start leaves the server stopped
            ' and able to try again.
            started = True
        Else
            Throw New BaseProtocolException("The server was already started")
        End If
    End Sub

    Public Sub [Stop]() Implements IBaseProtocolServer.Stop
        TryClose()
    End Sub

    Private Sub TryClose()
        If started Then
            Try
                server.Stop()
            Catch e As SocketException
                Throw New BaseProtocolException("An exception has occured during the stoping of the TCPServer.", e)
            End Try

            server = Nothing
            started = False
        Else
            Throw New BaseProtocolException("The server was never started")
        End If
    End Sub

    Private Function AcceptClient() As BaseProtocolStream Implements IBaseProtocolServer.AcceptClient
        ' Stop drops the listener, so after it, as before Start, there is none to accept with.
        If Me.server Is Nothing Then Throw New BaseProtocolException("The server was never started")
        Try
            ' Blocks until a client connects; the configured timeout is applied to each accepted
            ' client, not to this wait.
            Dim tcpClient As TcpClient = Me.server.AcceptTcpClient()
            tcpClient.SendTimeout = Me.timeout
            tcpClient.ReceiveTimeout = Me.timeout
            Return New TCPProtocolStream(tcpClient, tcpClient.GetStream())
        Catch e As InvalidOperationException
            Throw New BaseProtocolException("The server was never started", e)
        Catch e As SocketException
            Throw New BaseProtocolException("Something went wrong during the accepting of a client", e)
        End Try
    End Function
End Class
