' Decrypts base64 text with a supplied symmetric algorithm and can check an embedded signature.
' DecryptText decodes the input, streams it through the algorithm's decryptor and reads the result
' as text. DecryptAndVerify then splits that text at the verifier's separator and returns the
' value part only if the verifier accepts its signature. Decryption, split and signature failures
' are reported through the ByRef serr argument with a Nothing result, not thrown.
Imports System.IO
Imports System.Security.Cryptography

#Region "Decrypters - Client side"
''' <summary>
''' The client implementation of the value decryption on the client side.
''' </summary>
Friend NotInheritable Class SymmetricDecryptor
    Implements DecryptorBase

    Private algorithm As SymmetricAlgorithm
    Private signer As IKeyVerifier

    Friend Sub New(algorithm As SymmetricAlgorithm, signer As IKeyVerifier)
        Me.algorithm = algorithm
        Me.signer = signer
    End Sub

    Friend Function DecryptAndVerify(val As String, ByRef serr As CryptoException) As String
        Dim fromDecrypter As String = Me.DecryptText(val, serr)

        ' When decryption fails, fromDecrypter is Nothing and serr is set, so Nothing is returned.
        If (fromDecrypter IsNot Nothing) Then
            ' The text before the first separator is taken as the signature and the rest as the
            ' value; if the separator is missing or either part is empty, SplitOnce sets serr and
            ' returns Nothing.
            Dim tup As Tuple(Of String, String) = DelimitedText.SplitOnce(signer.Separator(), fromDecrypter, serr)
            If (tup IsNot Nothing) Then
                Dim isValid As Boolean = signer.VerifySignature(tup.Item2, tup.Item1)
                If (isValid) Then
                    Return tup.Item2
                Else
                    serr = New CipherOperationException(StringTable.ck(-2140001492))
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End If

        Return fromDecrypter
    End Function

    Friend Function DecryptText(val As String, ByRef serr As CryptoException) As String
        Try
            Dim fromEncrypt As Byte() = TextCodec.FromBase64(val)
            Dim plaintext As String = String.Empty

            Using ms As New MemoryStream(fromEncrypt)
                ' A wrong key or corrupt padding typically raises CryptographicException, which is
                ' mapped below to CipherOperationException.
                Using cs As New CryptoStream(ms, algorithm.CreateDecryptor(), CryptoStreamMode.Read)
                    Using sr As New StreamReader(cs, TextCodec.GetEncoding())
                        plaintext = sr.ReadToEnd()
                    End Using
                End Using
                Return plaintext
            End Using
        Catch ex As CryptographicException
            serr = New CipherOperationException(StringTable.ck(-2140001521), ex)
            Return Nothing
        Catch ex As Exception
            ' Other exceptions become a plain CryptoException.
            serr = New CryptoException(StringTable.ck(-2140001550), ex)
            Return Nothing
        End Try
    End Function

    Friend Sub Dispose() Implements System.IDisposable.Dispose
    End Sub
End Class
#End Region
