Friend Interface ISignatureCreator
    Function Separator() As Char
    Function ComputeSignature(value As String) As String
End Interface

Friend Interface ISignatureVerifier
    Function Separator() As Char
    Function VerifySignature(value As String, signature As String) As Boolean
End Interface

Friend Interface IHmacSigner
    Inherits ISignatureCreator, ISignatureVerifier
End Interface

Friend Interface IStringEncryptor
    Function Encrypt(value As String, ByRef failure As ChainedException) As String
End Interface

Friend Interface IStringDecryptor
    Function Decrypt(value As String, ByRef failure As ChainedException) As String
End Interface

Friend Interface ICredentialValidator
    Function EncryptToHex(value As String) As String
    Function Matches(plainText As String, encrypted As String) As Boolean
End Interface

Friend Interface IStringCipher
    Function Encrypt(value As String, ByRef failure As ChainedException) As String
    Function Decrypt(value As String, ByRef failure As ChainedException) As String
End Interface
