' Binds a DirectorySyncer to an X509 certificate through CertificateBinding, only passing both
' arguments to the base constructor.
Imports System.Security.Cryptography.X509Certificates

Friend NotInheritable Class CertificateSigner
    Inherits CertificateBinding(Of DirectorySyncer, String())

    Friend Sub New(ByVal syncer As DirectorySyncer, ByVal certificate As X509Certificate2)
        MyBase.New(syncer, certificate)
    End Sub

End Class
