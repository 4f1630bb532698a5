''' <summary>
''' ChainedException subtype that passes "Cryptography" as the first base-constructor argument, with
''' or without an inner exception.
''' </summary>
Friend NotInheritable Class CryptoException
    Inherits ChainedException

    Friend Sub New(message As String)
        MyBase.New("Cryptography", message)
    End Sub

    Friend Sub New(message As String, innerException As Exception)
        MyBase.New("Cryptography", message, innerException)
    End Sub
End Class
