Imports System.Security.Cryptography

Namespace Crypto.Core

    Friend Class SymHashProvider
        Inherits SymCryptoProvider_Base
        Implements IHasher

#Region "PrivateVar"

        ''' <summary>
        ''' Typed as the concrete hasher so that the byte-level HMAC methods are reachable.
        ''' </summary>
        Private _Hasher As SymCrypto_Hasher

#End Region

        '##############################################################

#Region "GenerateCryHash"


        Friend ReadOnly Property IHashWriter_TransportSeparator As Char Implements IHashWriter.TransportSeparator
            Get
                Return _Hasher.TransportSeparator
            End Get
        End Property

        Friend Function GenerateCryHash(msg As String) As String Implements IHashWriter.GenerateCryHash
            Return _Hasher.GenerateCryHash(msg)
        End Function

        Friend Function TestCryHash(msg As String, hash As String) As Boolean Implements IHashReader.TestCryHash
            Return _Hasher.TestCryHash(msg, hash)
        End Function

        ''' <summary>
        ''' Raw HMAC bytes, for callers that compare bytes rather than strings.
        ''' </summary>
        Friend Function GenerateCryHash_Byte(msg As String) As Byte()
            Return _Hasher.GenerateCryHash_Byte(msg)
        End Function

        Friend Function TestCryHash_Byte(msg As String, hash As Byte()) As Boolean
            Return _Hasher.TestCryHash_Byte(msg, hash)
        End Function

#End Region

        '##############################################################

        Friend Sub New(key As Byte())
            ' The base constructor builds a full AES instance although only its key is used for
            ' the HMAC. The key must still be exactly 32 bytes, or construction throws
            ' LoggerException_FalseKey.
            MyBase.New(key)

            _Hasher = New SymCrypto_Hasher(_Crypto)

        End Sub

    End Class

End Namespace
