''' <summary>
''' Converts between a Long and a text cell, both ways, through CellConverter.
''' </summary>
Friend NotInheritable Class IdTextConverter
    Inherits Converter2(Of Long, TextEntry)

    Friend Function __nfeffaffb67bec7d39cc912c1(ByVal entry As TextEntry) As Long
        Return CellConverter.cau(entry)
    End Function

    Friend Function __neddc118f15d381942fd641d5(ByVal value As Long) As TextEntry
        Return CellConverter.amf(value)
    End Function
End Class
