Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Decrypts a payload and pairs it with a signature over the certificate bytes given at
''' construction.
''' </summary>
Friend NotInheritable Class CipherPipeline
    Inherits CipherBase
    Implements IDisposable

#Region " Constructors "

    Friend Sub New(__certificateData As Byte(), __clientCertificate As X509Certificate2)

        Me.Signer = New CertificateSigner2(__clientCertificate)
        Me.DataChannel = New Decoder(__certificateData)
        Me.CertificateData = __certificateData

    End Sub

#End Region

#Region " Public Functions "

    Friend Function GetReader() As IReader2

        Return Me.DataChannel

    End Function

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Returns Nothing when decryption or signing fails, with the failure left in the ByRef
    ''' argument. Otherwise it returns the signature, "¶", then the plaintext.
    ''' </summary>
    Friend Function Decrypt(__blockStmStringHwidData As String, ByRef __cryptographicException As LicenseException) As _
        String

        If Me.DataChannel Is Nothing Then

            Return Nothing

        Else

            Dim __blockStmText As String = Me.DataChannel.__n0fbbf9ce2e4cea9928a2e2c2(__blockStmStringHwidData,
                                                                                      __cryptographicException)

            If __blockStmText Is Nothing Then

                Return Nothing

            Else

                ' The signature covers the stored certificate bytes, not the decrypted text.
                Dim __blockStmSignature As String = Me.Signer.bea(Me.CertificateData,
                                                                  __cryptographicException)

                If __blockStmSignature Is Nothing Then

                    Return Nothing

                Else

                    Return StringHelpers.JoinWithSeparator("¶"c, __blockStmSignature, __blockStmText)

                End If

            End If

        End If

    End Function

#Region " IDisposable Support "

    Private DisposedValue As Boolean

    Protected Sub Dispose2(__disposing As Boolean)

        If Not DisposedValue Then

            If __disposing Then

                Me.Signer.Dispose()
                Me.DataChannel.Dispose()

            End If

        End If

        ' Set even when disposing is False, so a later call does nothing.
        DisposedValue = True

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

        Dispose2(True)

    End Sub

#End Region

#End Region

#Region " Private Fields "

    Private Signer As CertificateSigner2

    Private DataChannel As Channel

    Private CertificateData As Byte()

#End Region

End Class
