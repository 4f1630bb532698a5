' A SerializationException whose message is always built from one format string that joins a fixed
' string-table entry with the caller's text. Both constructors format the message the same way;
' the second also keeps an inner exception.
Imports System.Runtime.Serialization

Friend NotInheritable Class SerializationWrapperException
    Inherits SerializationException

    Friend Sub New(ByVal message As String)
        MyBase.New(String.Format(StringTable.axx(1223383221), StringTable.axx(1223374619), message))
    End Sub

    Friend Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(String.Format(StringTable.axx(1223383221), StringTable.axx(1223374619), message), innerException)
    End Sub

End Class
