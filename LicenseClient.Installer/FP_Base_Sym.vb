' Abstract base that holds keyed hash providers and a master fingerprint string, from which a
' symmetric key and an identity value are derived. The constructor creates the key and identity
' generators from fixed Base64 keys. _FingerprintGenerator and _MasterFingerprint are not set
' here, yet Identity, GetMasterKey and Dispose use them. GetSymCrypter wraps the key from
' GetMasterKey in a new SymCryptoProvider.
Imports LicenseClient.Installer.Crypto.Core

Friend MustInherit Class FP_Base_Sym(Of FP_Raw)
    Implements IFingerprintCrypter

    Protected _FingerprintGenerator As SymHashProvider
    Protected _KeyGenerator As SymHashProvider
    Private _IdentityGenerator As SymHashProvider


    ''' <summary>
    ''' Recomputed on each read from the current master fingerprint, using a separately keyed
    ''' generator, so the result differs from the key that GetMasterKey derives from the same
    ''' fingerprint.
    ''' </summary>
    Friend Overridable ReadOnly Property Identity As Byte()
        Get
            Return _IdentityGenerator.GenerateCryHash_Byte(_MasterFingerprint)
        End Get
    End Property

    Protected _MasterFingerprint As String
    Protected ReadOnly Property MasterFingerPrint As String
        Get
            Return _MasterFingerprint
        End Get
    End Property

    Friend Function GetSymCrypter() As SymCryptoProvider Implements IFingerprintCrypter.GetSymCrypter

        Return New SymCryptoProvider(GetMasterKey)

    End Function

    Friend Function GetMasterKey() As Byte()

        Return _GetKey(_MasterFingerprint)

    End Function

    Protected Function _GetKey(fingerPrint As String) As Byte()

        Return HashOperations.ShrinkArray(_KeyGenerator.GenerateCryHash_Byte(fingerPrint), 256)

    End Function

    Protected Sub New()

        _KeyGenerator = New SymHashProvider(Converter.Base64ToByte("UK/DFw7YwoB/xUBeCb+vBMBAjF3XV/szmzT88xRfHfk="))
        _IdentityGenerator = New SymHashProvider(Converter.Base64ToByte("vr4Y7zxD73P1N230e5NPshv97Xx83a35tJB82tzPbB8="))

    End Sub

#Region "IDisposable Support"

    ''' <summary>
    ''' After disposal all three providers are disposed and _MasterFingerprint is Nothing, so
    ''' Identity and GetMasterKey can no longer be used; disposedValue turns later calls into
    ''' no-ops.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                _IdentityGenerator.Dispose()
                _KeyGenerator.Dispose()
                _FingerprintGenerator.Dispose()

                _MasterFingerprint = Nothing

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
