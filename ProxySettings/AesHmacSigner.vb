Friend NotInheritable Class AesHmacSigner
    Inherits AesCipherBase
    Implements IHmacSigner

    Private _signer As HmacSigner

    Friend Sub New(key As Byte())
        MyBase.New(key)
        _signer = New HmacSigner(_cipher)
    End Sub

    Friend Function Separator() As Char Implements ISignatureCreator.Separator, ISignatureVerifier.Separator
        Return _signer.Separator()
    End Function

    Friend Function ComputeSignature(value As String) As String Implements ISignatureCreator.ComputeSignature
        Return _signer.ComputeSignature(value)
    End Function

    Friend Function VerifySignature(value As String, signature As String) As Boolean Implements ISignatureVerifier.VerifySignature
        Return _signer.VerifySignature(value, signature)
    End Function

    Friend Function ComputeRawHmac(value As String) As Byte()
        Return _signer.ComputeRawHmac(value)
    End Function

    Friend Function VerifyRawHmac(value As String, mac As Byte()) As Boolean
        Return _signer.VerifyRawHmac(value, mac)
    End Function
End Class
