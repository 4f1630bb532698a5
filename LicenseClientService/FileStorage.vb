''' <summary>
''' Saves and loads text files and moves values through serialize, encode and decode steps. Failures
''' are reported through a ByRef LicenseException instead of being thrown. Each composite method
''' checks err after every step, then skips the remaining steps and returns Nothing once err is set.
''' No method resets err, so callers must pass it in as Nothing; a value already set on entry makes
''' the composite methods stop early. Store methods serialize, encode and write. Export methods
''' serialize and encode, then return the text.
''' </summary>
Friend Module FileStorage

    ''' <summary>
    ''' Only an IOException reported by the helper becomes err; on success, err is left untouched.
    ''' </summary>
    Friend Sub SaveFile(ByVal content As String, ByVal path As String, ByRef err As LicenseException)
        Dim ioError As IO.IOException = Nothing
        FileHelper.TryWriteAllText(content, path, ioError)
        If ioError IsNot Nothing Then
            err = New LicenseException(ioError.Message, ioError)
        End If
    End Sub

    ''' <summary>
    ''' Returns whatever the helper read, even when the read failed.
    ''' </summary>
    Friend Function LoadFile(ByVal path As String, ByRef err As LicenseException) As String
        Dim ioError As IO.IOException = Nothing
        Dim content As String = FileHelper.TryReadAllText(path, ioError)
        If ioError IsNot Nothing Then
            ' A missing file, including any subclass of FileNotFoundException, becomes a
            ' FileNotFoundError so callers can tell it apart. Any other IO error becomes a plain
            ' LicenseException.
            If GetType(IO.FileNotFoundException).IsAssignableFrom(ioError.GetType()) Then
                err = New FileNotFoundError(DirectCast(ioError, IO.FileNotFoundException))
                Return content
            End If
            err = New LicenseException(ioError.Message, ioError)
        End If
        Return content
    End Function

    ''' <summary>
    ''' Reads the file, then decodes its contents with the loader; a read error skips the decoding.
    ''' </summary>
    Friend Function LoadFileViaLoader(ByVal loader As IReader2, ByVal path As String, ByRef err As LicenseException) As String
        Dim result As String
        Dim content As String = LoadFile(path, err)
        If err IsNot Nothing Then
            result = Nothing
        Else
            result = ReadTextViaLoader(loader, content, err)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Encodes first and writes only if encoding succeeded, so a failed encode leaves the file as
    ''' it was.
    ''' </summary>
    Friend Sub SaveFileViaHandle(ByVal handle As CipherBase, ByVal text As String, ByVal path As String, ByRef err As LicenseException)
        Dim content As String = ReadTextViaHandle(handle, text, err)
        If err Is Nothing Then
            SaveFile(content, path, err)
        End If
    End Sub

    Friend Function ReadTextViaLoader(ByVal loader As IReader2, ByVal text As String, ByRef err As LicenseException) As String
        Dim result As String
        Dim decoded As String = loader.Decode(text, err)
        If err IsNot Nothing Then
            result = Nothing
        Else
            result = decoded
        End If
        Return result
    End Function

    ''' <summary>
    ''' Despite its name, this encodes the text with the cipher handle. ReadTextViaLoader is the
    ''' decoding counterpart.
    ''' </summary>
    Friend Function ReadTextViaHandle(ByVal handle As CipherBase, ByVal text As String, ByRef err As LicenseException) As String
        Dim result As String
        Dim encoded As String = handle.Encode(text, err)
        If err IsNot Nothing Then
            result = Nothing
        Else
            result = encoded
        End If
        Return result
    End Function

    Friend Sub StoreSerializedValue(Of T, C As Converter3(Of T))(ByVal converter As C, ByVal target As Channel, ByVal value As T, ByVal path As String, ByRef err As LicenseException)
        Dim text As String = SerializeValue(Of T, C)(converter, value, err)
        If err Is Nothing Then
            ' The target must be a CipherBase. Any other Channel throws InvalidCastException here,
            ' outside the err convention.
            SaveFileViaHandle(DirectCast(target, CipherBase), text, path, err)
        End If
    End Sub

    Friend Function ExportSerializedValue(Of T, C As Converter3(Of T))(ByVal converter As C, ByVal handle As CipherBase, ByVal value As T, ByRef err As LicenseException) As String
        Dim result As String
        Dim text As String = SerializeValue(Of T, C)(converter, value, err)
        If err IsNot Nothing Then
            result = Nothing
        Else
            result = ReadTextViaHandle(handle, text, err)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Parses the text into a node tree and hands it to the converter. An exception from either
    ''' step is wrapped with the target type in its message, and the default of T is returned.
    ''' </summary>
    Friend Function ParseValue(Of T, C As Converter3(Of T))(ByVal converter As C, ByVal text As String, ByRef err As LicenseException) As T
        Dim result As T
        Try
            result = converter.Deserialize(TreeParser.ParseText(text))
        Catch ex As Exception
            err = New LicenseException(String.Format(StringTable.GetText(1223381693), GetType(T)), ex)
            result = Nothing
        End Try
        Return result
    End Function

    ''' <summary>
    ''' CellConverter renders the converter's node as text; errors are wrapped the same way as in
    ''' ParseValue.
    ''' </summary>
    Friend Function SerializeValue(Of T, C As Converter3(Of T))(ByVal converter As C, ByVal value As T, ByRef err As LicenseException) As String
        Dim result As String
        Try
            result = CellConverter.Convert(converter.Serialize(value))
        Catch ex As Exception
            err = New LicenseException(String.Format(StringTable.GetText(1223381660), GetType(T)), ex)
            result = Nothing
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Same flow as StoreSerializedValue, but a delegate produces the text directly, without a node
    ''' tree.
    ''' </summary>
    Friend Sub StoreDelegatedValue(Of T)(ByVal converter As ConverterDelegates.ByteToStringConverter(Of T), ByVal target As Channel, ByVal value As T, ByVal path As String, ByRef err As LicenseException)
        Dim text As String = SerializeDelegatedValue(Of T)(converter, value, err)
        If err Is Nothing Then
            SaveFileViaHandle(DirectCast(target, CipherBase), text, path, err)
        End If
    End Sub

    Friend Function ExportDelegatedValue(Of T)(ByVal converter As ConverterDelegates.ByteToStringConverter(Of T), ByVal handle As CipherBase, ByVal value As T, ByRef err As LicenseException) As String
        Dim result As String
        Dim text As String = SerializeDelegatedValue(Of T)(converter, value, err)
        If err IsNot Nothing Then
            result = Nothing
        Else
            result = ReadTextViaHandle(handle, text, err)
        End If
        Return result
    End Function

    Friend Function ParseDelegatedValue(Of T)(ByVal converter As ConverterDelegates.StringToValueConverter(Of T), ByVal text As String, ByRef err As LicenseException) As T
        Dim result As T
        Try
            result = converter.Invoke(text)
        Catch ex As Exception
            err = New LicenseException(String.Format(StringTable.GetText(1223381693), GetType(T)), ex)
            result = Nothing
        End Try
        Return result
    End Function

    Friend Function SerializeDelegatedValue(Of T)(ByVal converter As ConverterDelegates.ByteToStringConverter(Of T), ByVal value As T, ByRef err As LicenseException) As String
        Dim result As String
        Try
            result = converter.Invoke(value)
        Catch ex As Exception
            err = New LicenseException(String.Format(StringTable.GetText(1223381660), GetType(T)), ex)
            result = Nothing
        End Try
        Return result
    End Function

End Module
