Namespace Crypto.Core

    Friend Class RandomProvider

        ''' <summary>
        ''' Created once in the constructor and reused by every call.
        ''' </summary>
        Private _Rng As System.Security.Cryptography.RandomNumberGenerator

#Region "Get_RandomString"

        ''' <summary>
        ''' Fills a new array of count bytes from the cryptographic generator. A count of 0 gives an
        ''' empty array.
        ''' </summary>
        Friend Function GetRandomBytes(count As Integer) As Byte()
            Dim retVal As Byte() = New Byte(count - 1) {}
            _Rng.GetBytes(retVal)
            Return retVal
        End Function

        ''' <summary>
        ''' The default length is 32 random bytes before Base64 conversion.
        ''' </summary>
        Friend Function GetRandomString() As String
            Return Converter.ByteToBase64(GetRandomBytes(32))
        End Function

        Friend Function GetRandomString(count As Integer) As String
            Return Converter.ByteToBase64(GetRandomBytes(count))
        End Function

#End Region

#Region "New"

        Friend Sub New()
            _InitRandom()
        End Sub

#End Region

#Region "Init"

        Private Sub _InitRandom()
            _Rng = System.Security.Cryptography.RandomNumberGenerator.Create()
        End Sub

#End Region

    End Class

End Namespace
