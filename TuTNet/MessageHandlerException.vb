''' <summary>
''' Exception for message handling failures, such as the one built when closing a stream after a
''' communication error.
''' </summary>
Public Class MessageHandlerException
    Inherits Exception

    Public Sub New([message] As String)
        MyBase.New(message)
    End Sub

    Public Sub New([message] As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
