''' <summary>
''' Chained exception for decryption and signature failures; each message gets a fixed bracketed
''' prefix, and the second constructor passes the cause on to the base.
''' </summary>
Friend NotInheritable Class ConfigurationFailedException
    Inherits ChainedException

#Region "CTor"

    Friend Sub New(message As String)
        MyBase.New(String.Format("[License Client Decrypter Exception :: {0}]", message))
    End Sub

    Friend Sub New(message As String, ex As Exception)
        MyBase.New(String.Format("[License Client Decrypter Exception :: {0}]", message), ex)
    End Sub

#End Region

End Class
