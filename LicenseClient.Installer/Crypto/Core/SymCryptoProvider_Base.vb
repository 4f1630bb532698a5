Imports System.Security.Cryptography

Namespace Crypto.Core

    ''' <summary>
    ''' for internal use only
    ''' </summary>
    Friend MustInherit Class SymCryptoProvider_Base
        Implements IDisposable

#Region "Base Variables"

        ''' <summary>
        ''' Created in the constructor and disposed in Dispose. Derived classes pass it to helpers
        ''' that do not dispose it.
        ''' </summary>
        Protected _Crypto As SymmetricAlgorithm

#End Region

#Region "Generate KeySet"

        ''' <summary>
        ''' Generates a SymmetricAlgorithm-Crypto
        ''' </summary>
        ''' <returns></returns>
        Private Function GenerateAESCrypto(key As Byte()) As Aes
            ' Only 256-bit keys are accepted: a 32-byte key passes, while a 16-byte key (128 bits)
            ' throws LoggerException_FalseKey. Any failure is rethrown wrapped, with key-size
            ' errors as FalseKey and anything else, such as a Nothing key, as PlainText.
            Try
                Dim aes As Aes = Aes.Create()
                aes.KeySize = 256 ' so far only the normal aes-256
                If key.Length * 8 <> aes.KeySize Then
                    Throw New ExLogger.LoggerException_FalseKey($"Expected AES-KeySize:{aes.KeySize.ToString()}. Key-Size found:{(key.Length * 8).ToString()}")
                End If

                aes.Key = key
                ' The IV is derived from the key rather than stored, so any instance built from
                ' the same key gets the same IV and can decrypt what another one encrypted.
                aes.IV = GenerateIV(key, aes.BlockSize)

                aes.Mode = CipherMode.CBC
                aes.Padding = PaddingMode.ISO10126
                Return aes

            Catch ex As ExLogger.LoggerException_FalseKey
                Throw New ExLogger.LoggerException_FalseKey($"Unexpected Error during GenerateAESCrypto.", ex)

            Catch ex As Exception
                Throw New ExLogger.LoggerException_PlainText($"Unexpected Error during GenerateAESCrypto.", ex)

            End Try
        End Function

#End Region

#Region "Generate InitVi"

        ''' <summary>
        ''' Compresses the SHA-512 hash of source into blockSize/8 bytes by XOR-ing consecutive
        ''' runs. For AES's 128-bit block, ByteSize is 16 and the 64-byte hash gives a stepSize of
        ''' 4, so IV byte i = H[4i] xor H[4i+1] xor H[4i+2] xor H[4i+3].
        ''' </summary>
        Private Function GenerateIV(source As Byte(), blockSize As Integer) As Byte()

            ' Sizes above 512 bits would need more bytes than the 64-byte SHA-512 hash provides.
            If blockSize Mod 8 = 0 And blockSize <= 512 Then
                Dim ByteSize As Integer = blockSize / 8

                Using hasher As SHA512 = SHA512.Create()
                    'ComputeHash -  using returns hash as byte array.
                    Dim HashValue() As Byte = hasher.ComputeHash(source)

                    Dim retVal As Byte() = New Byte(ByteSize - 1) {}
                    Dim stepSize As Integer = HashValue.Length / ByteSize

                    For i As Integer = 0 To ByteSize - 1

                        'Set Value From KeyParameter
                        retVal(i) = HashValue(i * stepSize)

                        'Add Additional X-Or-Seeds
                        For o As Integer = 1 To stepSize - 1
                            retVal(i) = retVal(i) Xor HashValue(i * stepSize + o)
                        Next
                    Next
                    Return retVal

                End Using

            Else
                Throw New ExLogger.LoggerException_PlainText($"Size of Hash must be an multiple of 8 And smaller Or equal 512. Size found: {blockSize.ToString()}")
            End If

        End Function

#End Region

#Region "New"

        Friend Sub New(key As Byte())
            _Crypto = GenerateAESCrypto(key)
        End Sub

#End Region

#Region "IDisposable Support"

        Protected disposedValue As Boolean

        ''' <summary>
        ''' After the first call, further calls do nothing. _Crypto is released only if that first
        ''' call passes disposing True.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    _Crypto.Dispose()
                End If
            End If
            Me.disposedValue = True
        End Sub

        Friend Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub

#End Region

    End Class

End Namespace
