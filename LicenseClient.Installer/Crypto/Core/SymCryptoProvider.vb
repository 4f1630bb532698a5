Namespace Crypto.Core

    Friend Class SymCryptoProvider
        Inherits SymCryptoProvider_Base
        Implements ICryptoProvider, IHasher

#Region "PrivateVar"

        ''' <summary>
        ''' All four helpers share the one AES instance built by the base class, so disposing this
        ''' provider disposes the algorithm that all of them use.
        ''' </summary>
        Private _Encrypter As IEncrypter
        Private _Decrypter As IDecrypter
        Private _Hasher As IHasher
        Private _Signer As ISigner

#End Region

        '##############################################################

#Region "GenerateCryHash"

        Friend ReadOnly Property IHashWriter_TransportSeparator As Char Implements IHashWriter.TransportSeparator
            Get
                ' The hasher's separator is also what the encrypter and decrypter use to frame
                ' "hash¶msg".
                Return DirectCast(_Hasher, IHashWriter).TransportSeparator
            End Get
        End Property

        Friend Function GenerateCryHash(msg As String) As String Implements IHashWriter.GenerateCryHash
            Return _Hasher.GenerateCryHash(msg)
        End Function

        Friend Function TestCryHash(msg As String, hash As String) As Boolean Implements IHashReader.TestCryHash
            Return _Hasher.TestCryHash(msg, hash)
        End Function

#End Region

#Region "Signer"

        Friend Function GenSign(msg As String) As String Implements ISigner.GenSign
            Return _Signer.GenSign(msg)
        End Function

        Friend Function TestSign(msg As String, sign As String) As Boolean Implements ISigner.TestSign
            Return _Signer.TestSign(msg, sign)
        End Function

#End Region

#Region "Encrypter"

        Friend Function Encrypt(msg As String, ByRef lex As ExLogger.LoggerException_PlainText) As String Implements IEncrypter.Encrypt
            Return _Encrypter.Encrypt(msg, lex)
        End Function

#End Region

#Region "Decrypter"

        Friend Function Decrypt(msg As String, ByRef lex As ExLogger.LoggerException_PlainText) As String Implements IDecrypter.Decrypt
            Return _Decrypter.Decrypt(msg, lex)
        End Function

#End Region

        '##############################################################

        Friend Sub New(key As Byte())
            MyBase.New(key)

            ' The hasher is built first because the encrypter and the decrypter both take it, to
            ' add and to check the HMAC prefix.
            _Hasher = New SymCrypto_Hasher(_Crypto)
            Dim encr As New SymCrypto_Encrypter(_Crypto, _Hasher)
            _Encrypter = encr
            Dim decr As New SymCrypto_Decrypter(_Crypto, _Hasher)
            _Decrypter = decr
            ' The signer gets the concrete encrypter and decrypter rather than the interfaces
            ' because it calls their Private_Encrypt and Private_Decrypt, which skip the hash
            ' framing.
            _Signer = New SymCrypto_Signer(encr, decr)

        End Sub

    End Class

End Namespace
