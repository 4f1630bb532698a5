''' <summary>
''' Library error response whose server flag is True; sent when an outer type has no registered
''' handler.
''' </summary>
Public Class TuTNet_ServerErrorResponse
    Inherits TuTNet_ErrorResponse

    Public Sub New(ByVal data As String)
        MyBase.New(data, True)
    End Sub
End Class
