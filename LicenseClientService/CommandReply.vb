''' <summary>The answer to a served request: outer type 64, the request's state as flag, the result as text.</summary>
Friend NotInheritable Class CommandReply
    Inherits TuTNet.Response

    Friend Sub New(text As String, state As ProtocolEvents.State)
        MyBase.New(64, New Byte() {CByte(state)}, 1, text, Nothing)
    End Sub
End Class
