Imports System.Text

''' <summary>Text and byte conversions of the proxy cipher: one text encoding, Base64 and hex.</summary>
Friend Module ByteConverter

    Friend Function ConvertEncoding() As Encoding
        Return Encoding.UTF8
    End Function

    Friend Function ConvertEncoding(value As String) As Byte()
        Return ConvertEncoding().GetBytes(value)
    End Function

    Friend Function Convert(value As String) As Byte()
        Return ConvertEncoding(value)
    End Function

    Friend Function Convert(bytes As Byte()) As String
        Return ConvertEncoding().GetString(bytes)
    End Function

    Friend Function ConvertBytesToBase64(bytes As Byte()) As String
        Return System.Convert.ToBase64String(bytes)
    End Function

    Friend Function ConvertBase64ToBytes(value As String) As Byte()
        Return System.Convert.FromBase64String(value)
    End Function

    Friend Function ToEncodedString(bytes As Byte()) As String
        Return BitConverter.ToString(bytes).Replace("-", String.Empty)
    End Function

End Module
