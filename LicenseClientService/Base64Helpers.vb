''' <summary>
''' Two Base64 helpers that share one converter built on Convert.ToBase64String. The Sub hands data
''' and key to FileStorage.StoreDelegatedValue, and the Function returns the string from
''' FileStorage.ExportDelegatedValue. Both pass failure ByRef.
''' </summary>
Friend Module Base64Helpers

    Friend Sub EncodeBase64(channel As Channel, data As Byte(), key As String, ByRef failure As LicenseException)
        FileStorage.StoreDelegatedValue(Of Byte())(New ConverterDelegates.ByteToStringConverter(Of Byte())(AddressOf Convert.ToBase64String), channel, data, key, failure)
    End Sub

    Friend Function EncodeBase64(channel As Channel, data As Byte(), ByRef failure As LicenseException) As String
        Return FileStorage.ExportDelegatedValue(Of Byte())(New ConverterDelegates.ByteToStringConverter(Of Byte())(AddressOf Convert.ToBase64String), channel, data, failure)
    End Function

End Module
