Imports System.Security.Cryptography
Imports LicenseClient.Contracts.Crypto.ExLogger

Namespace Crypto.Core

	''' <summary>
	''' Adds some extensions to the IDisposable members of a derived SymCrypto object.
	''' </summary>
	''' <remarks></remarks>
	Friend MustInherit Class SymCryptoProvider_Base
		Implements IDisposable

		''' <summary>
		''' Built once in the constructor as AES-256 in CBC mode, and disposed by Dispose(True).
		''' </summary>
		Protected _Crypto As SymmetricAlgorithm

		Private Function GenerateAESCrypto(ByVal key As Byte()) As Aes
			Try
				Dim crypto = Aes.Create()
				crypto.KeySize = 256
				' The key must be exactly 32 bytes; a 16-byte key fails with "Expected
				' AES-KeySize:256. Key-Size found:128". The first Catch below rewraps this
				' exception, so callers see it as the inner exception.
				If key.Length * 8 <> crypto.KeySize Then Throw New LoggerException_FalseKey($"Expected AES-KeySize:{crypto.KeySize.ToString}. Key-Size found:{(key.Length * 8).ToString}")

				crypto.Key = key
				' The IV is derived from the key, so the same key always yields the same IV.
				crypto.IV = GenerateIV(key, crypto.BlockSize)
				crypto.Mode = CipherMode.CBC
				crypto.Padding = PaddingMode.ISO10126

				Return crypto
			Catch ex As LoggerException_FalseKey
				Throw New LoggerException_FalseKey("Unexpected Error during GenerateAESCrypto.", ex)
			Catch ex As Exception
				Throw New LoggerException_PlainText("Unexpected Error during GenerateAESCrypto.", ex)
			End Try
		End Function

		''' <summary>
		''' Folds the SHA-512 of source down to blockSize bits by XOR. For AES, blockSize 128 gives
		''' byteSize 16 and blockCount 64/16 = 4, so iv(i) is orig(4i) Xor orig(4i+1) Xor orig(4i+2)
		''' Xor orig(4i+3). The 512-bit limit keeps byteSize within the 64-byte hash.
		''' </summary>
		Private Function GenerateIV(ByVal source As Byte(), ByVal blockSize As Integer) As Byte()
			If (blockSize Mod 8 = 0) And blockSize <= 512 Then
				Dim byteSize As Integer = blockSize / 8

				Using hasher = SHA512.Create()
					Dim orig = hasher.ComputeHash(source)
					Dim iv(byteSize - 1) As Byte
					Dim blockCount As Integer = orig.Length / byteSize

					For i = 0 To byteSize - 1
						iv(i) = orig(i * blockCount)
						For j = 1 To blockCount - 1
							iv(i) = iv(i) Xor orig(i * blockCount + j)
						Next
					Next

					Return iv
				End Using
			Else
				Throw New LoggerException_PlainText($"Size of Hash must be an multiple of 8 And smaller Or equal 512. Size found: {blockSize.ToString}")
			End If
		End Function

		Friend Sub New(ByVal key As Byte())
			_Crypto = GenerateAESCrypto(key)
		End Sub

#Region "IDisposable Support"
		Protected disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

		''' <summary>
		''' disposedValue is set even when disposing is False, so a later Dispose(True) will not
		''' dispose _Crypto.
		''' </summary>
		Protected Overridable Overloads Sub Dispose(disposing As Boolean)
			If Not Me.disposedValue Then
				If disposing Then
					_Crypto.Dispose()
				End If
			End If
			Me.disposedValue = True
		End Sub

		''' <summary>
		''' Added because the IDisposable-interface is not allowed to be public.
		''' </summary>
		''' <remarks></remarks>
		Friend Overloads Sub Dispose() Implements IDisposable.Dispose
			Dispose(True)
		End Sub
#End Region
	End Class
End Namespace
