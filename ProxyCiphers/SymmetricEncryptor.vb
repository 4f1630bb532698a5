Imports System.IO
Imports System.Security.Cryptography

#Region "Encrypters - Client side"
''' <summary>
''' The client implementation of the value encryption on the client side.
''' </summary>
Friend NotInheritable Class SymmetricEncryptor
    Implements EncryptorBase

    Private signer As IKeyResolver
    ''' <summary>
    ''' The key and IV must match those of the SymmetricDecryptor, or decryption fails.
    ''' </summary>
    Private algorithm As SymmetricAlgorithm

    Friend Sub New(algorithm As SymmetricAlgorithm, signer As IKeyResolver)
        Me.algorithm = algorithm
        Me.signer = signer
    End Sub

    Friend Function EncryptToString(val As String, ByRef serr As CryptoException) As String
        ' The plain text is signer.ComputeSignature(val), separator, val. DecryptAndVerify splits at
        ' signer.Separator(), which must be the same character, and the signature must not contain it.
        Dim encrypted As Byte() = Me.EncryptToBytes(DelimitedText.JoinWithSeparator(signer.Separator(), signer.ComputeSignature(val), val), serr)
        ' On failure serr is already set, and Nothing is returned.
        If (encrypted IsNot Nothing) Then
            Return TextCodec.ToBase64(encrypted)
        End If

        Return Nothing
    End Function

    Friend Function EncryptToBytes(val As String, ByRef serr As CryptoException) As Byte()
        Try
            Using ms As New MemoryStream
                Using encryptor As New CryptoStream(ms, algorithm.CreateEncryptor, CryptoStreamMode.Write)
                    ' This byte encoding must match the TextCodec.GetEncoding() reader encoding in
                    ' DecryptText.
                    Dim input As Byte() = TextCodec.GetBytes(val)
                    encryptor.Write(input, 0, input.Length)
                    ' This writes the final padded block before ms is read.
                    encryptor.FlushFinalBlock()
                End Using
                ' MemoryStream.ToArray still returns the data after the CryptoStream has closed
                ' ms.
                Return ms.ToArray
            End Using
        Catch ex As CryptographicException
            ' Cipher failures become CipherOperationException, and anything else becomes a plain
            ' CryptoException. Both are returned through serr, never thrown.
            serr = New CipherOperationException(StringTable.ck(-2140001632), ex)
            Return Nothing
        Catch ex As Exception
            serr = New CryptoException(StringTable.ck(-2140001661), ex)
            Return Nothing
        End Try
    End Function

    Friend Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

#End Region
