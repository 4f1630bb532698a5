Friend NotInheritable Class CipherConfigException
    Inherits CryptoException

    Friend Sub New(text As String)
        ' The fixed resource string and text go to the base separately, not merged into one
        ' formatted message.
        MyBase.New(StringTable.ck(-2140001831), text)
    End Sub

    ''' <summary>
    ''' Creates new cipher configuration error instance.
    ''' </summary>
    ''' <param name="text">Error specific text.</param>
    ''' <param name="ex"></param>
    Friend Sub New(text As String, ex As Exception)
        MyBase.New(StringTable.ck(-2140001831), text, ex)
    End Sub

End Class
