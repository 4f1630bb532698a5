' Encrypts text with a caller-supplied symmetric algorithm and reports errors through a ByRef
' LicenseException instead of throwing. EncryptText combines the text with values from the key
' provider, encrypts that string through EncryptBytes, and turns the cipher bytes back into a
' string with ConfigProvider.
Imports System.IO
Imports System.Security.Cryptography

Friend NotInheritable Class SymmetricEncryptor
    Inherits CipherBase
    Implements IDisposable

#Region " Constructors "

    Friend Sub New(algorithm As SymmetricAlgorithm, keyProvider As KeyProvider)

        Me.Algorithm = algorithm
        Me.Keys = keyProvider

    End Sub

#End Region

#Region " Public Functions "

    Friend Function EncryptText(text As String, ByRef failure As LicenseException) As _
        String

        ' The joined string takes the key provider's parameterless value as its first argument,
        ' followed by a value derived from the text and then the text itself.
        Dim cipherBytes As Byte() =
                Me.EncryptBytes(StringHelpers.JoinWithSeparator(Me.Keys.__ne73b6949d818644b88dd9a52(),
                                                                Me.Keys.__ne73b6949d818644b88dd9a52(text),
                                                                text), failure)

        If cipherBytes Is Nothing Then

            Return Nothing

        Else

            Return ConfigProvider.yg(cipherBytes)

        End If

    End Function

    Friend Function EncryptBytes(text As String, ByRef failure As LicenseException) As Byte()

        Try

            Using memoryStream As New MemoryStream

                Using cryptoStream As New CryptoStream(memoryStream, Me.Algorithm.CreateEncryptor,
                                                       CryptoStreamMode.Write)

                    Dim plainBytes As Byte() = ConfigProvider.yf(text)

                    cryptoStream.Write(plainBytes, 0, plainBytes.Length)
                    ' Writes the final padded block before the bytes are read; with a 16-byte
                    ' block and PKCS7 padding, 5 input bytes come out as 16.
                    cryptoStream.FlushFinalBlock()

                End Using

                ' ToArray still works after disposing the CryptoStream has closed the
                ' MemoryStream.
                Return memoryStream.ToArray

            End Using

        Catch ex As CryptographicException

            failure = New CryptoFailure(StringTable.axx(1223382906), ex)
            Return Nothing

        Catch ex As Exception

            failure = New LicenseException(StringTable.axx(1223382869), ex)
            Return Nothing

        End Try

    End Function

#End Region

#Region " IDisposable Support "

    ''' <summary>
    ''' Releases nothing; the algorithm and the key provider are not disposed here.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose

    End Sub

#End Region

#Region " Private Fields "

    Private Keys As KeyProvider

    Private Algorithm As SymmetricAlgorithm

#End Region

End Class
