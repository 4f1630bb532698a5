Imports System.Security.Cryptography
Imports LicenseClient.Contracts.Crypto.ExLogger

Namespace Crypto.DataStore

	''' <summary>
	''' Does not change after construction; the constructor writes the compiler-generated backing
	''' fields of the ReadOnly properties.
	''' </summary>
	Friend Class MsgCert
		Friend ReadOnly Property Owner As X509Certificates.X509Certificate2
		Friend ReadOnly Property OwnerKey As String
		Friend ReadOnly Property Targets As X509Certificates.X509Certificate2Collection
		Friend ReadOnly Property ProgramID As ID
		Friend ReadOnly Property LoggerKey As Byte()

		Friend Sub New(ByVal owner As X509Certificates.X509Certificate2, ByVal ownerKey As String, ByVal targets As X509Certificates.X509Certificate2Collection, ByVal programID As ID, ByVal loggerKey As Byte())
			_Owner = owner
			_OwnerKey = ownerKey
			_Targets = targets
			_ProgramID = programID
			_LoggerKey = loggerKey
		End Sub
	End Class

	Friend Module Reader_MsgCert
		''' <summary>
		''' This is a field, not a constant, and Load and Save both use it, so changing it changes
		''' both the name read and the name written.
		''' </summary>
		Friend MsgCert_Extension As String = ".msgcert"

		''' <summary>
		''' Appends MsgCert_Extension to fileName, then LoadCry_Object reads the file with
		''' hddCrypter and a MsgCert_Serializer built from logger. Failures are reported through
		''' lex.
		''' </summary>
		Friend Function Load(ByVal hddCrypter As Core.ICryptoProvider,
							 ByVal fileName As String,
							 ByRef logger As LoggerExceptionGenerator,
							 ByRef lex As LoggerException_PlainText) As MsgCert

			Return LoadCry_Object(Of MsgCert, MsgCert_Serializer)(New MsgCert_Serializer(logger),
																 hddCrypter,
																 $"{fileName}{MsgCert_Extension}",
																 lex)
		End Function
	End Module

	Friend Module Writer_MsgCert

		Friend Sub Save(ByVal hddCrypter As Core.ICryptoProvider,
						ByVal obj As MsgCert,
						ByVal fileName As String,
						ByRef lex As LoggerException_PlainText)

			' The serializer used for writing gets no logger generator; the CType gives Nothing
			' the LoggerExceptionGenerator type.
			SaveCry_Object(Of MsgCert, MsgCert_Serializer)(New MsgCert_Serializer(CType(Nothing, LoggerExceptionGenerator)),
														   hddCrypter,
														   obj,
														   $"{fileName}{Reader_MsgCert.MsgCert_Extension}",
														   lex)
		End Sub
	End Module
End Namespace
