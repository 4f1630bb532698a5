' Checks a server certificate when constructed, then exposes text decoding and verification calls.
' After the base constructor runs, the second certificate in bct must match a single accepted
' thumbprint, and it seeds the CipherPipeline that Verify and VerifyWithCertificate use. Decrypt
' and Encrypt go straight to the base's DecodeText and DecodeTextAlternate. Failures after the
' base constructor leave through ErrorMapper.arw, the same mapping WrapException applies.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates

Friend NotInheritable Class CertificateAuthenticator
    Inherits ReaderBase

    Private _pipeline As CipherPipeline

    Friend Sub New(ByVal servername As String,
                   ByVal key As Byte(),
                   ByVal reader As Stream,
                   ByVal certval As Action(Of String))
        MyBase.New(servername, key, reader, certval)

        Try
            ' At least two entries are needed because index 1 is the certificate checked below.
            If bct?.Count < 2 Then
                Throw New LicenseException(StringTable.axx(1223372257),
                                           StringTable.axx(1223372200))
            End If

            Dim cert As X509Certificate2 = bct(1)

            ' The thumbprint comparison ignores case, so a hex thumbprint in either case matches;
            ' any other certificate is rejected with its subject, issuer and thumbprint in the
            ' message.
            If Not {StringTable.axx(1223372160)}.
                Contains(cert.Thumbprint,
                         StringComparer.OrdinalIgnoreCase) Then

                Throw New LicenseException(StringTable.axx(1223372257),
                                           String.Format(StringTable.axx(1223371895),
                                                         cert.Subject,
                                                         cert.Issuer,
                                                         cert.Thumbprint))
            End If

            _pipeline = New CipherPipeline(bcs.aye(32), cert)
        Catch odex As LicenseException
            ' This Catch comes first so a LicenseException is mapped as it is, not wrapped a
            ' second time by the general handler below.
            Throw ErrorMapper.arw(odex)
        Catch ex As Exception
            ' Other failures, such as a bad index or pipeline setup, are wrapped with the original
            ' kept as the inner exception.
            Throw ErrorMapper _
                .arw(
                    New LicenseException(
                        StringTable.axx(1223372257),
                        StringTable.axx(1223371791),
                        ex))
        End Try
    End Sub

    Friend Function Decrypt(ByVal args As String,
                            ByRef err As LicenseException) _
        As String

        Return DecodeText(args, err)
    End Function

    Friend Function Encrypt(ByVal args As String,
                            ByRef err As LicenseException) _
        As String

        Return DecodeTextAlternate(args, err)
    End Function

    Friend Function Verify(ByVal args As String,
                           ByRef err As LicenseException) _
        As String

        ' _pipeline is set only in the constructor, which throws on failure, so every instance
        ' that exists has one.
        Return _pipeline.Decrypt(args, err)
    End Function

    Friend Function VerifyWithCertificate(ByVal args As String,
                                          ByRef err As LicenseException) _
        As String

        Return _pipeline.GetReader().__nc7c8179a7f3909767ae23775(args, err)
    End Function

    Friend Function WrapException(ByVal err As LicenseException) As LoadException
        Return ErrorMapper.arw(err)
    End Function

    Protected Overrides Function CreateChannel(ByVal record As CertificateRecord,
                                               ByVal stream As Stream,
                                               ByVal options As ConnectionOptions) _
        As Channel

        Dim connection As New tc(record.arn(), record.cbq(), stream, options, StringTable.axx(1223372031), _errorReporter)
        Return New Decoder(connection.bkz())
    End Function
End Class
