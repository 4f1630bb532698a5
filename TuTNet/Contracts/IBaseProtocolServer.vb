Namespace Contracts

    ''' <summary>
    ''' The listening side of a base protocol: each accepted connection is a BaseProtocolStream.
    ''' </summary>
    Public Interface IBaseProtocolServer
        Event ConnectionClosed(sender As Object, e As EventArgs)
        Sub Start()
        Sub [Stop]()
        Function AcceptClient() As BaseProtocolStream
    End Interface
End Namespace
