Imports System.Net

Friend NotInheritable Class SocketListenerHost
    Inherits ServerBase(Of Dispatcher(Of Session), Session)
    Friend Sub New(ByVal serverName As String, ByVal ipAddress As IPAddress, ByVal port As Integer, ByVal maxConnections As Integer, ByVal bufferSize As Integer, ByVal options As Networking.SocketOptions, ByVal callbacks As Networking.ServerCallbacks)
        MyBase.New(serverName, ipAddress, port, maxConnections, bufferSize, options, callbacks)
        ' OnHandleException is wrapped as the dispatcher's exception handler.
        SessionDispatcher = New Dispatcher(Of Session)(AddressOf OnReceive, New TuTNet.MessageHandlerSpecific.MsgHandler_HandleException(AddressOf OnHandleException))
        ServerSession = New Session
        ' Called only after SessionDispatcher and ServerSession are assigned, so Initialize
        ' already sees both set.
        MyBase.Initialize()
    End Sub

End Class
