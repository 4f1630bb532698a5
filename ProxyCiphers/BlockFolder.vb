''' <summary>
''' Reduces a byte array to bitLength/8 bytes by cutting it into that many equal, contiguous blocks
''' and XORing the bytes within each block; a bit length that isn't a multiple of 8, or a data
''' length that doesn't divide evenly, raises a CryptoException.
''' </summary>
Friend Module BlockFolder
    Friend Function FoldBlocks(data As Byte(), bitLength As Integer) As Byte()
        Dim i, blockCount As Integer
        Dim result As Byte()
        Dim j, blockSize As Integer
        If bitLength Mod 8 = 0 Then
            blockCount = CInt(bitLength / 8)
            If data.Length Mod blockCount = 0 Then
                result = New Byte(blockCount - 1) {}
                ' For example, 8 data bytes with bitLength 16 give two 4-byte blocks, so result(0)
                ' = d0 Xor d1 Xor d2 Xor d3.
                blockSize = CInt(data.Length / blockCount)
                For i = 0 To blockCount - 1
                    result(i) = data(i * blockSize)
                    For j = 1 To blockSize - 1
                        result(i) = result(i) Xor data(i * blockSize + j)
                    Next
                Next
                Return result
            Else
                Throw New CryptoException(String.Format("Data {0} cannot be folded into {1} bits.", data, bitLength))
            End If
        Else
            Throw New CryptoException(String.Format("Bit length {0} is not a multiple of 8.", bitLength))
        End If
    End Function
End Module
