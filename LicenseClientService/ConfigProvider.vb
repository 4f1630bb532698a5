Friend Module ConfigProvider

    ''' <summary>Bytes (keys, hashes, tokens) as comparable text: Base64.</summary>
    Friend Function Transcode(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes)
    End Function

End Module
