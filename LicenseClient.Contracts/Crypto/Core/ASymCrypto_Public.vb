Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates


Namespace Crypto.Core

    ''' <summary>
    ''' Base for checking signatures with a certificate's RSA public key. After construction _Crypto
    ''' is never Nothing.
    ''' </summary>
    Friend MustInherit Class ASymCrypto_Public

        Implements IDisposable

        Protected _Crypto As RSA

        Friend Sub New(ByVal cert As X509Certificate2)
            ' GetRSAPublicKey returns Nothing when the certificate holds no RSA key. Failing here
            ' keeps every later call free of Nothing checks.
            _Crypto = cert.GetRSAPublicKey
            If _Crypto Is Nothing Then
                Throw New ExLogger.LoggerException_PlainText(String.Format("X509Certificate has no Friend key. Cert={0}", cert))
            End If
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Private Sub Dispose(disposing As Boolean)
            ' Guards the key so it is disposed at most once, even when Dispose is called
            ' repeatedly.
            If Not Me.disposedValue Then
                If disposing Then
                    _Crypto.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Friend Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub
#End Region

    End Class

End Namespace
