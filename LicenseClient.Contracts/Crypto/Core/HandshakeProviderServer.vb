' Server role of the handshake: it overrides the base class steps to run TLS 1.2 authentication
' and to send the client a freshly drawn session key, which it also returns.
Imports System.IO
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Text

Namespace Crypto.Core

    Friend Class HandshakeProviderServer
        Inherits HandshakeProvider

#Region "Server role"

        Protected Overrides Sub Handshake(ByVal myIdent As X509Certificate2, ByVal stream As SslStream)
            ' Requires a client certificate and checks certificate revocation, and accepts only
            ' TLS 1.2.
            stream.AuthenticateAsServer(myIdent, True, SslProtocols.Tls12, True)
        End Sub

        Protected Overrides Function ExchangeSessionToken(ByVal stream As SslStream) As Byte()
            Try
                Dim sessionKey As Byte() = _Random.GetRandomBytes(32)

                'Sent to client
                Using writer As New StreamWriter(stream, Encoding.Unicode, 255, True)
                    ' The key is sent as one Base64 line in UTF-16 (Encoding.Unicode), so the
                    ' client must read it with the same encoding. leaveOpen True keeps the
                    ' SslStream open after the writer is disposed.
                    writer.WriteLine(Converter.ByteToBase64(sessionKey))
                    writer.Flush()
                End Using

                Return sessionKey

            Catch ex As Exception
                Throw New Exception("Exchange of session key failed.", ex)
            Finally
                stream.Flush()
            End Try
        End Function

#End Region

        Friend Sub New(ByVal handshakeSource As X509Certificate2, ByVal handshakeTargets As X509Certificate2Collection, ByVal stream As Stream, ByVal random As RandomProvider, ByVal Log As Action(Of String))
            MyBase.New(handshakeSource, handshakeTargets, stream, random, Log)
        End Sub

    End Class

End Namespace
