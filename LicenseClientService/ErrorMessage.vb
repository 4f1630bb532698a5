''' <summary>
''' Error response built with the base constants 2 and 1, carrying either raw data or a single byte
''' holding an error code.
''' </summary>
Friend NotInheritable Class ErrorMessage
    Inherits TuTNet.ErrorResponse

    Friend Sub New(ByVal text As String, ByVal data As Byte())
        MyBase.New(2, data, 1, text)
    End Sub

    Friend Sub New(ByVal text As String, ByVal code As ProtocolErrors.ErrorCode)
        MyBase.New(2, New Byte() {CByte(code)}, 1, text)
    End Sub
End Class
