''' <summary>
''' Lets callers that hold a general Channel use the loader-based reads in FileStorage. A channel
''' that is not an IReader2 throws InvalidCastException at the DirectCast.
''' </summary>
Friend Module FileIoBridge

    Friend Function LoadFromSource(ByVal source As Channel, ByVal path As String, ByRef err As LicenseException) As String
        Return FileStorage.LoadFileViaLoader(DirectCast(source, IReader2), path, err)
    End Function

    Friend Function ReadFromSource(ByVal source As Channel, ByVal text As String, ByRef err As LicenseException) As String
        Return FileStorage.ReadTextViaLoader(DirectCast(source, IReader2), text, err)
    End Function

End Module
