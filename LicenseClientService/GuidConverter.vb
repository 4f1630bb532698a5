''' <summary>
''' Converts GUIDs to and from text entries by handing both directions to CellConverter.
''' </summary>
Friend NotInheritable Class GuidConverter
    Inherits Converter2(Of Guid, TextEntry)

    Friend Function Decode(entry As TextEntry) As Guid
        Return CellConverter.ToGuid(entry)
    End Function

    Friend Function Encode(value As Guid) As TextEntry
        Return CellConverter.ToCell(value)
    End Function
End Class
