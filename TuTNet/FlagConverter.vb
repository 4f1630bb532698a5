''' <summary>
''' Packs a Boolean flag array into flagLength bytes, setting bit i when flag i is true. Flags
''' beyond flagLength*8 are dropped and any missing ones stay zero, so {True, False, True} with
''' length 1 gives 5.
''' </summary>
Public Module FlagConverter

    Public Function GetBytes(ByVal flags As Boolean(), flagLength As Integer) As Byte()
        Dim result As Byte() = New Byte(flagLength - 1) {}
        Dim flagBits As New BitArray(flags)
        Dim resultBits As New BitArray(flagLength * 8, False)

        Merge(resultBits, flagBits)
        resultBits.CopyTo(result, 0)

        Return result
    End Function

    Private Sub Merge(ByRef source As BitArray, modifier As BitArray)
        For i As Integer = 0 To Math.Min(source.Length, modifier.Length) - 1
            source.[Set](i, source.[Get](i) Or modifier.[Get](i))
        Next
    End Sub

End Module
