Namespace Crypto.Core

    Friend Class SymCrypto_Signer
        Implements ISigner

#Region "Private Var"

        Private _Encrypter As SymCrypto_Encrypter
        Private _Decrypter As SymCrypto_Decrypter

#End Region

#Region "Sign Msg"

        ''' <summary>
        ''' The signature is the AES encryption of msg, without the HMAC prefix, as Base64. On
        ''' failure it throws the logger exception instead of returning Nothing.
        ''' </summary>
        Friend Function GenSign(msg As String) As String Implements ISigner.GenSign
            Dim LoggerEx As ExLogger.LoggerException_PlainText = Nothing
            Dim rawsign = _Encrypter.Private_Encrypt(msg, LoggerEx)
            If Not LoggerEx Is Nothing Then Throw LoggerEx

            Return Converter.ByteToBase64(rawsign)
        End Function

        ''' <summary>
        ''' The signature is valid when it decrypts to exactly msg, and any decryption failure
        ''' yields False. msg must not be Nothing, since Equals is called on it.
        ''' </summary>
        Friend Function TestSign(msg As String, sign As String) As Boolean Implements ISigner.TestSign
            Dim LoggerEx As ExLogger.LoggerException_PlainText = Nothing
            Dim rawsign As String = _Decrypter.Private_Decrypt(sign, LoggerEx)
            Dim tmp As Boolean = msg.Equals(rawsign)
            If Not LoggerEx Is Nothing Then
                Return False
            Else
                Return tmp
            End If

        End Function


#End Region

#Region "New"

        Friend Sub New(encrypter As SymCrypto_Encrypter, decrypter As SymCrypto_Decrypter)
            _Encrypter = encrypter
            _Decrypter = decrypter
        End Sub

#End Region

#Region "IDisposable Support"

        Friend Sub Dispose() Implements IDisposable.Dispose
        End Sub

#End Region

    End Class

End Namespace
