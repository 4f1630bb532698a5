''' <summary>
''' Builds a reply to an address from either a raw payload or one status code sent as a single byte.
''' </summary>
Friend NotInheritable Class ReplyResponse
    Inherits TuTNet.Response

    Friend Sub New(ByVal address As String, ByVal data As Byte())
        MyBase.New(2, data, 1, address, Nothing)
    End Sub

    Friend Sub New(ByVal address As String, ByVal code As ReplyCodes.Status)
        MyBase.New(2, New Byte() {CByte(code)}, 1, address, Nothing)
    End Sub

End Class
