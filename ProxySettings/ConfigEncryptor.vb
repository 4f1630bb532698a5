Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Signs a string, encrypts value and signature together with the given symmetric algorithm and
''' returns Base64, the form ConfigDecryptor reads back.
''' </summary>
Friend NotInheritable Class ConfigEncryptor
    Implements IStringEncryptor
    Implements IDisposable

#Region "Member Variables"

    Private _signer As ISignatureCreator
    Private _symAlgo As SymmetricAlgorithm

#End Region

#Region "CTor"

    Friend Sub New(symAlgo As SymmetricAlgorithm, signer As ISignatureCreator)
        Me._symAlgo = symAlgo
        Me._signer = signer
    End Sub

#End Region

#Region "Writing"

    ''' <summary>
    ''' The signature is computed over the plain value and joined to it with the signer's separator
    ''' so the decrypting side can split and verify it; on failure, failure is set and Nothing
    ''' returned.
    ''' </summary>
    Friend Function EncryptString(ByVal value As String, ByRef failure As ChainedException) As String Implements IStringEncryptor.Encrypt
        Dim ciphertext As Byte() = EncryptBytes(PairSplitter.FormatMessage(_signer.Separator(), _signer.ComputeSignature(value), value), failure)
        If ciphertext IsNot Nothing Then
            Return ByteConverter.ConvertBytesToBase64(ciphertext)
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "Friend"

    Friend Function EncryptBytes(ByVal plainText As String, ByRef failure As ChainedException) As Byte()
        Try
            Using ciphertext As New MemoryStream()
                Using cryptoStream As New CryptoStream(ciphertext, _symAlgo.CreateEncryptor(), CryptoStreamMode.Write)
                    Dim bytesToEncrypt As Byte() = ByteConverter.ConvertEncoding(plainText)
                    cryptoStream.Write(bytesToEncrypt, 0, bytesToEncrypt.Length)
                    ' FlushFinalBlock writes the last padded block; without it the output would be
                    ' cut short and fail to decrypt.
                    cryptoStream.FlushFinalBlock()
                End Using
                ' Disposing the CryptoStream closes the MemoryStream, but ToArray still works on a
                ' closed MemoryStream.
                Return ciphertext.ToArray()
            End Using
        Catch cryptoException As CryptographicException
            failure = New ConfigurationFailedException("string was either tampered with OR was not encrypted using the same cryptosystem.", cryptoException)
            Return Nothing
        Catch ex As Exception
            failure = New ChainedException("unknown even exception. Decryption error", ex)
            Return Nothing
        End Try
    End Function

#End Region

#Region "IDisposable"

    ''' <summary>
    ''' Empty because the algorithm and signer belong to the caller.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose
    End Sub

#End Region

End Class
