' Wraps one RandomNumberGenerator, created when the object is constructed, to produce arrays of
' random bytes and hexadecimal tokens built from those bytes.
Imports System.Security.Cryptography

Friend NotInheritable Class SecureRandomSource
    Friend Sub New()
        InitializeGenerator()
    End Sub

    Friend Function GenerateBytes(count As Integer) As Byte()
        Dim data = New Byte(count - 1) {}
        rnd.GetBytes(data)
        Return data
    End Function

    Friend Function GenerateToken() As String
        Return TextCodec.ToHexadecimalString(GenerateBytes(32))
    End Function

    ''' <summary>
    ''' The length counts random bytes drawn, not characters in the returned string.
    ''' </summary>
    Friend Function GenerateTokenOfLength(length As Integer) As String
        Return TextCodec.ToHexadecimalString(GenerateBytes(length))
    End Function

    Private Sub InitializeGenerator()
        rnd = RandomNumberGenerator.Create()
    End Sub

    Private rnd As RandomNumberGenerator
End Class
