' Base class for types that need an RSA private key: the constructor takes it from a certificate,
' and Dispose releases it. Derived classes use the protected _Crypto field directly, so it must
' not be used after Dispose.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Namespace Crypto.Core

    Friend MustInherit Class AsymCrypto_Private

        Implements IDisposable

        Protected _Crypto As RSA

        Friend Sub New(ByVal cert As X509Certificate2)
            _Crypto = cert.GetRSAPrivateKey
            ' A certificate that holds only a public key gives Nothing here, and the message names
            ' the certificate.
            If _Crypto Is Nothing Then
                Throw New ExLogger.LoggerException_PlainText(String.Format("X509Certificate has no private key. Cert={0}", cert))
            End If
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Private Sub Dispose(disposing As Boolean)
            ' The guard makes repeated Dispose calls harmless, because the key is released only on
            ' the first call.
            If Not Me.disposedValue Then
                If disposing Then
                    _Crypto.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        Friend Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub
#End Region

    End Class

End Namespace
