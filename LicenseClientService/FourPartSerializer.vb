''' <summary>
''' Converts license key parts to and from four cells, one per part, each holding that part's bytes.
''' The count lives in one shared field, so the base constructor and GetPartCount always agree on
''' the array size.
''' </summary>
Friend NotInheritable Class FourPartSerializer
    Inherits RecordWriterBase(Of LicenseKeyParts)

    Private Shared _partCount As Integer = 4

    Friend Sub New()
        MyBase.New(_partCount)
    End Sub

    Friend Shared Function GetPartCount() As Integer
        Return _partCount
    End Function

    Friend Function Deserialize(parts As Cell()) As LicenseKeyParts
        Return ReadFields(parts)
    End Function

    ''' <summary>
    ''' parts must already have at least four slots, because WriteFields fills indexes 0 to 3 and
    ''' never resizes.
    ''' </summary>
    Friend Sub Serialize(value As LicenseKeyParts, ByRef parts As Cell())
        WriteFields(value, parts)
    End Sub

    Protected Overrides Sub WriteFields(value As LicenseKeyParts, ByRef parts As Cell())
        parts(0) = CellConverter.ToCell(value.Part1.ToBytes())
        parts(1) = CellConverter.ToCell(value.Part2.ToBytes())
        parts(2) = CellConverter.ToCell(value.Part3.ToBytes())
        parts(3) = CellConverter.ToCell(value.Part4.ToBytes())
    End Sub
End Class
