''' <summary>
''' Base exception whose message joins a source name and a message, and optionally a detail, using
''' format strings from the string table. The four-argument form also keeps an inner exception.
''' </summary>
Friend MustInherit Class ProtocolException
    Inherits Exception

    Friend Sub New(ByVal source As String, ByVal message As String)
        MyBase.New(String.Format(StringTable.Get(1223383221), source, message))
    End Sub

    Friend Sub New(ByVal source As String, ByVal message As String, ByVal detail As String)
        MyBase.New(String.Format(StringTable.Get(1223388501), source, message, detail))
    End Sub

    Friend Sub New(ByVal source As String, ByVal message As String, ByVal detail As String, ByVal inner As Exception)
        MyBase.New(String.Format(StringTable.Get(1223388501), source, message, detail), inner)
    End Sub
End Class
