Friend NotInheritable Class CipherOperationException
    Inherits CryptoException

    Friend Sub New(text As String)
        ' Both constructors wrap text in the same resource format string. Only the second keeps
        ' the inner exception.
        MyBase.New(String.Format(StringTable.ck(-2140001679), text))
    End Sub

    ''' <summary>
    ''' Creates new cipher error instance.
    ''' </summary>
    ''' <param name="text">Error specific text.</param>
    ''' <param name="ex"></param>
    Friend Sub New(text As String, ex As Exception)
        MyBase.New(String.Format(StringTable.ck(-2140001679), text), ex)
    End Sub

End Class
