' Server role of an SSL handshake. It authenticates the stream as a TLS 1.2 server that requires a
' client certificate and checks revocation. It then generates a 32-byte key, sends it to the peer
' as one transcoded line, and returns the same key.
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Friend NotInheritable Class ServerHandshake
    Inherits SslHandshake

    Friend Sub New(ByVal cert As X509Certificate2, ByVal certs As X509Certificate2Collection, ByVal inner_stream As IO.Stream, ByVal options As ConnectionOptions, ByVal log As Action(Of String))
        MyBase.New(cert, certs, inner_stream, options, log)
    End Sub

    Protected Overrides Sub ConfigureStream(ByVal cert As X509Certificate2, ByVal ssl_stream As SslStream)
        ssl_stream.AuthenticateAsServer(cert, True, System.Security.Authentication.SslProtocols.Tls12, True)
    End Sub

    Protected Overrides Function ReadResponse(ByVal ssl_stream As SslStream) As Byte()
        Dim key() As Byte
        Try
            key = Options.GenerateKey(32)

            ' Passing True as the last argument keeps the SSL stream open after the writer is
            ' disposed, so the handshake can keep using it.
            Using sw As New IO.StreamWriter(ssl_stream, System.Text.Encoding.Unicode, 255, True)
                sw.WriteLine(ConfigProvider.Transcode(key))
                sw.Flush()
            End Using

            Return key
        Catch ex As Exception
            ' Any failure in generating or sending the key is rethrown wrapped, and the Finally
            ' block still flushes the stream.
            Throw New Exception("Server: Failed to perform network key-exchange!", ex)
        Finally
            ssl_stream.Flush()
        End Try
    End Function

End Class
