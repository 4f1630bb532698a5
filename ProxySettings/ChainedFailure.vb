''' <summary>
''' Failure that records a certificate error kind and formats it into its detail.
''' </summary>
Friend NotInheritable Class ChainedFailure
    Inherits ChainedException

    Private SslCertificateExceptionType As CertErrorKind

    ''' <summary>
    ''' Being private, this constructor can be called only from inside this class. It puts
    ''' controlName and the enum name into the detail.
    ''' </summary>
    Private Sub New(controlName As String, SslErrors As CertErrorKind)
        MyBase.New(StringResolver.dj(427204139), String.Format(StringResolver.dj(427204118), controlName, SslErrors.ToString))
        Me.SslCertificateExceptionType = SslErrors
    End Sub

    Friend Enum CertErrorKind As Byte
        Unknown = 0
        UnknownClientCert = 1
        PolicyError = 2
        UntrustedCertChain = 3
    End Enum
End Class
