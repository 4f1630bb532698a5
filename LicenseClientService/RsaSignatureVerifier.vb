' Verifies RSA signatures with a certificate's public key. The signed text is converted to bytes
' and the signature string is decoded, then both are checked using SHA-512 and PKCS#1 v1.5
' padding. A mismatch returns False.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Friend NotInheritable Class RsaSignatureVerifier
    Inherits RsaKeyHolder
    Implements ISignatureVerifier

    Friend Sub New(certificate As X509Certificate2)
        MyBase.New(certificate)
    End Sub

    Friend ReadOnly Property Separator As Char Implements ISignatureVerifier.Separator
        Get
            Return "¶"c
        End Get
    End Property

    Friend Function VerifySignature(data As String, signature As String) As Boolean Implements ISignatureVerifier.VerifySignature
        Return _publicKey.VerifyData(ConfigProvider.TextToBytes(data), ConfigProvider.DecodeBytes(signature), HashAlgorithmName.SHA512, RSASignaturePadding.Pkcs1)
    End Function
End Class
