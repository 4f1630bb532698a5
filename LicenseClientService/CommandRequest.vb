''' <summary>A client request to ProtocolMessageHandler: outer type 64, one flag byte, the client's text.</summary>
Friend NotInheritable Class CommandRequest
    Inherits TuTNet.Request

    Friend Sub New(text As String, flags As Byte(), stream As TuTNet.Contracts.BaseProtocolStream)
        MyBase.New(64, flags, 1, text, stream)
    End Sub
End Class
