' Reader and writer modules persist certificates, fingerprint strings and byte fragments through
' BasicIO_Crypt, using the ICryptoProvider that is passed in. Load and Save work against a file
' name. Read and Write work against an in-memory string. The ByRef lex logger argument is handed
' straight through to BasicIO_Crypt. Object types are turned into text by conversion delegates:
' certificates as Base64 of a PFX export and byte arrays as plain Base64. Strings use the
' PlainText variants with no conversion. Text written by a writer module must be read with the
' matching reader module, so that the conversion is reversed.
Imports LicenseClient.Installer.Crypto.Core
Imports LicenseClient.Installer.Crypto.DataStore

Imports LicenseClient.Installer.Crypto.ExLogger

Friend Module DataStoreReader_CryptCert

    Friend Function Load(hddCrypter As ICryptoProvider, fileName As String, ByRef lex As LoggerException_PlainText) As Security.Cryptography.X509Certificates.X509Certificate2

        Return BasicIO_Crypt.LoadCry_StringObject(Of Security.Cryptography.X509Certificates.X509Certificate2)(AddressOf FromData, hddCrypter, fileName, lex)

    End Function

    Friend Function Read(hddCrypter As ICryptoProvider, data As String, ByRef lex As LoggerException_PlainText) As Security.Cryptography.X509Certificates.X509Certificate2

        Return BasicIO_Crypt.ReadCry_StringObject(Of Security.Cryptography.X509Certificates.X509Certificate2)(AddressOf FromData, hddCrypter, data, lex)

    End Function

    ''' <summary>
    ''' Reverses DataStoreWriter_CryptCert.ToData: the decrypted text is Base64 of PFX bytes, and
    ''' text that is not valid Base64 makes Convert.FromBase64String throw FormatException.
    ''' </summary>
    Private Function FromData(data As String) As Security.Cryptography.X509Certificates.X509Certificate2

        Return New Security.Cryptography.X509Certificates.X509Certificate2(Convert.FromBase64String(data))

    End Function

End Module

Friend Module DataStoreReader_Fingerprint

    ''' <summary>
    ''' DataStoreReader_RawFingerprint has the same body; both return the decrypted text without any
    ''' conversion.
    ''' </summary>
    Friend Function Load(hddCrypter As ICryptoProvider, fileName As String, ByRef lex As LoggerException_PlainText) As String

        Return BasicIO_Crypt.LoadCry_PlainText(hddCrypter, fileName, lex)

    End Function

    Friend Function Read(hddCrypter As ICryptoProvider, data As String, ByRef lex As LoggerException_PlainText) As String

        Return BasicIO_Crypt.ReadCry_PlainText(hddCrypter, data, lex)

    End Function

End Module

Friend Module DataStoreReader_RawFingerprint

    Friend Function Load(hddCrypter As ICryptoProvider, fileName As String, ByRef lex As LoggerException_PlainText) As String

        Return BasicIO_Crypt.LoadCry_PlainText(hddCrypter, fileName, lex)

    End Function

    Friend Function Read(hddCrypter As ICryptoProvider, data As String, ByRef lex As LoggerException_PlainText) As String

        Return BasicIO_Crypt.ReadCry_PlainText(hddCrypter, data, lex)

    End Function

End Module

Friend Module DataStoreReader_Fragment

    Friend Function Load(hddCrypter As ICryptoProvider, fileName As String, ByRef lex As LoggerException_PlainText) As Byte()

        ' Convert.FromBase64String serves directly as the conversion delegate, undoing the
        ' Convert.ToBase64String used in DataStoreWriter_Fragment.
        Return BasicIO_Crypt.LoadCry_StringObject(Of Byte())(AddressOf Convert.FromBase64String, hddCrypter, fileName, lex)

    End Function

    Friend Function Read(hddCrypter As ICryptoProvider, data As String, ByRef lex As LoggerException_PlainText) As Byte()

        Return BasicIO_Crypt.ReadCry_StringObject(Of Byte())(AddressOf Convert.FromBase64String, hddCrypter, data, lex)

    End Function

End Module

Friend Module DataStoreWriter_CryptCert

    ''' <summary>
    ''' Save writes the encrypted text to fileName, while Write returns it to the caller instead of
    ''' touching disk.
    ''' </summary>
    Friend Sub Save(hddCrypter As ICryptoProvider, obj As Security.Cryptography.X509Certificates.X509Certificate2, fileName As String, ByRef lex As LoggerException_PlainText)

        BasicIO_Crypt.SaveCry_StringObject(Of Security.Cryptography.X509Certificates.X509Certificate2)(AddressOf ToData, hddCrypter, obj, fileName, lex)

    End Sub

    Friend Function Write(hddCrypter As ICryptoProvider, obj As Security.Cryptography.X509Certificates.X509Certificate2, ByRef lex As LoggerException_PlainText) As String

        Return BasicIO_Crypt.WriteCry_StringObject(Of Security.Cryptography.X509Certificates.X509Certificate2)(AddressOf ToData, hddCrypter, obj, lex)

    End Function

    ''' <summary>
    ''' The certificate is exported as PFX with no password. FromData in DataStoreReader_CryptCert
    ''' rebuilds it from the Base64 of those bytes.
    ''' </summary>
    Private Function ToData(item As Security.Cryptography.X509Certificates.X509Certificate2) As String

        Return Convert.ToBase64String(item.Export(Security.Cryptography.X509Certificates.X509ContentType.Pfx))

    End Function

End Module

Friend Module DataStoreWriter_Fingerprint

    Friend Sub Save(hddCrypter As ICryptoProvider, obj As String, fileName As String, ByRef lex As LoggerException_PlainText)

        BasicIO_Crypt.SaveCry_PlainText(hddCrypter, obj, fileName, lex)

    End Sub

    Friend Function Write(hddCrypter As ICryptoProvider, obj As String, ByRef lex As LoggerException_PlainText) As String

        Return BasicIO_Crypt.WriteCry_PlainText(hddCrypter, obj, lex)

    End Function

End Module

Friend Module DataStoreWriter_RawFingerprint

    Friend Sub Save(hddCrypter As ICryptoProvider, obj As String, fileName As String, ByRef lex As LoggerException_PlainText)

        BasicIO_Crypt.SaveCry_PlainText(hddCrypter, obj, fileName, lex)

    End Sub

    Friend Function Write(hddCrypter As ICryptoProvider, obj As String, ByRef lex As LoggerException_PlainText) As String

        Return BasicIO_Crypt.WriteCry_PlainText(hddCrypter, obj, lex)

    End Function

End Module

Friend Module DataStoreWriter_Fragment

    ''' <summary>
    ''' Bytes become Base64 text before encryption, so arrays of any length, including empty ones,
    ''' round-trip through DataStoreReader_Fragment.
    ''' </summary>
    Friend Sub Save(hddCrypter As ICryptoProvider, obj As Byte(), fileName As String, ByRef lex As LoggerException_PlainText)

        BasicIO_Crypt.SaveCry_StringObject(Of Byte())(AddressOf Convert.ToBase64String, hddCrypter, obj, fileName, lex)

    End Sub

    Friend Function Write(hddCrypter As ICryptoProvider, obj As Byte(), ByRef lex As LoggerException_PlainText) As String

        Return BasicIO_Crypt.WriteCry_StringObject(Of Byte())(AddressOf Convert.ToBase64String, hddCrypter, obj, lex)

    End Function

End Module
