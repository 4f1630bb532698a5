''' <summary>
''' Converts between Long values and TextEntry cells in both directions through CellConverter.cau
''' and CellConverter.amf.
''' </summary>
Friend NotInheritable Class IdTextConverter
    Inherits Converter2(Of Long, TextEntry)

    Friend Function Decode(ByVal entry As TextEntry) As Long
        Return CellConverter.cau(entry)
    End Function

    Friend Function Encode(ByVal value As Long) As TextEntry
        Return CellConverter.amf(value)
    End Function
End Class
