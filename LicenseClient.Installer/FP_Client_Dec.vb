' Pairs an FP_Base_Sym-derived backend with a certificate. Symmetric work and Identity are
' forwarded to the backend. GetASymDecrypter combines the backend's master key with the stored
' certificate. Dispose disposes the backend, so this wrapper owns it once constructed.
Imports LicenseClient.Installer.Crypto.Core

Friend Class FP_Client_Dec(Of FP_Client As FP_Base_Sym(Of FP_Raw) _
                          , FP_Raw _
                          ) : Implements IFingerprintDecrypter

    Private _Backend As FP_Client

    Friend ReadOnly Property Identity As Byte()
        Get
            Return _Backend.Identity
        End Get
    End Property

    Private _Cert As Security.Cryptography.X509Certificates.X509Certificate2

    Friend Function GetSymCrypter() As SymCryptoProvider Implements IFingerprintCrypter.GetSymCrypter

        Return _Backend.GetSymCrypter

    End Function

    Friend Function GetASymDecrypter() As ASymDecrypterSigning Implements IFingerprintDecrypter.GetASymDecrypter

        ' Each call builds a new ASymDecrypterSigning from a freshly computed master key and the
        ' same certificate instance.
        Return New ASymDecrypterSigning(_Backend.GetMasterKey, _Cert)

    End Function

    ''' <summary>
    ''' Both arguments are stored as given, and the backend is later disposed by this object.
    ''' </summary>
    Friend Sub New(symCrypter As FP_Client, cert As Security.Cryptography.X509Certificates.X509Certificate2)

        _Backend = symCrypter
        _Cert = cert

    End Sub

#Region "IDisposable Support"

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                _Backend.Dispose()
            End If

        End If
        Me.disposedValue = True
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose

        Dispose(True)

    End Sub

    Private disposedValue As Boolean ' Zur Erkennung redundanter Aufrufe.

#End Region

End Class
