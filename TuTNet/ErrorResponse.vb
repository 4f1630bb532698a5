''' <summary>
''' MUST BE INHERITED
''' </summary>
Public MustInherit Class ErrorResponse
    Inherits ResponseBase

    ''' <summary>
    ''' Every error response uses inner type 255, with the outer type chosen by the caller.
    ''' </summary>
    Sub New(outerType As Byte, flags As Byte(), flagLength As Integer, data As String)
        MyBase.New(outerType, 255, flags, flagLength, data)
    End Sub
End Class
