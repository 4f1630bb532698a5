Module ProxyCipher

#Region "Member Variables"

    Private Message_Digest As String = "KEY-SEED-PLACEHOLDER"

#End Region

#Region "Package-Level"

    Friend Function Decrypt(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If
        Return Decrypt(ComputeKey(Message_Digest), value, False)
    End Function

    Friend Function Encrypt(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then
            Return String.Empty
        End If
        Return Decrypt(ComputeKey(Message_Digest), value, True)
    End Function

#End Region

#Region "Private"

    Private Function ComputeKey(ByVal messageDigest As String) As Byte()
        Using sha As New System.Security.Cryptography.SHA512Cng()
            Return ByteFolder.FoldBlocks(sha.ComputeHash(System.Text.Encoding.ASCII.GetBytes(messageDigest)), 256)
        End Using
    End Function

    Private Function Decrypt(ByVal key As Byte(), ByVal value As String, ByVal fEncrypt As Boolean) As String
        Dim methInvExc As ChainedException = Nothing
        Dim result As String
        Using reader As CompositeReader = New CompositeReader(key)
            If fEncrypt Then
                result = reader.ReadNext(value, methInvExc)
            Else
                result = reader.ReadPrevious(value, methInvExc)
            End If
        End Using
        If methInvExc IsNot Nothing Then
            Throw methInvExc
        End If
        Return result
    End Function

#End Region

End Module
