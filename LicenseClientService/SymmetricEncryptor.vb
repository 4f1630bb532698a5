Imports System.IO
Imports System.Security.Cryptography

Friend NotInheritable Class SymmetricEncryptor
    Inherits CipherBase
    Implements IDisposable

#Region " Constructors "

    Friend Sub New(__asymmetricAlgorithm As SymmetricAlgorithm, __cryptoServiceProvider As KeyProvider)

        Me.Algorithm = __asymmetricAlgorithm
        Me.Keys = __cryptoServiceProvider

    End Sub

#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Before encryption, the text is joined with a value derived from it, using a separator from
    ''' the key provider. The cipher bytes then go through ConfigProvider.yg. Returns Nothing on
    ''' failure, with the error in the ByRef argument.
    ''' </summary>
    Friend Function EncryptText(__blockStmStringHwidData As String, ByRef __cryptographicException As LicenseException) As _
        String

        Dim __blockStmByteArray As Byte() =
                Me.EncryptBytes(StringHelpers.JoinWithSeparator(Me.Keys.__ne73b6949d818644b88dd9a52(),
                                                                Me.Keys.__ne73b6949d818644b88dd9a52(__blockStmStringHwidData),
                                                                __blockStmStringHwidData), __cryptographicException)

        If __blockStmByteArray Is Nothing Then

            Return Nothing

        Else

            Return ConfigProvider.yg(__blockStmByteArray)

        End If

    End Function

    Friend Function EncryptBytes(__blockStmStringHwidData As String, ByRef __cryptographicException As LicenseException) As Byte()

        Try

            Using __memoryStream As New MemoryStream

                Using __cryptoStream As New CryptoStream(__memoryStream, Me.Algorithm.CreateEncryptor,
                                                         CryptoStreamMode.Write)

                    Dim __blockStmByteArray As Byte() = ConfigProvider.yf(__blockStmStringHwidData)

                    __cryptoStream.Write(__blockStmByteArray, 0, __blockStmByteArray.Length)
                    ' Writes the final padded block. ToArray runs after the CryptoStream has
                    ' closed the MemoryStream, which MemoryStream still allows.
                    __cryptoStream.FlushFinalBlock()

                End Using

                Return __memoryStream.ToArray

            End Using

        Catch __ex As CryptographicException

            ' Failures are never thrown. CryptographicException becomes CryptoFailure, and
            ' anything else becomes a general LicenseException.
            __cryptographicException = New CryptoFailure(StringTable.axx(1223382906), __ex)
            Return Nothing

        Catch __ex As Exception

            __cryptographicException = New LicenseException(StringTable.axx(1223382869), __ex)
            Return Nothing

        End Try

    End Function

#End Region

#Region " IDisposable Support "

    Friend Sub Dispose() Implements IDisposable.Dispose

    End Sub

#End Region

#Region " Private Fields "

    Private Keys As KeyProvider

    Private Algorithm As SymmetricAlgorithm

#End Region

End Class
