' Adds a check of a message against a given hash to the hashing helpers inherited from
' HashProviderClient. The private constructor leaves only its shared members usable.
Imports System.Security.Cryptography

Namespace Crypto.Core

    Friend Class HashProviderServer
        Inherits HashProviderClient

#Region "Subs and functions"

#Region "Test hash"

        Friend Shadows Shared Function TestHash(ByVal msg As String, ByVal hash As String) As Boolean
            Return _TestHash(msg, hash)
        End Function

#End Region

#Region "Underlying subs"

#Region "Test hash"

        ''' <summary>Tests if msg with a hash match</summary>
        ''' <param name="msg">Msg to be tested</param>
        ''' <param name="hash">Hash to be tested</param>
        Private Shared Function _TestHash(ByVal msg As String, ByVal hash As String) As Boolean
            Try
                Using cryHash As SHA512 = SHA512.Create()
                    ' msg is decoded from Base64 before hashing, and the digest is turned into
                    ' text with ByteToString. It is then compared with hash by exact,
                    ' case-sensitive string equality, and any error is rethrown wrapped.
                    Return Converter.ByteToString(cryHash.ComputeHash(Converter.Base64ToByte(msg))).Equals(hash)
                End Using
            Catch ex As Exception
                Throw New ExLogger.LoggerException_PlainText("Unexpected Exception in Hash-Tester", ex)
            End Try
        End Function

#End Region

#End Region

        Private Sub New()
        End Sub

#End Region

    End Class

End Namespace
