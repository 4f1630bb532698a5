Friend NotInheritable Class AesCipher
    Inherits AesCipherBase
    Implements IStringCipher, IHmacSigner

    Private stringEncryptor As IStringEncryptor
    Private stringDecryptor As IStringDecryptor
    Private signer As IHmacSigner
    Private validator As ICredentialValidator

    ''' <summary>
    ''' Every part shares the base cipher and one signer, so signatures from ComputeSignature verify in
    ''' VerifySignature.
    ''' </summary>
    Friend Sub New(ByVal key As Byte())
        MyBase.New(key)
        signer = New HmacSigner(_cipher)
        Dim encryptor As New ConfigEncryptor(_cipher, signer)
        stringEncryptor = encryptor
        Dim decryptor As New ConfigDecryptor(_cipher, signer)
        stringDecryptor = decryptor
        ' The validator gets the same encryptor and decryptor instances that serve Encrypt and
        ' Decrypt.
        validator = New ProxyCredentialValidator(encryptor, decryptor)
    End Sub

    Friend Function Separator() As Char Implements ISignatureCreator.Separator, ISignatureVerifier.Separator
        ' DirectCast throws InvalidCastException if the signer does not also implement
        ' ISignatureCreator.
        Return DirectCast(signer, ISignatureCreator).Separator()
    End Function

    Friend Function ComputeSignature(ByVal value As String) As String Implements ISignatureCreator.ComputeSignature
        Return signer.ComputeSignature(value)
    End Function

    Friend Function VerifySignature(ByVal value As String, ByVal signature As String) As Boolean Implements ISignatureVerifier.VerifySignature
        Return signer.VerifySignature(value, signature)
    End Function

    Friend Function EncryptToHex(ByVal value As String) As String
        Return validator.EncryptToHex(value)
    End Function

    Friend Function Matches(ByVal value As String, ByVal other As String) As Boolean
        Return validator.Matches(value, other)
    End Function

    ''' <summary>
    ''' Failures come back through the ByRef argument, so callers must check it as well as the
    ''' result.
    ''' </summary>
    Friend Function Encrypt(ByVal value As String, ByRef failure As ChainedException) As String Implements IStringCipher.Encrypt
        Return stringEncryptor.Encrypt(value, failure)
    End Function

    Friend Function Decrypt(ByVal value As String, ByRef failure As ChainedException) As String Implements IStringCipher.Decrypt
        Return stringDecryptor.Decrypt(value, failure)
    End Function
End Class
