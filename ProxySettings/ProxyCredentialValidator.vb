''' <summary>
''' Encrypts credential strings with a ConfigEncryptor and checks a plain value against stored
''' ciphertext with a ConfigDecryptor. EncryptToHex rethrows any failure the encryptor reports,
''' while Matches absorbs decryption failures and returns False. Dispose releases neither of the
''' supplied objects.
''' </summary>
Friend NotInheritable Class ProxyCredentialValidator
    Implements ICredentialValidator, IDisposable

    Private _encryptor As ConfigEncryptor
    Private _decryptor As ConfigDecryptor

    Friend Sub New(encryptor As ConfigEncryptor, decryptor As ConfigDecryptor)
        _encryptor = encryptor
        _decryptor = decryptor
    End Sub

    Friend Function EncryptToHex(value As String) As String Implements ICredentialValidator.EncryptToHex
        Dim failure As ChainedException = Nothing
        Dim bytes As Byte() = _encryptor.EncryptBytes(value, failure)
        If failure IsNot Nothing Then
            Throw failure
        End If
        Return ByteConverter.ToEncodedString(bytes)
    End Function

    Friend Function Matches(plainText As String, encrypted As String) As Boolean Implements ICredentialValidator.Matches
        Dim result As Boolean
        Dim failure As ChainedException = Nothing
        Dim decrypted As String = _decryptor.DecryptString(encrypted, failure)
        ' The comparison runs before the failure check, but its result is used only when
        ' decryption reported no failure.
        Dim isEqual As Boolean = plainText.Equals(decrypted)
        If failure IsNot Nothing Then
            result = False
        Else
            result = isEqual
        End If
        Return result
    End Function

    Friend Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
