' Runs a TLS client handshake over a caller-supplied stream, authenticating with a client
' certificate and accepting only server certificates found in a given collection, then reads one
' response as bytes. Derived classes supply how authentication starts and how the response is
' read. This class wraps those steps with status callbacks, certificate checks and exception
' mapping. The validation callback records why a certificate was refused in a local variable that
' the error handling later rethrows, so callers see that reason instead of a generic
' authentication failure.
Imports System.IO
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates

Friend MustInherit Class SslHandshake

#Region " Constructors "

    Friend Sub New(__clientCertificate As X509Certificate2, __serverCertificates As X509Certificate2Collection,
                   __stream As Stream, __logDestination As ConnectionOptions, __actionLog As Action(Of String))

        Me.TrustedCertificates = __serverCertificates
        Me.Options = __logDestination
        Me.ClientCertificate = __clientCertificate
        Me.InnerStream = __stream
        Me.StatusCallback = __actionLog

    End Sub

#End Region

#Region " Public Functions "

    Friend Function Handshake() As Byte()

        Return Me.PerformHandshake(Me.ClientCertificate, Me.InnerStream)

    End Function

#End Region

#Region " Private Functions "

    Private Function PerformHandshake(__clientCertificate As X509Certificate2, __stream As Stream) As Byte()

        Dim __validateCertificateException As ValidationError = Nothing
        Dim __reportBlockStmBuffer As Byte() = Nothing

        ' True leaves the inner stream open when the SslStream is closed below; the lambda
        ' captures the local error variable, so a ValidationError set during validation is visible
        ' in the catch blocks.
        Dim __sslStream As New SslStream(__stream, True, New RemoteCertificateValidationCallback(
                                         Function(__sender As Object, __certificate As X509Certificate,
                                                  __chain As X509Chain, __sslPolicyErrors As SslPolicyErrors) _
                                             Me.ValidateServerCertificate(__sender, __certificate, __chain,
                                                                          __sslPolicyErrors,
                                                                          __validateCertificateException)))

        Try

            Try

                Me.StatusCallback(StringTable.axx(1223382944))
                Me.ConfigureStream(__clientCertificate, __sslStream)
                Me.StatusCallback(StringTable.axx(1223382926))

            Catch __ex As AuthenticationException

                ' A rejected certificate makes SslStream fail authentication; rethrowing the
                ' recorded ValidationError reports the concrete reason, and otherwise a
                ' SessionException wraps the original.
                Me.StatusCallback(StringTable.axx(1223382938))

                If __validateCertificateException Is Nothing Then

                    Throw New SessionException(StringTable.axx(1223382642), __ex)

                Else

                    Throw __validateCertificateException

                End If

            Catch __ex As LicenseException

                ' A LicenseException from a derived ConfigureStream passes through unwrapped;
                ' exceptions thrown inside these catch blocks are not caught by the later ones.
                Me.StatusCallback(StringTable.axx(1223382580))

                Throw

            Catch __ex As Exception

                Me.StatusCallback(StringTable.axx(1223382766))

                If __validateCertificateException Is Nothing Then

                    Throw New LicenseException(StringTable.axx(1223382662), __ex)

                Else

                    ' Keeps both the failure and the earlier certificate rejection together in one
                    ' AggregateException.
                    Throw New LicenseException(StringTable.axx(1223382768), New AggregateException(__ex, __validateCertificateException))

                End If

            End Try

            ' Requires encryption, authentication and signing to be active together; And evaluates
            ' all three properties.
            If Me.IsSecured(__sslStream) Then

                Try

                    __reportBlockStmBuffer = Me.ReadResponse(__sslStream)

                Catch __ex As Exception

                    Me.StatusCallback(StringTable.axx(1223381363))

                    Throw New LicenseException(StringTable.axx(1223381363), __ex)

                End Try

            Else

                Me.StatusCallback(StringTable.axx(1223381310))

                Throw New LicenseException(StringTable.axx(1223381276))

            End If

        Finally

            ' Runs on every path, including the throws above; the underlying stream stays open
            ' because of the constructor flag.
            __sslStream.Close()

        End Try

        Return __reportBlockStmBuffer

    End Function

    Protected Function IsSecured(__sslStream As SslStream) As Boolean

        Return __sslStream.IsEncrypted And __sslStream.IsAuthenticated And __sslStream.IsSigned

    End Function

#End Region

#Region " Wrappers "

    Protected MustOverride Sub ConfigureStream(__clientCertificate As _
                                               X509Certificate2, __sslStream As SslStream)

    Protected MustOverride Function ReadResponse(__sslStream As SslStream) As Byte()

    Protected Overridable Function ValidateServerCertificate(__sender As Object, __certificate As X509Certificate,
                                                             __chain As X509Chain, __sslPolicyErrors As SslPolicyErrors,
                                                             ByRef __validateCertificateException As ValidationError) As Boolean

        ' Trusted means contained in TrustedCertificates by the collection's own equality test; a
        ' valid chain to a public root alone is not enough.
        If Me.TrustedCertificates.Contains(__certificate) Then

            ' Only an exact RemoteCertificateChainErrors value reaches the chain check; if a name
            ' mismatch is also set, the final else branch rejects the certificate.
            If __sslPolicyErrors = SslPolicyErrors.RemoteCertificateChainErrors Then

                Dim __chainError As Boolean = False

                For Each __status As X509ChainStatus In __chain?.ChainStatus

                    ' Each status must be one of five tolerated values; for example, UntrustedRoot
                    ' and RevocationStatusUnknown pass, while NotTimeValid sets the error.
                    __chainError = __chainError Or
                        (__status.Status <> X509ChainStatusFlags.NoError AndAlso
                         __status.Status <> X509ChainStatusFlags.UntrustedRoot AndAlso
                         __status.Status <> X509ChainStatusFlags.RevocationStatusUnknown AndAlso
                         __status.Status <> X509ChainStatusFlags.PartialChain AndAlso
                         Not (__status.Status = X509ChainStatusFlags.OfflineRevocation))

                Next

                If __chainError Then

                    ' Returning False makes the handshake fail, and PerformHandshake then throws
                    ' this recorded error.
                    __validateCertificateException = ValidationError.axn(__chain)

                    Return False

                Else

                    Return True

                End If

            ElseIf __sslPolicyErrors = SslPolicyErrors.None Then

                Return True

            Else

                __validateCertificateException = ValidationError.axn(__sslPolicyErrors)

                Return False

            End If

        Else

            __validateCertificateException = ValidationError.axn(__certificate)

            Return False

        End If

    End Function

#End Region

#Region " Protected Fields "

    Protected Options As ConnectionOptions

    Protected StatusCallback As Action(Of String)

    Protected TrustedCertificates As X509Certificate2Collection

#End Region

#Region " Private Fields "

    Private ClientCertificate As X509Certificate2

    Private InnerStream As Stream

#End Region

End Class
