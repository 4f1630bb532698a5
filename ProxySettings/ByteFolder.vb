''' <summary>
''' Shrinks a byte array to a chosen bit length by XOR-ing each run of consecutive input bytes into
''' one output byte; ProxyCipher uses it to fold a SHA-512 hash into a key.
''' </summary>
Module ByteFolder

#Region "Friend"

    Friend Function FoldBlocks(ByVal bytes As Byte(), ByVal bitlen As Integer) As Byte()
        If (bitlen Mod 8 = 0) Then
            ' Output size in bytes; 256 bits gives 32, and a bitlen of 0 passes the check above
            ' but then fails on Mod 0.
            Dim deltaLn As Integer = CInt(bitlen / 8)
            If bytes.Length Mod deltaLn = 0 Then
                Dim cData As Byte() = New Byte((deltaLn) - 1) {}
                Dim deltaLn2 As Integer = CInt(bytes.Length / deltaLn)
                For idx As Integer = 0 To deltaLn - 1 Step 1
                    ' Each output byte starts a run of deltaLn2 input bytes: a 64-byte hash folded
                    ' to 32 bytes has runs of 2, so cData(0) = b0 Xor b1 and cData(1) = b2 Xor b3.
                    cData(idx) = bytes((idx * deltaLn2))
                    For jdx As Integer = 1 To deltaLn2 - 1 Step 1
                        cData(idx) = cData(idx) Xor bytes((((idx * deltaLn2) + jdx)))
                    Next
                Next
                Return cData
            Else
                Throw New ChainedException(String.Format(
                                             "bytes-array {0} seems to be not divisible by {1}", bytes, bitlen))
            End If
        Else
            Throw New ChainedException(String.Format("Bitlength needs to be a multiple of 8. Actual {0}", bitlen))
        End If
    End Function

#End Region

End Module
