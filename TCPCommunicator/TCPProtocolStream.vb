' Wraps a connected TcpClient and its NetworkStream as a BaseProtocolStream, closing the client
' once and then telling the base class through OnClose.
Imports System.Net.Sockets
Imports TuTNet.Contracts

Public Class TCPProtocolStream
    Inherits BaseProtocolStream


    Private stream As NetworkStream
    Private client As TcpClient
    Private closed As Boolean

    Public Sub New(client As TcpClient, stream As NetworkStream)
        MyBase.New(stream)
        Me.stream = stream
        Me.client = client
        closed = False
    End Sub

    Public ReadOnly Property IsClosed As Boolean
        Get
            Return closed
        End Get
    End Property


    Public Overrides Sub Close()
        ' The closed flag makes repeated Close calls do nothing, so OnClose runs only once.
        If Not closed Then
            Me.client.Close()
            closed = True
            MyBase.OnClose()
        End If
    End Sub


    Public Overrides ReadOnly Property DataAvailable As Boolean
        Get
            Return stream.DataAvailable
        End Get
    End Property
End Class
