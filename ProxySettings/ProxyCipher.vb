''' <summary>
''' Encrypts and decrypts strings such as the proxy password with a fixed built-in seed: the seed's
''' SHA-512 hash is folded by ByteFolder into a 32-byte key for AesCipher, and any failure AesCipher
''' reports is rethrown.
''' </summary>
Module ProxyCipher

#Region "Member Variables"

    ''' <summary>
    ''' Both directions derive the key from this seed, so changing it makes stored values
    ''' unreadable.
    ''' </summary>
    Private Message_Digest As String = "KEY-SEED-PLACEHOLDER"

#End Region

#Region "Package-Level"

    ''' <summary>
    ''' Null or empty input maps to an empty string without touching the cipher, in both directions.
    ''' </summary>
    Friend Function Decrypt(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If
        Return Transform(ComputeKey(Message_Digest), value, False)
    End Function

    Friend Function Encrypt(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If
        Return Transform(ComputeKey(Message_Digest), value, True)
    End Function

#End Region

#Region "Private"

    Private Function ComputeKey(ByVal messageDigest As String) As Byte()
        Using sha As New System.Security.Cryptography.SHA512Cng()
            Return ByteFolder.FoldBlocks(sha.ComputeHash(System.Text.Encoding.ASCII.GetBytes(messageDigest)), 256)
        End Using
    End Function

    Private Function Transform(ByVal key As Byte(), ByVal value As String, ByVal encrypting As Boolean) As String
        Dim failure As ChainedException = Nothing
        Dim result As String
        Using cipher As AesCipher = New AesCipher(key)
            If encrypting Then
                result = cipher.Encrypt(value, failure)
            Else
                result = cipher.Decrypt(value, failure)
            End If
        End Using
        ' The failure is thrown only after the cipher has been disposed.
        If failure IsNot Nothing Then
            Throw failure
        End If
        Return result
    End Function

#End Region

End Module
