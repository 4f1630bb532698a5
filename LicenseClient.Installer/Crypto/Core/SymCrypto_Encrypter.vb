Namespace Crypto.Core

    Friend Class SymCrypto_Encrypter
        Implements IEncrypter

#Region "Private Var"

        ''' <summary>
        ''' Provides the separator and the HMAC placed in front of each message.
        ''' </summary>
        Private _Hasher As IHashWriter
        Private _Crypto As Security.Cryptography.SymmetricAlgorithm

#End Region

#Region "Encrypt Msg LVL 001"

        ''' <summary>
        ''' Builds "HMAC¶msg", encrypts it and returns Base64, or Nothing with lex set if encryption
        ''' failed. The HMAC covers the plaintext message only, which is what DecryptLvL001
        ''' recomputes.
        ''' </summary>
        Friend Function EncryptLvL001(msg As String, ByRef lex As ExLogger.LoggerException_PlainText) As String Implements IEncrypter.Encrypt

            Dim EncryMsg As Byte() = Private_Encrypt(MsgSplitter.CatMsg(_Hasher.TransportSeparator, _Hasher.GenerateCryHash(msg), msg), lex)

            If Not EncryMsg Is Nothing Then
                Return Converter.ByteToBase64(EncryMsg)
            Else
                Return Nothing
            End If

        End Function

#End Region

#Region "Private Encrypt"

        ''' <summary>
        ''' Raw encryption without hash framing; it is Friend so SymCrypto_Signer can use it.
        ''' CryptographicException becomes FalseKey and other exceptions become PlainText.
        ''' </summary>
        Friend Function Private_Encrypt(msg As String, ByRef lex As ExLogger.LoggerException_PlainText) As Byte()

            Try
                Using msEncrypt As New System.IO.MemoryStream()

                    Using CsEncrypt As New System.Security.Cryptography.CryptoStream(msEncrypt, _Crypto.CreateEncryptor(), Security.Cryptography.CryptoStreamMode.Write)

                        Dim Msg_byte As Byte() = Converter.StringToByte(msg)
                        CsEncrypt.Write(Msg_byte, 0, Msg_byte.Length)
                        ' Writes the padded final block. Without it the last block would be
                        ' missing from the output.
                        CsEncrypt.FlushFinalBlock()
                    End Using

                    ' Runs after the CryptoStream's Using has closed the MemoryStream. ToArray
                    ' still returns the contents of a closed MemoryStream.
                    Return msEncrypt.ToArray()

                End Using

            Catch ex As System.Security.Cryptography.CryptographicException
                lex = New ExLogger.LoggerException_FalseKey($"Exception during encryption.", ex)

            Catch ex As Exception
                lex = New ExLogger.LoggerException_PlainText($"Unexpected Exception during encryption.", ex)

            End Try
            Return Nothing

        End Function

#End Region

#Region "New"

        Friend Sub New(crypto As Security.Cryptography.SymmetricAlgorithm, hasher As IHashWriter)
            _Crypto = crypto
            _Hasher = hasher
        End Sub

#End Region

#Region "IDisposable Support"

        Friend Sub Dispose() Implements IDisposable.Dispose
        End Sub

#End Region


    End Class

End Namespace
