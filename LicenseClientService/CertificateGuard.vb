' Checks that the second certificate held by the base protocol has an expected thumbprint. If it
' does, builds a CipherPipeline from that certificate and the result of bcs.aye(32), and both
' decrypt methods delegate to it. Construction is the only gate: each failure leaves through
' ErrorMapper.arw as a LoadException, so no instance exists without a pipeline.
Imports System.Security.Cryptography.X509Certificates

Friend NotInheritable Class CertificateGuard
    Inherits ProtocolBase

    Private m_pipeline As CipherPipeline

    Friend Sub New(ByVal name As String, ByVal data As Byte())
        MyBase.New(name, data)
        Me.bcu = Nothing
        GC.Collect()
        Try
            If Me.bct?.Count < 2 Then
                Throw New LicenseException(StringTable.axx(1223372257), StringTable.axx(1223372200))
            End If

            'The signing certificate must be the expected one
            Dim certificate As X509Certificate2 = Me.bct(1)
            ' The thumbprint comparison ignores case, so hex in either case matches.
            If String.Compare(certificate.Thumbprint, StringTable.axx(1223372160), True) <> 0 Then
                Throw New LicenseException(StringTable.axx(1223372257), String.Format(StringTable.axx(1223371895), certificate.Subject, certificate.Issuer, certificate.Thumbprint))
            End If

            Me.m_pipeline = New CipherPipeline(Me.bcs.aye(32), certificate)
        Catch failure As LicenseException
            ' Known license failures are mapped directly; any other exception is first wrapped in
            ' a LicenseException, so callers see one error type.
            Throw ErrorMapper.arw(failure)
        Catch ex As Exception
            Throw ErrorMapper.arw(New LicenseException(StringTable.axx(1223372257), StringTable.axx(1223371791), ex))
        End Try
    End Sub

    Friend Function DecryptText(ByVal text As String, ByRef failure As LicenseException) As String
        Return Me.m_pipeline.Decrypt(text, failure)
    End Function

    Friend Function DecryptWithSession(ByVal text As String, ByRef failure As LicenseException) As String
        Return Me.m_pipeline.GetReader().__nc7c8179a7f3909767ae23775(text, failure)
    End Function

    Friend Function ToFailure(ByVal failure As LicenseException) As LoadException
        Return ErrorMapper.arw(failure)
    End Function

End Class
