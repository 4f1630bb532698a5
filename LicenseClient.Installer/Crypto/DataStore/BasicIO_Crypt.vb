Namespace Crypto.DataStore

    Friend Module BasicIO_Crypt

#Region "Load and Save File"

        ''' <summary>
        ''' Wraps BasicIO.SaveFile, turning its IOException into a LoggerException_PlainText with
        ''' the same message. lex is left untouched on success.
        ''' </summary>
        Friend Sub SaveFile(data As String, fileName As String, ByRef lex As ExLogger.LoggerException_PlainText)

            '"Create the file."
            Dim ex As IO.IOException = Nothing
            BasicIO.SaveFile(data, fileName, ex)

            If Not ex Is Nothing Then
                lex = New ExLogger.LoggerException_PlainText(ex.Message, ex)
            End If

        End Sub

        ''' <summary>
        ''' Returns whatever BasicIO.LoadFile returned even on failure, so callers must test lex and
        ''' not the result.
        ''' </summary>
        Friend Function LoadFile(fileName As String, ByRef lex As ExLogger.LoggerException_PlainText) As String
            Dim ex As IO.IOException = Nothing
            Dim retVal As String = BasicIO.LoadFile(fileName, ex)

            If Not ex Is Nothing Then
                ' IsAssignableFrom also matches subclasses of FileNotFoundException. A missing
                ' file gets its own exception type so callers can tell it apart from other IO
                ' failures.
                If GetType(IO.FileNotFoundException).IsAssignableFrom(ex.GetType()) Then
                    lex = New ExLogger.LoggerException_FileNotFound(DirectCast(ex, IO.FileNotFoundException))
                    Return retVal

                Else
                    lex = New ExLogger.LoggerException_PlainText(ex.Message, ex)
                    Return retVal
                End If
            End If

            Return retVal

        End Function

#End Region

#Region "LoadCry_PlainText"

        ''' <summary>
        ''' Every chained method in this module treats a non-Nothing lex as failure of an earlier
        ''' stage, so lex must be Nothing on entry, or the first check stops the chain.
        ''' </summary>
        Friend Function LoadCry_PlainText(hddCrypter As Core.IDecrypter, fileName As String, ByRef lex As ExLogger.LoggerException_PlainText) As String

            Dim RawData As String = LoadFile(fileName, lex) 'logging done in function
            ' Stops before decryption if the file could not be read.
            If Not lex Is Nothing Then Return Nothing Else Return ReadCry_PlainText(hddCrypter, RawData, lex)

        End Function

#End Region

#Region "SaveCry_PlainText"

        ''' <summary>
        ''' Encrypts first and writes the file only if encryption succeeded, so a failed encryption
        ''' never calls SaveFile.
        ''' </summary>
        Friend Sub SaveCry_PlainText(hddCrypter As Core.IEncrypter, data As String, fileName As String, ByRef lex As ExLogger.LoggerException_PlainText)

            Dim WriteData As String = WriteCry_PlainText(hddCrypter, data, lex) 'logging done in function
            If lex Is Nothing Then SaveFile(WriteData, fileName, lex)

        End Sub

#End Region

#Region "Read_Cry_PlainText"

        Friend Function ReadCry_PlainText(hddCrypter As Core.IDecrypter, rawData As String, ByRef lex As ExLogger.LoggerException_PlainText) As String
            ' The check done here depends on the provider: with SymCryptoProvider this both
            ' decrypts and verifies the HMAC prefix.
            Dim Data As String = hddCrypter.Decrypt(rawData, lex) 'logging done in function
            If Not lex Is Nothing Then Return Nothing Else Return Data
        End Function

#End Region

#Region "WriteCry_PlainText"

        Friend Function WriteCry_PlainText(hddCrypter As Core.IEncrypter, rawData As String, ByRef lex As ExLogger.LoggerException_PlainText) As String

            Dim Data As String = hddCrypter.Encrypt(rawData, lex) 'logging done in function
            If Not lex Is Nothing Then Return Nothing Else Return Data

        End Function

#End Region

#Region "LoadCry_Object"

        ''' <summary>
        ''' Load order is read file, decrypt and verify, parse tags, build object. The first failing
        ''' stage sets lex and the remaining stages are skipped.
        ''' </summary>
        Friend Function LoadCry_Object(Of T, C As ISerializer(Of T))(constructor As C, hddCrypter As Core.IDecrypter, fileName As String, ByRef lex As ExLogger.LoggerException_PlainText) As T
            Dim LoadData = LoadCry_PlainText(hddCrypter, fileName, lex)

            If Not lex Is Nothing Then
                ' Returning Nothing from a generic function gives T's default value, for example 0
                ' for Integer, so lex is the only reliable failure signal.
                Return Nothing
            Else
                Return Construct_Object(Of T, C)(constructor, LoadData, lex)
            End If

        End Function

#End Region

#Region "SaveCry_Object"

        ''' <summary>
        ''' Save order mirrors loading: serialize to a tag string, encrypt, write. Nothing is
        ''' written if serializing fails.
        ''' </summary>
        Friend Sub SaveCry_Object(Of T, C As ISerializer(Of T))(constructor As C, hddCrypter As Core.ICryptoProvider, obj As T, fileName As String, ByRef lex As ExLogger.LoggerException_PlainText)

            Dim Data = Serialize_Object(Of T, C)(constructor, obj, lex)
            If lex Is Nothing Then SaveCry_PlainText(hddCrypter, Data, fileName, lex)

        End Sub

#End Region

#Region "ReadCry_Object"

        ''' <summary>
        ''' Like LoadCry_Object, but takes already-read ciphertext instead of a file name.
        ''' </summary>
        Friend Function ReadCry_Object(Of T, C As ISerializer(Of T))(constructor As C, hddCrypter As Core.ICryptoProvider, data As String, ByRef lex As ExLogger.LoggerException_PlainText) As T
            Dim ReadData = ReadCry_PlainText(hddCrypter, data, lex)

            If Not lex Is Nothing Then
                Return Nothing
            Else
                Return Construct_Object(Of T, C)(constructor, ReadData, lex)
            End If

        End Function

#End Region

#Region "WriteCry_Object"

        ''' <summary>
        ''' Like SaveCry_Object, but returns the Base64 ciphertext instead of writing a file.
        ''' </summary>
        Friend Function WriteCry_Object(Of T, C As ISerializer(Of T))(constructor As C, hddCrypter As Core.IEncrypter, obj As T, ByRef lex As ExLogger.LoggerException_PlainText) As String
            Dim rawdata = Serialize_Object(Of T, C)(constructor, obj, lex)
            If Not lex Is Nothing Then
                Return Nothing
            Else
                Return WriteCry_PlainText(hddCrypter, rawdata, lex)
            End If
        End Function

#End Region

#Region "Construct_Object"

        ''' <summary>
        ''' Any exception from TagParser.ParseString or from FromTag is caught and reported through
        ''' lex with T's name.
        ''' </summary>
        Friend Function Construct_Object(Of T, C As ISerializer(Of T))(constructor As C, rawData As String, ByRef lex As ExLogger.LoggerException_PlainText) As T
            Try
                Return constructor.FromTag(TagParser.ParseString(rawData))
            Catch ex As Exception
                lex = New ExLogger.LoggerException_PlainText($"Could not construct {GetType(T)}.", ex)
                Return Nothing
            End Try
        End Function

#End Region

#Region "Serialize_Object"

        ''' <summary>
        ''' The tag from ToTag is turned into text by TagEditor.ConvertToString, and any exception
        ''' from either call becomes lex.
        ''' </summary>
        Friend Function Serialize_Object(Of T, C As ISerializer(Of T))(constructor As C, obj As T, ByRef lex As ExLogger.LoggerException_PlainText) As String
            Try
                Return TagEditor.ConvertToString(constructor.ToTag(obj))
            Catch ex As Exception
                lex = New ExLogger.LoggerException_PlainText($"Could not Serialize {GetType(T)}.", ex)
                Return Nothing
            End Try
        End Function

#End Region

#Region "LoadCry_StringObject"

        ''' <summary>
        ''' Same chain as LoadCry_Object, but a FromData delegate parses the decrypted text directly
        ''' instead of going through tags.
        ''' </summary>
        Friend Function LoadCry_StringObject(Of T)(constructor As IStringSerializer.FromData(Of T), hddCrypter As Core.IDecrypter, fileName As String, ByRef lex As ExLogger.LoggerException_PlainText) As T

            Dim LoadData = LoadCry_PlainText(hddCrypter, fileName, lex)

            If Not lex Is Nothing Then
                Return Nothing
            Else
                Return Construct_StringObject(Of T)(constructor, LoadData, lex)
            End If

        End Function

#End Region

#Region "SaveCry_StringObject"

        ''' <summary>
        ''' Same order as SaveCry_Object, with a ToData delegate producing the text that gets
        ''' encrypted.
        ''' </summary>
        Friend Sub SaveCry_StringObject(Of T)(serializer As IStringSerializer.ToData(Of T), hddCrypter As Core.ICryptoProvider, obj As T, fileName As String, ByRef lex As ExLogger.LoggerException_PlainText)

            Dim Data = Serialize_StringObject(Of T)(serializer, obj, lex)
            If lex Is Nothing Then SaveCry_PlainText(hddCrypter, Data, fileName, lex)

        End Sub

#End Region

#Region "ReadCry_StringObject"

        ''' <summary>
        ''' Like LoadCry_StringObject, but works on ciphertext already in memory.
        ''' </summary>
        Friend Function ReadCry_StringObject(Of T)(constructor As IStringSerializer.FromData(Of T), hddCrypter As Core.ICryptoProvider, data As String, ByRef lex As ExLogger.LoggerException_PlainText) As T

            Dim ReadData = ReadCry_PlainText(hddCrypter, data, lex)

            If Not lex Is Nothing Then
                Return Nothing
            Else
                Return Construct_StringObject(Of T)(constructor, ReadData, lex)
            End If

        End Function

#End Region

#Region "WriteCry_StringObject"

        ''' <summary>
        ''' Like SaveCry_StringObject, but returns the Base64 ciphertext instead of writing it.
        ''' </summary>
        Friend Function WriteCry_StringObject(Of T)(serializer As IStringSerializer.ToData(Of T), hddCrypter As Core.IEncrypter, obj As T, ByRef lex As ExLogger.LoggerException_PlainText) As String
            Dim rawdata = Serialize_StringObject(Of T)(serializer, obj, lex)
            If Not lex Is Nothing Then
                Return Nothing
            Else
                Return WriteCry_PlainText(hddCrypter, rawdata, lex)
            End If
        End Function

#End Region

#Region "Construct_StringObject"

        ''' <summary>
        ''' Exceptions thrown by the delegate are caught and reported through lex, returning T's
        ''' default.
        ''' </summary>
        Friend Function Construct_StringObject(Of T)(constructor As IStringSerializer.FromData(Of T), rawData As String, ByRef lex As ExLogger.LoggerException_PlainText) As T
            Try
                Return constructor(rawData)
            Catch ex As Exception
                lex = New ExLogger.LoggerException_PlainText($"Could not construct {GetType(T)}.", ex)
                Return Nothing
            End Try
        End Function

#End Region

#Region "Serialize_StringObject"

        ''' <summary>
        ''' Exceptions thrown by the delegate are caught and reported through lex, returning
        ''' Nothing.
        ''' </summary>
        Friend Function Serialize_StringObject(Of T)(serializer As IStringSerializer.ToData(Of T), obj As T, ByRef lex As ExLogger.LoggerException_PlainText) As String
            Try
                Return serializer(obj)
            Catch ex As Exception
                lex = New ExLogger.LoggerException_PlainText($"Could not Serialize {GetType(T)}.", ex)
                Return Nothing
            End Try
        End Function

#End Region

    End Module
End Namespace
