' Base for certificate services that builds the inherited Cipher from bytes decoded from a
' string-table entry, and keeps a certificate for subclasses to set.
Imports System.Security.Cryptography.X509Certificates

Friend Class CertificateServiceBase
    Inherits KeyedPayloadBase(Of String)

    Protected _certificate As X509Certificate2 = Nothing

    Protected Sub New()
        Cipher = New SymmetricCipher(ConfigProvider.DecodeBytes(StringTable.Get(1223385751)))
    End Sub
End Class
