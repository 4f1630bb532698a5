Namespace Crypto.Core

    Friend Class SymCrypto_Decrypter
        Implements IDecrypter

#Region "Private Var"

        ''' <summary>
        ''' Only the read side of the hasher is needed: the separator and TestCryHash.
        ''' </summary>
        Private _Hasher As IHashReader
        Private _Crypto As Security.Cryptography.SymmetricAlgorithm

#End Region

#Region "Decrypt Msg LVL 001"

        ''' <summary>
        ''' Reverses EncryptLvL001 in four steps: Base64 to bytes, AES decrypt, split "hash¶msg",
        ''' then recompute the HMAC of the message and compare it with the stored hash. It returns
        ''' the message only if every stage passes. Otherwise it returns Nothing, with lex set by
        ''' the first stage that failed.
        ''' </summary>
        Friend Function DecryptLvL001(msg As String, ByRef lex As ExLogger.LoggerException_PlainText) As String Implements IDecrypter.Decrypt

            Dim DecryMsg As String = Private_Decrypt(msg, lex)
            If Not DecryMsg Is Nothing Then

                Dim FileTuple As Tuple(Of String, String) = MsgSplitter.SplitMsg(_Hasher.TransportSeparator, DecryMsg, lex)
                If Not FileTuple Is Nothing Then


                    ' Item1 is the hash and Item2 the message, in the order CatMsg wrote them. A
                    ' mismatch means the decrypted content does not carry this key's HMAC.
                    If _Hasher.TestCryHash(FileTuple.Item2, FileTuple.Item1) Then
                        Return FileTuple.Item2
                    Else
                        lex = New ExLogger.LoggerException_FalseKey("Hash does not match message.")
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

#Region "Private Decrypt"

        ''' <summary>
        ''' Raw decryption without the hash check; it is Friend so SymCrypto_Signer can use it. A
        ''' CryptographicException, such as a padding failure, becomes FalseKey, and any other
        ''' exception becomes PlainText. Both cases return Nothing.
        ''' </summary>
        Friend Function Private_Decrypt(msg As String, ByRef lex As ExLogger.LoggerException_PlainText) As String

            Try
                Dim Data As Byte() = Converter.Base64ToByte(msg)

                Dim retVal As String = String.Empty
                Using msDecrypt As New System.IO.MemoryStream(Data)

                    Using CsDecrypt As New System.Security.Cryptography.CryptoStream(msDecrypt, _Crypto.CreateDecryptor(), Security.Cryptography.CryptoStreamMode.Read)

                        Using sr As New System.IO.StreamReader(CsDecrypt, Converter.Encoding)
                            retVal = sr.ReadToEnd()
                        End Using
                    End Using
                    Return retVal
                End Using

            Catch ex As System.Security.Cryptography.CryptographicException
                lex = New ExLogger.LoggerException_FalseKey($"Exception during decryption.", ex)

            Catch ex As Exception
                lex = New ExLogger.LoggerException_PlainText($"Unexpected Exception during decryption.", ex)

            End Try
            Return Nothing

        End Function

#End Region

#Region "New"

        Friend Sub New(crypto As Security.Cryptography.SymmetricAlgorithm, hasher As IHashReader)
            _Crypto = crypto
            _Hasher = hasher
        End Sub

#End Region

#Region "IDisposable Support"

        ''' <summary>
        ''' Empty because the algorithm belongs to the provider base class, which disposes it.
        ''' </summary>
        Friend Sub Dispose() Implements IDisposable.Dispose
        End Sub

#End Region


    End Class

End Namespace
