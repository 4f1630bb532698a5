Imports System.Security.Cryptography

Friend NotInheritable Class TokenGenerator

    ''' <summary>
    ''' Created once in the constructor and reused by every GenerateBytes call.
    ''' </summary>
    Private _random As RandomNumberGenerator

    Friend Sub New()
        Initialize()
    End Sub

    Friend Function GenerateBytes(length As Integer) As Byte()
        Dim bytes As Byte() = New Byte(length - 1) {}
        _random.GetBytes(bytes)
        Return bytes
    End Function

    Friend Function GenerateToken() As String
        ' A token is 32 random bytes passed through ByteConverter.ToEncodedString.
        Return ByteConverter.ToEncodedString(GenerateBytes(32))
    End Function

    ''' <summary>
    ''' length counts random bytes, not characters of the returned string.
    ''' </summary>
    Friend Function GenerateString(length As Integer) As String
        Return ByteConverter.ToEncodedString(GenerateBytes(length))
    End Function

    Private Sub Initialize()
        _random = RandomNumberGenerator.Create()
    End Sub
End Class
