Public MustInherit Class MessageHandlerBase
    Inherits MessageIOBase

    Protected MustOverride Function CreateErrorResponse(message As String, ex As Exception) As ErrorResponse

    ''' <remarks>Internal is used to keep the logicals visible and scalable for other users</remarks>
    Friend Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Produces "msg: No exception" or "msg: Exception: " followed by ex.ToString(), which includes
    ''' the stack trace.
    ''' </summary>
    Protected Function ConvertErrorResponseToString(message As String, ex As Exception) As String
        Dim exText As String
        If ex IsNot Nothing Then
            exText = String.Format("Exception: {0}", ex.ToString)
        Else
            exText = "No exception"
        End If
        Return String.Format("{0}: {1}", [message], exText)
    End Function

End Class
