''' <summary>
''' Wraps an encryptor and decryptor pair. Encrypt returns the encrypted bytes as a transcoded
''' string and throws any error the encryptor reports. Verify decrypts a stored value and compares
''' it with the expected plain text.
''' </summary>
Friend NotInheritable Class CryptoHelper
    Implements ICryptoService

    Private _encryptor As SymmetricEncryptor
    Private _decryptor As SymmetricDecryptor

    Friend Sub New(ByVal encryptor As SymmetricEncryptor, ByVal decryptor As SymmetricDecryptor)
        _encryptor = encryptor
        _decryptor = decryptor
    End Sub

    Friend Function Encrypt(ByVal text As String) As String
        Dim err As LicenseException = Nothing
        Dim bytes As Byte() = _encryptor.EncryptBytes(text, err)
        If err IsNot Nothing Then
            Throw err
        End If
        Return ConfigProvider.Transcode(bytes)
    End Function

    ''' <summary>
    ''' Returns False whenever the decryptor reports an error, even if the decrypted text happens to
    ''' equal plain.
    ''' </summary>
    Friend Function Verify(ByVal plain As String, ByVal encrypted As String) As Boolean
        Dim result As Boolean
        Dim err As LicenseException = Nothing
        Dim decrypted As String = _decryptor.DecryptString(encrypted, err)
        Dim matches As Boolean = plain.Equals(decrypted)
        If err IsNot Nothing Then
            result = False
        Else
            result = matches
        End If
        Return result
    End Function

    ''' <summary>
    ''' Releases nothing; the encryptor and decryptor are not disposed by this class.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
