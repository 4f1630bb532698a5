''' <summary>
''' Exception raised by the communicators for connection failures and for faults while starting or
''' running the server.
''' </summary>
Public Class CommunicatorException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
