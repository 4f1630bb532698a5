Namespace Contracts

    ''' <summary>
    ''' The connecting side of a base protocol.
    ''' </summary>
    Public Interface IBaseProtocolClient
        Function CreateBaseConnection() As BaseProtocolStream
        Sub CloseBaseConnection()
    End Interface
End Namespace
