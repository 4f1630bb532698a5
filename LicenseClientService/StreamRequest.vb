''' <summary>
''' Request bound to a target stream, built with base constants 16 and 1, carrying raw data or one
''' byte holding a channel state.
''' </summary>
Friend NotInheritable Class StreamRequest
    Inherits TuTNet.Request

    Friend Sub New(ByVal text As String, ByVal data As Byte(), ByVal target As IO.Stream)
        MyBase.New(16, data, 1, text, target)
    End Sub

    Friend Sub New(ByVal text As String, ByVal state As StreamChannel.State, ByVal target As IO.Stream)
        MyBase.New(16, New Byte() {CByte(state)}, 1, text, target)
    End Sub
End Class
