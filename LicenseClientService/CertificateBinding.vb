' Pairs a keyed payload with an X509 certificate. The payload bytes and decoder are read straight
' from the payload, and CreateSignedPayload builds a SignedPayload from the payload's data and the
' certificate. Disposing releases the payload only.
Imports System.Security.Cryptography.X509Certificates

Friend Class CertificateBinding(Of TPayload As KeyedPayloadBase(Of TValue), TValue)
    Inherits DisposableBase
    Implements IDisposable

    Private _payload As TPayload
    Private _certificate As X509Certificate2
    Private _disposed As Boolean

    Friend Sub New(payload As TPayload, certificate As X509Certificate2)
        _payload = payload
        _certificate = certificate
    End Sub

    Friend ReadOnly Property Payload As Byte()
        Get
            Return _payload.Payload
        End Get
    End Property

    Friend Function GetPayload() As Decoder
        Return _payload.GetPayload()
    End Function

    Friend Function CreateSignedPayload() As SignedPayload
        Return New SignedPayload(_payload.GetData(), _certificate)
    End Function

    ''' <summary>
    ''' Disposes the payload only when called with disposing True, and only on the first call;
    ''' _disposed is set either way, so any later call does nothing.
    ''' </summary>
    Protected Overridable Sub ReleaseResources(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                _payload.Dispose()
            End If
        End If
        _disposed = True
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        ReleaseResources(True)
    End Sub

End Class
