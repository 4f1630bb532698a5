' Runs a text through a Decoder built from certificate bytes, signs those same bytes with the
' client certificate, and returns the signature and the result joined by a pilcrow. The signer and
' the channel are both created in the constructor and live until Dispose releases them. GetReader
' hands out the same channel object that Decrypt uses, so it shares that lifetime, and both calls
' belong before Dispose.
Imports System.Security.Cryptography.X509Certificates

Friend NotInheritable Class CipherPipeline
    Inherits CipherBase
    Implements IDisposable

#Region " Constructors "

    Friend Sub New(certificateData As Byte(), clientCertificate As X509Certificate2)

        Me.Signer = New CertificateSigner2(clientCertificate)
        Me.DataChannel = New Decoder(certificateData)
        Me.CertificateData = certificateData

    End Sub

#End Region

#Region " Public Functions "

    Friend Function GetReader() As IReader2

        Return Me.DataChannel

    End Function

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Returns Nothing as soon as the transform or the signing yields Nothing, leaving failure as
    ''' the failing call set it; for example, a transform result of "abc" with signature "s" gives
    ''' "s¶abc".
    ''' </summary>
    Friend Function Decrypt(text As String, ByRef failure As LicenseException) As _
        String

        If Me.DataChannel Is Nothing Then

            Return Nothing

        Else

            Dim plainText As String = Me.DataChannel.__n0fbbf9ce2e4cea9928a2e2c2(text,
                                                                                 failure)

            If plainText Is Nothing Then

                Return Nothing

            Else

                Dim signature As String = Me.Signer.bea(Me.CertificateData,
                                                        failure)

                If signature Is Nothing Then

                    Return Nothing

                Else

                    Return StringHelpers.JoinWithSeparator("¶"c, signature, plainText)

                End If

            End If

        End If

    End Function

#Region " IDisposable Support "

    Private DisposedValue As Boolean

    Protected Sub Dispose(disposing As Boolean)

        If Not DisposedValue Then

            If disposing Then

                Me.Signer.Dispose()
                Me.DataChannel.Dispose()

            End If

        End If

        ' Set even when disposing is False, so a later Dispose(True) no longer releases the signer
        ' and the channel.
        DisposedValue = True

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

        Dispose(True)

    End Sub

#End Region

#End Region

#Region " Private Fields "

    Private Signer As CertificateSigner2

    Private DataChannel As Channel

    Private CertificateData As Byte()

#End Region

End Class
