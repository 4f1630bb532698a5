' Verifies RSA signatures with the public key that the base class takes from a certificate, as the
' counterpart of ASymHashWriter.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Namespace Crypto.Core

    Friend Class ASymHashReader
        Inherits ASymCrypto_Public
        Implements IHashReader

        Friend ReadOnly Property TransportSeparator As Char Implements IHashReader.TransportSeparator
            Get
                Const CTransportSeparator As Char = "¶"c
                Return CTransportSeparator
            End Get
        End Property

        Friend Function TestCryHash(ByVal msg As String, ByVal hash As String) As Boolean Implements IHashReader.TestCryHash
            ' The hash algorithm and padding must match GenerateCryHash in ASymHashWriter, and
            ' both sides turn the message into bytes with StringToByte, so a change to either side
            ' stops valid signatures from verifying.
            Return _Crypto.VerifyData(Converter.StringToByte(msg), Converter.Base64ToByte(hash), HashAlgorithmName.SHA512, RSASignaturePadding.Pkcs1)
        End Function

        Friend Sub New(ByVal cert As X509Certificate2)
            MyBase.New(cert)
        End Sub

    End Class

End Namespace
