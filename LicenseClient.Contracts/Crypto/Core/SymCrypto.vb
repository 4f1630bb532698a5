Imports System.IO
Imports System.Security.Cryptography
Imports LicenseClient.Contracts.Crypto.ExLogger

Namespace Crypto.Core

	Friend Class SymCrypto_Decrypter
		Implements IDecrypter

		Private _Hasher As IHashReader
		Private _Crypto As SymmetricAlgorithm

		#Region "Decrypt"
		''' <summary>
		''' Decrypts, splits the plaintext at _Hasher.TransportSeparator and recomputes the hash of
		''' the message part. The message is returned only when the hashes match; otherwise the
		''' result is Nothing and lex is set. lex is written only on failure, so callers should pass
		''' it in as Nothing.
		''' </summary>
		Friend Function DecryptLvL001(ByVal msg As String, ByRef lex As LoggerException_PlainText) As String Implements IDecrypter.Decrypt
			Dim decMSG = Private_Decrypt(msg, lex)
			If decMSG IsNot Nothing Then
				Dim sMSG = MsgSplitter.SplitMsg(_Hasher.TransportSeparator, decMSG, lex)
				If sMSG IsNot Nothing Then
					' Item1 is the hash and Item2 the message, matching the hash-first order that
					' EncryptLvL001 builds with CatMsg.
					If _Hasher.TestCryHash(sMSG.Item2, sMSG.Item1) Then
						Return sMSG.Item2
					Else
						lex = New LoggerException_FalseKey("Hash does not match message.")
						Return Nothing
					End If
				Else : Return Nothing
				End If
			Else : Return Nothing
			End If
		End Function

		''' <summary>
		''' A CryptographicException, such as from a wrong key or bad padding, is reported as
		''' LoggerException_FalseKey. Any other failure, for example in the Base64 conversion, is
		''' reported as the plain-text type. On success lex is left untouched.
		''' </summary>
		Friend Function Private_Decrypt(ByVal msg As String, ByRef lex As LoggerException_PlainText) As String
			Dim encMSG As Byte()
			Try
				encMSG = Converter.Base64ToByte(msg)
				Dim decMSG As String = String.Empty

				Using stream As New MemoryStream(encMSG)
					Using cryptostream As New CryptoStream(stream, _Crypto.CreateDecryptor(), CryptoStreamMode.Read)
						Using cryptoreader As New StreamReader(cryptostream, Converter.Encoding)
							decMSG = cryptoreader.ReadToEnd()
						End Using
					End Using
					Return decMSG
				End Using
			Catch ex As CryptographicException
				lex = New LoggerException_FalseKey("Exception during decryption.", ex)
				Return Nothing
			Catch ex As Exception
				lex = New LoggerException_PlainText("Unexpected Exception during decryption.", ex)
				Return Nothing
			End Try
		End Function
		#End Region

		Friend Sub New(ByVal crypto As SymmetricAlgorithm, ByVal hasher As IHashReader)
			_Crypto = crypto
			_Hasher = hasher
		End Sub

#Region "IDisposable Support"
		''' <summary>
		''' The empty body leaves the SymmetricAlgorithm passed to the constructor for its owner to
		''' dispose.
		''' </summary>
		Friend Overloads Sub Dispose() Implements IDisposable.Dispose
		End Sub
#End Region
	End Class

	Friend Class SymCrypto_Encrypter
		Implements IEncrypter

		Private _Hasher As IHashWriter
		Private _Crypto As SymmetricAlgorithm

		#Region "Encrypt"
		Friend Function EncryptLvL001(ByVal msg As String, ByRef lex As LoggerException_PlainText) As String Implements IEncrypter.Encrypt
			' The hash goes before the message. GenerateCryHash replaces the separator in the hash
			' text, so the hash part never contains the separator.
			Dim encMSG = Private_Encrypt(MsgSplitter.CatMsg(_Hasher.TransportSeparator, _Hasher.GenerateCryHash(msg), msg), lex)
			If encMSG IsNot Nothing Then
				Return Converter.ByteToBase64(encMSG)
			Else : Return Nothing
			End If
		End Function

		Friend Function Private_Encrypt(ByVal msg As String, ByRef lex As LoggerException_PlainText) As Byte()
			Try
				Using stream As New MemoryStream()
					' FlushFinalBlock writes the last padded block, and without it ToArray would
					' miss the tail. Disposing the CryptoStream closes the MemoryStream, but
					' ToArray still works on a closed MemoryStream.
					Using cryptostream As New CryptoStream(stream, _Crypto.CreateEncryptor(), CryptoStreamMode.Write)
						Dim b = Converter.StringToByte(msg)
						cryptostream.Write(b, 0, b.Length)
						cryptostream.FlushFinalBlock()
					End Using
					Return stream.ToArray()
				End Using
			Catch ex As CryptographicException
				lex = New LoggerException_FalseKey("Exception during encryption.", ex)
				Return Nothing
			Catch ex As Exception
				lex = New LoggerException_PlainText("Unexpected Exception during encryption.", ex)
				Return Nothing
			End Try
		End Function
		#End Region

		Friend Sub New(ByVal crypto As SymmetricAlgorithm, ByVal hasher As IHashWriter)
			_Crypto = crypto
			_Hasher = hasher
		End Sub

#Region "IDisposable Support"
		Friend Overloads Sub Dispose() Implements IDisposable.Dispose
		End Sub
#End Region
	End Class

	Friend Class SymCrypto_Hasher
		Implements IHasher

		Private _Crypto As SymmetricAlgorithm

		Friend ReadOnly Property TransportSeparator As Char Implements IHashWriter.TransportSeparator
			Get
				' This character must never appear in hash text, which is why GenerateCryHash
				' turns it into a space.
				Return "¶"
			End Get
		End Property

		#Region "Generate CryHash"
		''' <summary>
		''' Computes HMAC-SHA512 keyed with the same symmetric key and turns it into text with
		''' Converter.ByteToString. Any separator character in that text becomes a space so it
		''' cannot be taken for the separator.
		''' </summary>
		Friend Function GenerateCryHash(ByVal msg As String) As String Implements IHashWriter.GenerateCryHash
			Using hmac As HMACSHA512 = New HMACSHA512(_Crypto.Key)
				Return Converter.ByteToString(hmac.ComputeHash(Converter.StringToByte(msg))).Replace("¶"c, " "c)
			End Using
		End Function
		#End Region

		#Region "Test CryHash"
		Friend Function TestCryHash(ByVal msg As String, ByVal hash As String) As Boolean Implements IHashReader.TestCryHash
			' Recomputes the hash and compares it with String.Equals, which is ordinal and
			' case-sensitive.
			Return GenerateCryHash(msg).Equals(hash)
		End Function
		#End Region

		#Region "Generate CryHash_Byte"
		Friend Function GenerateCryHash_Byte(ByVal msg As String) As Byte()
			Using hmac As HMACSHA512 = New HMACSHA512(_Crypto.Key)
				Return hmac.ComputeHash(Converter.StringToByte(msg))
			End Using
		End Function
		#End Region

		#Region "Test CryHash_Byte"
		Friend Function TestCryHash_Byte(ByVal msg As String, ByVal hash As Byte()) As Boolean
			' A Nothing hash gives False instead of an exception; otherwise the raw 64-byte HMAC
			' is compared element by element.
			Return hash IsNot Nothing AndAlso GenerateCryHash_Byte(msg).SequenceEqual(hash)
		End Function
		#End Region

		Friend Sub New(ByVal crypto As SymmetricAlgorithm)
			_Crypto = crypto
		End Sub

#Region "IDisposable Support"
		Friend Overloads Sub Dispose() Implements IDisposable.Dispose
		End Sub
#End Region
	End Class

	''' <summary>
	''' A signature is the Base64 ciphertext of the bare message with no hash added; it is valid
	''' when it decrypts to exactly msg.
	''' </summary>
	Friend Class SymCrypto_Signer
		Implements ISigner

		Private _Encrypter As SymCrypto_Encrypter
		Private _Decrypter As SymCrypto_Decrypter

		Friend Function GenSign(ByVal msg As String) As String Implements ISigner.GenSign
			Dim lex As LoggerException_PlainText = Nothing
			Dim encMSG = _Encrypter.Private_Encrypt(msg, lex)
			' Unlike the encrypter, a failure here is thrown rather than returned.
			If lex Is Nothing Then
				Return Converter.ByteToBase64(encMSG)
			Else : Throw lex
			End If
		End Function

		Friend Function TestSign(ByVal msg As String, ByVal sign As String) As Boolean Implements ISigner.TestSign
			Dim lex As LoggerException_PlainText = Nothing
			Dim decMSG = _Decrypter.Private_Decrypt(sign, lex)
			' Any decryption failure gives False. msg must not be Nothing, since Equals is called
			' on it.
			Dim cmp = msg.Equals(decMSG)
			If lex IsNot Nothing Then Return False Else Return cmp
		End Function

		Friend Sub New(ByVal encrypter As SymCrypto_Encrypter, ByVal decrypter As SymCrypto_Decrypter)
			_Encrypter = encrypter
			_Decrypter = decrypter
		End Sub

#Region "IDisposable Support"
		Friend Overloads Sub Dispose() Implements IDisposable.Dispose
		End Sub
#End Region
	End Class
End Namespace
