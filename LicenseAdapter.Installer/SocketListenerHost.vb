Imports System.Net

Friend NotInheritable Class SocketListenerHost
    Inherits ServerBase(Of Dispatcher(Of Session), Session)
    Friend Sub New(ByVal serverName As String, ByVal ipAddress As IPAddress, ByVal port As Integer, ByVal maxConnections As Integer, ByVal bufferSize As Integer, ByVal options As Networking.SocketOptions, ByVal callbacks As Networking.ServerCallbacks)
        MyBase.New(serverName, ipAddress, port, maxConnections, bufferSize, options, callbacks)
        ' eu is wrapped as the dispatcher's exception handler.
        gy = New Dispatcher(Of Session)(AddressOf ep, New TuTNet.MessageHandlerSpecific.MsgHandler_HandleException(AddressOf eu))
        gz = New Session
        ' Called only after gy and gz are assigned, so hl already sees both set.
        MyBase.hl()
    End Sub

End Class
