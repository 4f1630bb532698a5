''' <summary>
''' Signals a failed certificate check, keeping a ChainStatus reason and formatting it with the
''' server address into the detail message; the private constructor allows creation only from within
''' this class.
''' </summary>
Friend NotInheritable Class CertificateValidationException
    Inherits CryptoException

    Private Sub New(address As String, unableToConnectDueTo As ChainStatus)
        MyBase.New("Certificate validation failed", $"Unable to connect to server '{address}' due to {unableToConnectDueTo}")
        Me.unableToConnectDueTo = unableToConnectDueTo
    End Sub

    Friend Enum ChainStatus As Byte
        Unknown = 0
        UnknownClientCert = 1
        PolicyError = 2
        UntrustedCertChain = 3
    End Enum

    Private unableToConnectDueTo As ChainStatus
End Class
