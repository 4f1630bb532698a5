''' <summary>
''' Library error response whose single server flag is False.
''' </summary>
Public Class TuTNet_ClientErrorResponse
    Inherits TuTNet_ErrorResponse

    Public Sub New(ByVal data As String)
        MyBase.New(data, False)
    End Sub
End Class
