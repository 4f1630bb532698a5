''' <summary>
''' Exception carrying a message and optionally an inner exception, constructible only inside the
''' assembly.
''' </summary>
Public Class MessageWriterException
    Inherits Exception

    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Friend Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
