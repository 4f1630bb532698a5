''' <summary>
''' Exception raised by the byte readers for unusable streams and for short or failed reads.
''' </summary>
Public Class ByteReaderException
    Inherits Exception

    Friend Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub

    Friend Sub New(ByVal msg As String, ByVal innerException As Exception)
        MyBase.New(msg, innerException)
    End Sub
End Class
