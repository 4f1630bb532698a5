''' <summary>
''' Writes a report item as four cells in a fixed order: kind, payload, title, label. The kind is
''' narrowed through Byte, so a value outside 0 to 255 throws OverflowException.
''' </summary>
Friend NotInheritable Class FourFieldSerializer
    Inherits RecordWriterBase(Of ReportItem)

    Friend Sub New()
        MyBase.New(4)
    End Sub

    Protected Overrides Sub WriteFields(ByVal item As ReportItem, ByRef fields As Cell())
        fields(0) = CellConverter.Convert(CInt(CByte(item.Kind)))
        fields(1) = CellConverter.Convert(item.Payload)
        fields(2) = CellConverter.Convert(item.Title)
        fields(3) = CellConverter.Convert(item.Label)
    End Sub

End Class
