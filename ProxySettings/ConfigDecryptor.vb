Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' Reverses ConfigEncryptor by decrypting a Base64 string with the given symmetric algorithm and
''' checking the embedded signature before handing back the value.
''' </summary>
Friend NotInheritable Class ConfigDecryptor
    Implements IStringDecryptor
    Implements IDisposable

#Region "Member Variables"

    Private _signer As ISignatureVerifier
    ''' <summary>
    ''' Must carry the same key and IV as the encrypting side; it is not disposed here, so the
    ''' caller owns it.
    ''' </summary>
    Private _symAlgo As SymmetricAlgorithm

#End Region

#Region "CTor"

    Friend Sub New(symAlgo As SymmetricAlgorithm, signer As ISignatureVerifier)
        Me._symAlgo = symAlgo
        Me._signer = signer
    End Sub

#End Region

#Region "Reading"

    ''' <summary>
    ''' Errors come back through failure with Nothing as the result, not as exceptions, and a value
    ''' is returned only when its signature verifies.
    ''' </summary>
    Friend Function ReadVerifiedValue(ByVal value As String, ByRef failure As ChainedException) As String Implements IStringDecryptor.Decrypt
        Dim decrypted As String = DecryptString(value, failure)
        If decrypted IsNot Nothing Then
            Dim signedEncrypted As Tuple(Of String, String) = PairSplitter.SplitPair(_signer.Separator(), decrypted, failure)
            If signedEncrypted IsNot Nothing Then
                ' The decrypted text splits into signature (Item1) and value (Item2), and the
                ' signature is checked against the value.
                If _signer.VerifySignature(signedEncrypted.Item2, signedEncrypted.Item1) Then
                    Return signedEncrypted.Item2
                Else
                    failure = New ConfigurationFailedException("encrypted string signature couldn't be verified")
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "Friend"

    Friend Function DecryptString(ByVal base64Ciphertext As String, ByRef failure As ChainedException) As String
        Try
            Dim ciphertext As Byte() = ByteConverter.ConvertBase64ToBytes(base64Ciphertext)
            Dim plainText As String = String.Empty
            ' The MemoryStream supplies the ciphertext; the CryptoStream in Read mode decrypts as
            ' the reader pulls bytes, decoding them with ByteConverter's encoding as on the
            ' encrypting side.
            Using resultStream As New MemoryStream(ciphertext) ' used as target to decrypt to
                Using cryptoStream As New CryptoStream(resultStream, _symAlgo.CreateDecryptor(), CryptoStreamMode.Read) ' used as feed for decrypt process
                    Using reader As New StreamReader(cryptoStream, ByteConverter.ConvertEncoding())
                        plainText = reader.ReadToEnd()
                    End Using
                End Using
                Return plainText
            End Using
        Catch cryptoExc As CryptographicException
            failure = New ConfigurationFailedException("string was either tampered with OR was not encrypted using the same cryptosystem.", cryptoExc)
            Return Nothing
        Catch ex As Exception
            failure = New ChainedException("unknown even exception. Decryption error", ex)
            Return Nothing
        End Try
    End Function

#End Region

#Region "IDisposable"

    ''' <summary>
    ''' Nothing to release, since neither field is owned by this class.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose
    End Sub

#End Region

End Class
