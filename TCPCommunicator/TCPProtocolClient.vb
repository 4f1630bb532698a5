' Connects to one fixed IP endpoint over TCP and hands the connection back as a TCPProtocolStream.
' The constructor only checks and stores the address, port and timeout. CreateBaseConnection
' builds a fresh TcpClient on each call and keeps it in a field. CloseBaseConnection closes
' whichever client that field holds, so it acts on the latest connection only.
Imports System.Net
Imports System.Net.Sockets
Imports TuTNet.Contracts

Public Class TCPProtocolClient
    Implements IBaseProtocolClient

    Private timeout As Integer
    Private ip As IPAddress
    Private port As Integer
    Private client As TcpClient

    Public Sub New(ip As IPAddress, port As Integer, timeout As Integer)
        If ip Is Nothing Then
            Throw New ArgumentNullException("The IP is not allowed to be nothing")
        End If

        ' Ports outside 0 to 65535 are rejected here, before any socket exists; for example, a
        ' port of 70000 throws.
        If (port < IPEndPoint.MinPort) Or (port > IPEndPoint.MaxPort) Then
            Throw New ArgumentOutOfRangeException(String.Format("The given port[{0}] is not between the" &
                                                  " allowed range[{1},{2}]", port, IPEndPoint.MinPort, IPEndPoint.MaxPort))
        End If

        Me.ip = ip
        Me.port = port
        Me.timeout = timeout
    End Sub


    Public Function CreateBaseConnection() As BaseProtocolStream Implements IBaseProtocolClient.CreateBaseConnection
        Return Me.TryCreateBaseConnection()
    End Function

    Private Function TryCreateBaseConnection() As BaseProtocolStream
        Me.client = New TcpClient()
        ' Both timeouts are in milliseconds, and 0 or -1 leaves blocking reads and writes without
        ' a limit.
        Me.client.SendTimeout = Me.timeout
        Me.client.ReceiveTimeout = Me.timeout
        Me.client.NoDelay = True

        Try
            Me.client.Connect(Me.ip, Me.port)
        Catch e As SocketException
            Throw New BaseProtocolException("An exception has occured while try to connect to the given ip.", e)
        End Try

        Return New TCPProtocolStream(Me.client, Me.client.GetStream())
    End Function

    Public Sub CloseBaseConnection() Implements IBaseProtocolClient.CloseBaseConnection
        Me.TryCloseBaseConnection()
    End Sub

    Private Sub TryCloseBaseConnection()
        Me.client.Close()
    End Sub
End Class
