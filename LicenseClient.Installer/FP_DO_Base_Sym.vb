' Specialises FP_Base_Sym for string raw data. The constructor installs the fingerprint generator.
' SetMasterFingerprint concatenates the raw fingerprint parts and hashes them into the master
' fingerprint. SelectLexType maps a logged exception to ioErr flags.
Imports LicenseClient.Installer.Crypto.Core
Imports LicenseClient.Installer.Crypto.ExLogger

Friend MustInherit Class FP_DO_Base_Sym : Inherits FP_Base_Sym(Of String)

    ''' <summary>
    ''' Flag bits: err is set for any non-Nothing logger exception, and fileNotFound or keyMismatch
    ''' are added to it; a LoggerException_FileNotFound gives err Or fileNotFound, which is 3.
    ''' </summary>
    <Flags>
    Protected Enum ioErr As Byte
        noErr = 0
        err = 1
        fileNotFound = 2
        keyMismatch = 4
    End Enum

    Protected Const CertName As String = "Dongle"
    Protected _Cert As Security.Cryptography.X509Certificates.X509Certificate2 = Nothing

    Friend ReadOnly Property Cert As Security.Cryptography.X509Certificates.X509Certificate2
        Get
            Return _Cert
        End Get
    End Property

    Protected Function GenerateFingerprints(rawDongleFingerprint As String) As String

        Return _FingerprintGenerator.GenerateCryHash(rawDongleFingerprint)

    End Function

    ''' <summary>
    ''' The parts are joined with no separator, so {"ab","c"} and {"a","bc"} produce the same master
    ''' fingerprint, while reordering the parts changes it.
    ''' </summary>
    Protected Sub SetMasterFingerprint(rawDongleFingerprint As String())

        Dim tmp = New Text.StringBuilder

        For Each Item In rawDongleFingerprint

            tmp.Append(Item)

        Next

        _MasterFingerprint = GenerateFingerprints(tmp.ToString)

    End Sub

    Protected Function SelectLexType(lex As LoggerException_PlainText) As ioErr

        If lex Is Nothing Then
            Return ioErr.noErr
        Else

            Dim er As ioErr = ioErr.err

            ' IsAssignableFrom also matches subclasses, so derived logger exception types set the
            ' same bits.
            If GetType(LoggerException_FileNotFound).IsAssignableFrom(lex.GetType) Then
                er = er Or ioErr.fileNotFound
            End If

            If GetType(LoggerException_FalseKey).IsAssignableFrom(lex.GetType) Then
                er = er Or ioErr.keyMismatch
            End If

            Return er
        End If

    End Function

    Protected Sub New()

        _FingerprintGenerator = New SymHashProvider(Converter.Base64ToByte("p0agSqe/yHxRGGif6Qa3COVJ1xZyoX3hEB47q8cVlyU="))

    End Sub

End Class
