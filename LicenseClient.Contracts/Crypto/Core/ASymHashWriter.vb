' Signs messages with the RSA private key that the base class takes from a certificate, and
' returns the signature as Base64 text that ASymHashReader.TestCryHash checks.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Namespace Crypto.Core

    Friend Class ASymHashWriter
        Inherits AsymCrypto_Private
        Implements IHashWriter

        Friend ReadOnly Property TransportSeparator As Char Implements IHashWriter.TransportSeparator
            Get
                ' This is the same character that ASymHashReader.TransportSeparator returns, so
                ' keep the two in step.
                Const CTransportSeparator As Char = "¶"c
                Return CTransportSeparator
            End Get
        End Property

        Friend Function GenerateCryHash(ByVal msg As String) As String Implements IHashWriter.GenerateCryHash
            Return Converter.ByteToBase64(_Crypto.SignData(Converter.StringToByte(msg), HashAlgorithmName.SHA512, RSASignaturePadding.Pkcs1))
        End Function

        Friend Sub New(ByVal cert As X509Certificate2)
            MyBase.New(cert)
        End Sub

    End Class

End Namespace
