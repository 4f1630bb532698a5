Friend NotInheritable Class SecretProtector
    Implements ValueProtectorBase

    Private _decryptor As SymmetricDecryptor
    Private _encryptor As SymmetricEncryptor

    Friend Sub New(pEncryptor As SymmetricEncryptor, pDecryptor As SymmetricDecryptor)
        _decryptor = pDecryptor
        _encryptor = pEncryptor
    End Sub

    ''' <summary>
    ''' Encrypts the provided val with the encryptor.
    ''' Resulting string is base64 encoded.
    ''' </summary>
    ''' <param name="val"></param>
    ''' <returns>Encrypted value; throws the encryptor's error on failure.</returns>
    Friend Function EncryptValue(val As String) As String
        ' Encrypts val as given, with no signature joined, unlike
        ' SymmetricEncryptor.EncryptToString. Errors are thrown here instead of being returned.
        Dim serr As CryptoException = Nothing
        Dim encrypted As Byte() = _encryptor.EncryptToBytes(val, serr)
        If (serr IsNot Nothing) Then
            Throw serr
        End If

        Return TextCodec.ToBase64(encrypted)
    End Function

    ''' <summary>
    ''' Decrypts the provided val and compares it with the expected value.
    ''' </summary>
    ''' <param name="expected"></param>
    ''' <param name="val">Base64 encoded string.</param>
    ''' <returns>True when decryption succeeds and the plain text equals the expected value.</returns>
    Friend Function VerifyEncrypted(expected As String, val As String) As Boolean
        Dim serr As CryptoException = Nothing
        ' This reads the raw plain text only. No signature split or check is done, so values from
        ' EncryptToString will not match a bare expected value.
        Dim decrypted As String = _decryptor.DecryptText(val, serr)
        ' Runs before the error check. expected must not be Nothing. A failed decrypt gives
        ' Nothing, which never equals expected.
        Dim isEqual As Boolean = expected.Equals(decrypted)
        If (serr IsNot Nothing) Then
            Return False
        End If

        Return isEqual
    End Function

    ''' <summary>
    ''' Disposes this instance.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
