''' <summary>
''' Sealed peer connection that hands its endpoint and settings to the generic base, then sets up
''' its message channel and a new session before initializing.
''' </summary>
Friend NotInheritable Class PeerConnection
    Inherits ConnectionBase(Of MessageChannel(Of SessionState), SessionState)

    Friend Sub New(name As String, address As System.Net.IPAddress, port As Integer, bufferSize As Integer, timeout As Integer, protocol As ProtocolSettings, security As SecurityOptions)
        MyBase.New(name, address, port, bufferSize, timeout, protocol, security)
        Channel = New MessageChannel(Of SessionState)(ReceiveHandler, New TuTNet.MessageHandlerSpecific.MsgHandler_HandleException(AddressOf OnHandleException))
        Session = New SessionState()
        ' Called only after Channel and Session have both been assigned.
        Initialize()
    End Sub
End Class
