Imports System.Security.Cryptography

Friend NotInheritable Class HmacSigner
    Implements IHmacSigner, IDisposable

    ''' <summary>
    ''' Only the Key of this algorithm is used, as the HMAC-SHA512 secret; Dispose leaves the
    ''' algorithm itself undisposed.
    ''' </summary>
    Private _algorithm As SymmetricAlgorithm

    Friend Sub New(algorithm As SymmetricAlgorithm)
        _algorithm = algorithm
    End Sub

    Friend Function Separator() As Char Implements ISignatureCreator.Separator, ISignatureVerifier.Separator
        Return "¶"c
    End Function

    Friend Function ComputeSignature(value As String) As String Implements ISignatureCreator.ComputeSignature
        Dim result As String
        Using hmac As New HMACSHA512(_algorithm.Key)
            ' Any separator character in the encoded hash is replaced by a space, so a signature
            ' can never contain the separator that joins it to its value.
            result = ByteConverter.Convert(hmac.ComputeHash(ByteConverter.Convert(value))).Replace("¶"c, " "c)
        End Using
        Return result
    End Function

    Friend Function VerifySignature(value As String, signature As String) As Boolean Implements ISignatureVerifier.VerifySignature
        ' Recomputes the signature and compares the strings, so verification relies on
        ' ComputeSignature producing the same text for the same key and value.
        Return ComputeSignature(value).Equals(signature)
    End Function

    Friend Function ComputeRawHmac(value As String) As Byte()
        Dim result As Byte()
        Using hmac As New HMACSHA512(_algorithm.Key)
            result = hmac.ComputeHash(ByteConverter.Convert(value))
        End Using
        Return result
    End Function

    Friend Function VerifyRawHmac(value As String, mac As Byte()) As Boolean
        ' A missing MAC counts as a mismatch rather than an error.
        If mac Is Nothing Then
            Return False
        End If
        Return ComputeRawHmac(value).SequenceEqual(mac)
    End Function

    Friend Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
