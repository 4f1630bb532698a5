''' <summary>
''' Parse failure whose message always begins with a fixed explanation, with or without an inner
''' exception.
''' </summary>
Friend Class TagParserException
    Inherits Runtime.Serialization.SerializationException

    Private Const ExceptionText As String = "Could not parse String to tag. "

    Friend Sub New(message As String)
        MyBase.New(String.Format("{0}{1}", ExceptionText, message))
    End Sub

    Friend Sub New(message As String, innerException As Exception)
        MyBase.New(String.Format("{0}{1}", ExceptionText, message), innerException)
    End Sub
End Class
