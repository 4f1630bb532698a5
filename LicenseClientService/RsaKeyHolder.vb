' Takes the RSA public key from a certificate for subclasses to verify with, and releases that key
' when disposed.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Friend MustInherit Class RsaKeyHolder
    Implements IDisposable

    Protected _publicKey As RSA
    Private _disposed As Boolean

    Friend Sub New(certificate As X509Certificate2)
        _publicKey = certificate.GetRSAPublicKey()
        ' A certificate without an RSA public key fails construction here, so subclasses never see
        ' a Nothing key.
        If _publicKey Is Nothing Then
            Throw New LicenseException(String.Format(StringTable.Get(1223382795), certificate))
        End If
    End Sub

    Private Sub Dispose(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                _publicKey.Dispose()
            End If
        End If
        ' Set on every call, so any later Dispose skips disposing the key again.
        _disposed = True
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
End Class
