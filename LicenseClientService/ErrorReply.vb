''' <summary>The error answer to a request: outer type 64, the request's state as flag (None when unknown), the error as text.</summary>
Friend NotInheritable Class ErrorReply
    Inherits TuTNet.ErrorResponse

    Friend Sub New(text As String, state As ProtocolEvents.State)
        MyBase.New(64, New Byte() {CByte(state)}, 1, text)
    End Sub
End Class
