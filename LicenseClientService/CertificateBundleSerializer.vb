' Writes a certificate bundle as two cells: first its item groups run through the group encoder,
' then the certificate exported as raw DER bytes.
Imports System.Security.Cryptography.X509Certificates

Friend NotInheritable Class CertificateBundleSerializer
    Inherits RecordWriterBase(Of CertificateBundle)

    Private _groupEncoder As New ValueEncoder(Of ItemGroup)(New ItemGroupEncoder())

    Friend Sub New()
        ' The 2 here matches the two slots that WriteFields fills.
        MyBase.New(2)
    End Sub

    Protected Overrides Sub WriteFields(value As CertificateBundle, ByRef parts As Cell())
        parts(0) = _groupEncoder.Encode(value.Groups.ToArray())
        parts(1) = CellConverter.ToCell(value.Certificate.Export(X509ContentType.Cert))
    End Sub
End Class
