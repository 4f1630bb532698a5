''' <summary>
''' Folds a byte array to a requested bit length by XOR-ing each equal-sized run of consecutive
''' bytes into one output byte, and raises a LicenseException when the sizes do not divide evenly.
''' </summary>
Friend Module ByteOps
    Friend Function FoldBytes(data As Byte(), bitLength As Integer) As Byte()
        Dim i, byteCount As Integer
        Dim result As Byte()
        Dim j, blockSize As Integer
        Dim folded As Byte()
        If bitLength Mod 8 = 0 Then
            byteCount = CInt(bitLength / 8)
            If data.Length Mod byteCount = 0 Then
                result = New Byte(byteCount - 1) {}
                ' For example, 12 input bytes folded to 32 bits give byteCount 4 and blockSize 3,
                ' so result(1) is data(3) Xor data(4) Xor data(5).
                blockSize = CInt(data.Length / byteCount)
                For i = 0 To byteCount - 1
                    result(i) = data(i * blockSize)
                    For j = 1 To blockSize - 1
                        result(i) = result(i) Xor data(i * blockSize + j)
                    Next
                Next
                folded = result
            Else
                Throw New LicenseException(String.Format(StringTable.Get(1223381464), data, bitLength))
            End If
        Else
            Throw New LicenseException(String.Format(StringTable.Get(1223381116), bitLength))
        End If
        Return folded
    End Function
End Module
