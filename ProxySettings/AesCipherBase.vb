Imports System.Security.Cryptography

Friend MustInherit Class AesCipherBase
    Implements IDisposable

    ''' <summary>
    ''' Holds the AES instance built by CreateAes in the constructor; derived classes use it, and
    ''' ReleaseResources disposes it.
    ''' </summary>
    Protected _cipher As SymmetricAlgorithm
    Protected _disposed As Boolean

    Friend Sub New(key As Byte())
        _cipher = CreateAes(key)
    End Sub

    ''' <summary>
    ''' Builds a 256-bit AES in CBC mode with ISO10126 padding. The key length is checked against
    ''' KeySize before the key is assigned, so a wrongly sized key fails with a message giving both
    ''' bit lengths. The IV is derived from the key itself, so the same key always yields the same
    ''' IV.
    ''' </summary>
    Private Function CreateAes(key As Byte()) As Aes
        Dim result As Aes
        Try
            Dim algorithm As Aes = Aes.Create()
            algorithm.KeySize = 256
            If key.Length * 8 <> algorithm.KeySize Then
                Throw New ConfigurationFailedException(String.Format("The key must be {0} bits long but is {1} bits long.", algorithm.KeySize.ToString(), (key.Length * 8).ToString()))
            End If
            algorithm.Key = key
            algorithm.IV = DeriveIv(key, algorithm.BlockSize)
            algorithm.Mode = CipherMode.CBC
            algorithm.Padding = PaddingMode.ISO10126
            result = algorithm
        Catch ex As ConfigurationFailedException
            Throw New ConfigurationFailedException("The cipher could not be created.", ex)
        Catch ex As Exception
            Throw New ChainedException("The cipher could not be created.", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Hashes the key with SHA-512 and folds the 64-byte hash into an IV of sizeInBits/8 bytes by
    ''' XOR-ing consecutive chunks. For a 128-bit block, length is 16 and chunkSize is 4, so iv(i)
    ''' is hash(4i) Xor hash(4i+1) Xor hash(4i+2) Xor hash(4i+3).
    ''' </summary>
    Private Function DeriveIv(key As Byte(), sizeInBits As Integer) As Byte()
        Dim index As Integer
        Dim iv As Byte()
        Dim offset As Integer
        Dim length As Integer
        Dim hash As Byte()
        Dim chunkSize As Integer
        Dim result As Byte()
        ' The size must be a whole number of bytes and no larger than the 512-bit hash, because
        ' each IV byte draws on at least one hash byte.
        If (sizeInBits And 7) = 0 And sizeInBits <= 512 Then
            length = CInt(sizeInBits / 8)
            Using sha As SHA512 = SHA512.Create()
                hash = sha.ComputeHash(key)
                iv = New Byte(length - 1) {}
                chunkSize = CInt(hash.Length / length)
                For index = 0 To length - 1
                    iv(index) = hash(index * chunkSize)
                    For offset = 1 To chunkSize - 1
                        iv(index) = iv(index) Xor hash(index * chunkSize + offset)
                    Next
                Next
                result = iv
            End Using
        Else
            Throw New ChainedException(String.Format("A block size of {0} bits is not supported.", sizeInBits.ToString()))
        End If
        Return result
    End Function

    ''' <summary>
    ''' _disposed is set even when disposing is False, so a later call never disposes the cipher; a
    ''' call with False skips disposing it entirely.
    ''' </summary>
    Protected Overridable Sub ReleaseResources(disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                _cipher.Dispose()
            End If
        End If
        _disposed = True
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        ReleaseResources(True)
    End Sub
End Class
