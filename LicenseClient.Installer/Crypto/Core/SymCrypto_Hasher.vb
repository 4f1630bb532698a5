Imports System.Security.Cryptography

Namespace Crypto.Core

    Friend Class SymCrypto_Hasher
        Implements IHasher

#Region "Private Var"

        Private _Crypto As SymmetricAlgorithm

        ''' <summary>
        ''' A fixed framing character, the same for every instance.
        ''' </summary>
        Friend ReadOnly Property TransportSeparator As Char Implements IHashWriter.TransportSeparator
            Get
                Return "¶"c
            End Get
        End Property

#End Region

#Region "Hash Crypto"

        ''' <summary>
        ''' HMAC-SHA512 keyed with the shared AES key. Every separator in the string form is
        ''' replaced by a space, so SplitMsg, which cuts at the first separator, finds the boundary
        ''' right after the hash.
        ''' </summary>
        Friend Function GenerateCryHash(msg As String) As String Implements IHashWriter.GenerateCryHash
            Using hmac As New System.Security.Cryptography.HMACSHA512(_Crypto.Key)
                Return Converter.ByteToString(hmac.ComputeHash(Converter.StringToByte(msg))).Replace(TransportSeparator, " "c)
            End Using
        End Function

        ''' <summary>
        ''' Recomputes the hash and compares string forms, so the same separator replacement applies
        ''' to both sides.
        ''' </summary>
        Friend Function TestCryHash(msg As String, hash As String) As Boolean Implements IHashReader.TestCryHash
            Return GenerateCryHash(msg).Equals(hash)
        End Function

#End Region

#Region "Hash Crypto Raw"

        ''' <summary>
        ''' The same HMAC as raw bytes, without string conversion or separator replacement.
        ''' </summary>
        Friend Function GenerateCryHash_Byte(msg As String) As Byte()
            Using hmac As New System.Security.Cryptography.HMACSHA512(_Crypto.Key)
                Return hmac.ComputeHash(Converter.StringToByte(msg))
            End Using
        End Function

        ''' <summary>
        ''' A Nothing hash yields False rather than an exception.
        ''' </summary>
        Friend Function TestCryHash_Byte(msg As String, hash As Byte()) As Boolean
            Return hash IsNot Nothing AndAlso GenerateCryHash_Byte(msg).SequenceEqual(hash)
        End Function

#End Region

#Region "New"

        Friend Sub New(crypto As SymmetricAlgorithm)
            _Crypto = crypto
        End Sub

#End Region

#Region "IDisposable Support"

        Friend Sub Dispose() Implements IDisposable.Dispose
        End Sub

#End Region

    End Class

End Namespace
