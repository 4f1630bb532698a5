Imports System.IO
Imports LicenseClient.Contracts.Crypto.ExLogger

Namespace Crypto.DataStore

	''' <summary>
	''' The Cryptofunctions of BasicIO.
	''' </summary>
	''' <remarks></remarks>
	Friend Module BasicIO_Crypt

#Region "SaveFile"
		''' <summary>
		''' Saves the given string to HDD.
		''' </summary>
		''' <param name="data">The data that should be saved as string.</param>
		''' <param name="fileName">The fullname of the location where the file is saved.</param>
		''' <param name="lex">Error logger.</param>
		''' <remarks></remarks>
		Friend Sub SaveFile(ByVal data As String, ByVal fileName As String, ByRef lex As LoggerException_PlainText)
			Dim ex As IOException = Nothing
			Contracts.BasicIO.SaveFile(data, fileName, ex)
			If ex IsNot Nothing Then lex = New LoggerException_PlainText(ex.Message, ex)
		End Sub
#End Region

#Region "LoadFile"
		''' <summary>
		''' Loads the given file as a string.
		''' </summary>
		''' <param name="fileName">The fullname and extension of the file.</param>
		''' <param name="lex">Error logger.</param>
		''' <returns>Data of the file as string.</returns>
		''' <remarks></remarks>
		Friend Function LoadFile(ByVal fileName As String, ByRef lex As LoggerException_PlainText) As String
			Dim ex As IOException = Nothing
			Dim data = Contracts.BasicIO.LoadFile(fileName, ex)
			If ex IsNot Nothing Then
				If GetType(FileNotFoundException).IsAssignableFrom(ex.GetType) Then
					lex = New LoggerException_FileNotFound(DirectCast(ex, FileNotFoundException))
					Return data
				Else
					lex = New LoggerException_PlainText(ex.Message, ex)
				End If
			End If

			Return data
		End Function
#End Region

#Region "Load/SaveCry_PlainText"
		''' <summary>
		''' Loads & Decrypts the given file.
		''' </summary>
		''' <param name="hddCrypter">Decription function.</param>
		''' <param name="fileName">The fullname and extension of the file.</param>
		''' <param name="lex">Error logger.</param>
		''' <returns>Data of the file as string.</returns>
		''' <remarks></remarks>
		Friend Function LoadCry_PlainText(ByVal hddCrypter As Core.IDecrypter, ByVal fileName As String, ByRef lex As LoggerException_PlainText) As String
			Dim rawData = LoadFile(fileName, lex)
			If lex IsNot Nothing Then Return Nothing
			Return ReadCry_PlainText(hddCrypter, rawData, lex)
		End Function

		''' <summary>
		''' Encrypts and saves the given file.
		''' </summary>
		''' <param name="hddCrypter">Encryption function.</param>
		''' <param name="data">The data as string.</param>
		''' <param name="fileName">The fullname of the location where the file is saved.</param>
		''' <param name="lex">Error logger.</param>
		''' <remarks></remarks>
		Friend Sub SaveCry_PlainText(ByVal hddCrypter As Core.IEncrypter, ByVal data As String, ByVal fileName As String, ByRef lex As LoggerException_PlainText)
			Dim encData = WriteCry_PlainText(hddCrypter, data, lex)
			If lex IsNot Nothing Then Exit Sub
			SaveFile(encData, fileName, lex)
		End Sub
#End Region

#Region "Read/WriteCry_PlainText"
		''' <summary>
		''' Decrypts the given String.
		''' </summary>
		''' <param name="hddCrypter">Decription function.</param>
		''' <param name="rawData">The encrypted data as string.</param>
		''' <param name="lex">Error logger.</param>
		''' <returns>Decrypted string.</returns>
		''' <remarks></remarks>
		Friend Function ReadCry_PlainText(ByVal hddCrypter As Core.IDecrypter, ByVal rawData As String, ByRef lex As LoggerException_PlainText) As String
			Dim data = hddCrypter.Decrypt(rawData, lex)
			If lex IsNot Nothing Then Return Nothing
			Return data
		End Function

		''' <summary>
		''' Encrypts the given String.
		''' </summary>
		''' <param name="hddCrypter">Encryption function.</param>
		''' <param name="rawData">The data as string.</param>
		''' <param name="lex">Error logger.</param>
		''' <returns>Encrypted string.</returns>
		''' <remarks></remarks>
		Friend Function WriteCry_PlainText(ByVal hddCrypter As Core.IEncrypter, ByVal rawData As String, ByRef lex As LoggerException_PlainText) As String
			Dim data = hddCrypter.Encrypt(rawData, lex)
			If lex IsNot Nothing Then Return Nothing
			Return data
		End Function
#End Region

#Region "Load/SaveCry_Object"
		''' <summary>
		''' Loads, decrypts and constructs an object of type (<typeparamref name="T"/>) with the ToTree-Constructor.
		''' </summary>
		''' <typeparam name="T">The type of the object that should be constructed.</typeparam>
		''' <typeparam name="C">Return type of ToTree</typeparam>
		''' <param name="constructor">The ToTree-Constructor that is used to construct the object from a FromTree-structure.</param>
		''' <param name="hddCrypter">Decription function.</param>
		''' <param name="fileName">The fullname and extension of the file.</param>
		''' <param name="lex">Error logger.</param>
		''' <returns>The successfully constructed class of type (<typeparamref name="T"/>)</returns>
		Friend Function LoadCry_Object(Of T, C As Contracts.ISerializer(Of T))(ByVal constructor As C,
		                                                                       ByVal hddCrypter As Core.IDecrypter,
		                                                                       ByVal fileName As String,
		                                                                       ByRef lex As LoggerException_PlainText) As T
			Dim rawData = LoadCry_PlainText(hddCrypter, fileName, lex)
			If lex IsNot Nothing Then Return Nothing

			Return Construct_Object(Of T, C)(constructor, rawData, lex)
		End Function

		''' <summary>
		''' Encrypts and saves the given object of type (<typeparamref name="T"/>) with the ToTree-Constructor.
		''' </summary>
		''' <typeparam name="T">The type of the object that should be saved.</typeparam>
		''' <typeparam name="C">Return type of ToTree</typeparam>
		''' <param name="constructor">The ToTree-Constructor that is used to serialize the object.</param>
		''' <param name="hddCrypter">Encryption function.</param>
		''' <param name="fileName">The fullname of the location where the file is saved.</param>
		''' <param name="lex">Error logger.</param>
		Friend Sub SaveCry_Object(Of T, C As Contracts.ISerializer(Of T))(ByVal constructor As C,
		                                                                  ByVal hddCrypter As Core.ICryptoProvider,
		                                                                  ByVal obj As T,
		                                                                  ByVal fileName As String,
		                                                                  ByRef lex As LoggerException_PlainText)

			Dim rawData = Serialize_Object(Of T, C)(constructor, obj, lex)
			If lex IsNot Nothing Then Exit Sub

			SaveCry_PlainText(hddCrypter, rawData, fileName, lex)
		End Sub
#End Region

#Region "Read/WriteCry_Object"
		''' <summary>
		''' Decrypts and constructs an object of type (<typeparamref name="T"/>) with the ToTree-Constructor.
		''' </summary>
		''' <typeparam name="T">The type of the object that should be constructed.</typeparam>
		''' <typeparam name="C">Return type of ToTree</typeparam>
		''' <param name="constructor">The ToTree-Constructor that is used to construct the object from a FromTree-structure.</param>
		''' <param name="hddCrypter">Decription function.</param>
		''' <param name="data">The encrypted data as string.</param>
		''' <param name="lex">Error logger.</param>
		''' <returns>The successfully constructed class of type (<typeparamref name="T"/>)</returns>
		Friend Function ReadCry_Object(Of T, C As Contracts.ISerializer(Of T))(ByVal constructor As C,
		                                                                        ByVal hddCrypter As Core.ICryptoProvider,
		                                                                        ByVal data As String,
		                                                                        ByRef lex As LoggerException_PlainText) As T
			Dim rawData = ReadCry_PlainText(hddCrypter, data, lex)
			If lex IsNot Nothing Then Return Nothing

			Return Construct_Object(Of T, C)(constructor, rawData, lex)
		End Function

		''' <summary>
		''' Encrypts and serializes the given object of type (<typeparamref name="T"/>) with the ToTree-Constructor.
		''' </summary>
		''' <typeparam name="T">The type of the object that should be saved.</typeparam>
		''' <typeparam name="C">Return type of ToTree</typeparam>
		''' <param name="constructor">The ToTree-Constructor that is used to serialize the object.</param>
		''' <param name="hddCrypter">Encryption function.</param>
		''' <param name="lex">Error logger.</param>
		''' <returns>The encrypted data as string.</returns>
		Friend Function WriteCry_Object(Of T, C As Contracts.ISerializer(Of T))(ByVal constructor As C,
		                                                                        ByVal hddCrypter As Core.IEncrypter,
		                                                                        ByVal obj As T,
		                                                                        ByRef lex As LoggerException_PlainText) As String
			Dim rawData = Serialize_Object(Of T, C)(constructor, obj, lex)
			If lex IsNot Nothing Then Return Nothing

			Return WriteCry_PlainText(hddCrypter, rawData, lex)
		End Function
#End Region

#Region "Construct_Object"
		''' <summary>
		''' Constructs an object of type (<typeparamref name="T"/>) with the ToTree-Constructor.
		''' </summary>
		''' <typeparam name="T">The type of the object that should be constructed.</typeparam>
		''' <typeparam name="C">Return type of ToTree</typeparam>
		''' <param name="constructor">The ToTree-Constructor that is used to construct the object from a FromTree-structure.</param>
		''' <param name="rawData">The raw data as string that should be parsed.</param>
		''' <param name="lex">Error logger.</param>
		''' <returns>The successfully constructed class of type (<typeparamref name="T"/>)</returns>
		Friend Function Construct_Object(Of T, C As Contracts.ISerializer(Of T))(ByVal constructor As C,
		                                                                         ByVal rawData As String,
		                                                                         ByRef lex As LoggerException_PlainText) As T
			Try
				Return constructor.FromTag(TagParser.ParseString(rawData))
			Catch ex As Exception
				lex = New LoggerException_PlainText($"Could not construct {GetType(T).ToString}.", ex)
				Return Nothing
			End Try
		End Function
#End Region

#Region "Serialize_Object"
		''' <summary>
		''' Serializes the given object of type (<typeparamref name="T"/>) with the ToTree-Constructor.
		''' </summary>
		''' <typeparam name="T">The type of the object that should be saved.</typeparam>
		''' <typeparam name="C">Return type of ToTree</typeparam>
		''' <param name="constructor">The ToTree-Constructor that is used to serialize the object.</param>
		''' <param name="obj">The object that should be serialized.</param>
		''' <param name="lex">Error logger.</param>
		''' <returns>The data as a string.</returns>
		Friend Function Serialize_Object(Of T, C As Contracts.ISerializer(Of T))(ByVal constructor As C,
		                                                                         ByVal obj As T,
		                                                                         ByRef lex As LoggerException_PlainText) As String
			Try
				Return TagEditor.ConvertToString(constructor.ToTag(obj))
			Catch ex As Exception
				lex = New LoggerException_PlainText($"Could not Serialize {GetType(T).ToString}.", ex)
				Return Nothing
			End Try
		End Function
#End Region

#Region "Load/SaveCry_StringObject"
		''' <summary>
		''' Loads, decrypts and constructs an object of type (<typeparamref name="T"/>) with the ToTree-Constructor.
		''' </summary>
		''' <typeparam name="T">The type of the object that should be constructed.</typeparam>
		''' <param name="constructor">The ToTree-Constructor that is used to construct the object from a FromTree-structure.</param>
		''' <param name="hddCrypter">Decription function.</param>
		''' <param name="fileName">The fullname and extension of the file.</param>
		''' <param name="lex">Error logger.</param>
		''' <returns>The successfully constructed class of type (<typeparamref name="T"/>)</returns>
		Friend Function LoadCry_StringObject(Of T)(ByVal constructor As IStringSerializer.FromData(Of T),
		                                           ByVal hddCrypter As Core.IDecrypter,
		                                           ByVal fileName As String,
		                                           ByRef lex As LoggerException_PlainText) As T
			Dim rawData = LoadCry_PlainText(hddCrypter, fileName, lex)
			If lex IsNot Nothing Then Return Nothing

			Return Construct_StringObject(Of T)(constructor, rawData, lex)
		End Function

		''' <summary>
		''' Encrypts and saves the given object of type (<typeparamref name="T"/>) with the ToTree-Constructor.
		''' </summary>
		''' <typeparam name="T">The type of the object that should be saved.</typeparam>
		''' <param name="serializer">The ToTree-Constructor that is used to serialize the object.</param>
		''' <param name="hddCrypter">Encryption function.</param>
		''' <param name="fileName">The fullname of the location where the file is saved.</param>
		''' <param name="lex">Error logger.</param>
		Friend Sub SaveCry_StringObject(Of T)(ByVal serializer As IStringSerializer.ToData(Of T),
		                                      ByVal hddCrypter As Core.ICryptoProvider,
		                                      ByVal obj As T,
		                                      ByVal fileName As String,
		                                      ByRef lex As LoggerException_PlainText)

			Dim rawData = Serialize_StringObject(Of T)(serializer, obj, lex)
			If lex IsNot Nothing Then Exit Sub

			SaveCry_PlainText(hddCrypter, rawData, fileName, lex)
		End Sub
#End Region

#Region "Read/WriteCry_StringObject"
		''' <summary>
		''' Decrypts and constructs an object of type (<typeparamref name="T"/>) with the ToTree-Constructor.
		''' </summary>
		''' <typeparam name="T">The type of the object that should be constructed.</typeparam>
		''' <param name="constructor">The constructor that is used to construct the object from a FromTree-structure.</param>
		''' <param name="hddCrypter">Decription function.</param>
		''' <param name="data">The encrypted data as string.</param>
		''' <param name="lex">Error logger.</param>
		''' <returns>The successfully constructed class of type (<typeparamref name="T"/>)</returns>
		Friend Function ReadCry_StringObject(Of T)(ByVal constructor As IStringSerializer.FromData(Of T),
		                                           ByVal hddCrypter As Core.ICryptoProvider,
		                                           ByVal data As String,
		                                           ByRef lex As LoggerException_PlainText) As T
			Dim rawData = ReadCry_PlainText(hddCrypter, data, lex)
			If lex IsNot Nothing Then Return Nothing

			Return Construct_StringObject(Of T)(constructor, rawData, lex)
		End Function

		''' <summary>
		''' Encrypts and serializes the given object of type (<typeparamref name="T"/>) with the ToTree-Constructor.
		''' </summary>
		''' <typeparam name="T">The type of the object that should be saved.</typeparam>
		''' <param name="serializer">The ToTree-Constructor that is used to serialize the object.</param>
		''' <param name="hddCrypter">Encryption function.</param>
		''' <param name="lex">Error logger.</param>
		''' <returns>The encrypted data as string.</returns>
		Friend Function WriteCry_StringObject(Of T)(ByVal serializer As IStringSerializer.ToData(Of T),
		                                            ByVal hddCrypter As Core.IEncrypter,
		                                            ByVal obj As T,
		                                            ByRef lex As LoggerException_PlainText) As String
			Dim rawData = Serialize_StringObject(Of T)(serializer, obj, lex)
			If lex IsNot Nothing Then Return Nothing

			Return WriteCry_PlainText(hddCrypter, rawData, lex)
		End Function
#End Region

#Region "Construct_Object"
		''' <summary>
		''' Constructs an object of type (<typeparamref name="T"/>) with the ToTree-Constructor.
		''' </summary>
		''' <typeparam name="T">The type of the object that should be constructed.</typeparam>
		''' <param name="constructor">The constructor that is used to construct the object from a FromTree-structure.</param>
		''' <param name="rawData">The raw data as string that should be parsed.</param>
		''' <param name="lex">Error logger.</param>
		''' <returns>The successfully constructed class of type (<typeparamref name="T"/>)</returns>
		Friend Function Construct_StringObject(Of T)(ByVal constructor As IStringSerializer.FromData(Of T),
		                                             ByVal rawData As String,
		                                             ByRef lex As LoggerException_PlainText) As T
			Try
				Return constructor.Invoke(rawData)
			Catch ex As Exception
				lex = New LoggerException_PlainText($"Could not construct {GetType(T).ToString}.", ex)
				Return Nothing
			End Try
		End Function
#End Region

#Region "Serialize_Object"
		''' <summary>
		''' Serializes the given object of type (<typeparamref name="T"/>) with the serializer function.
		''' </summary>
		''' <typeparam name="T">The type of the object that should be saved.</typeparam>
		''' <param name="serializer">The serialize function that is used to serialize the object.</param>
		''' <param name="obj">The object that should be serialized.</param>
		''' <param name="lex">Error logger.</param>
		''' <returns>The data as a string.</returns>
		Friend Function Serialize_StringObject(Of T)(ByVal serializer As IStringSerializer.ToData(Of T),
		                                             ByVal obj As T,
		                                             ByRef lex As LoggerException_PlainText) As String
			Try
				Return serializer.Invoke(obj)
			Catch ex As Exception
				lex = New LoggerException_PlainText($"Could not Serialize {GetType(T).ToString}.", ex)
				Return Nothing
			End Try
		End Function
#End Region
	End Module
End Namespace
