''' <summary>
''' Writes a log entry as seven cells in a fixed order, matching the count of seven given to the
''' base. The source is narrowed through Byte. The timestamp is stored with ToBinary, which keeps
''' its DateTimeKind for DateTime.FromBinary.
''' </summary>
Friend NotInheritable Class SevenFieldSerializer
    Inherits RecordWriterBase(Of LogEntry)

    Friend Sub New()
        MyBase.New(7)
    End Sub

    Protected Overrides Sub WriteFields(ByVal entry As LogEntry, ByRef fields As Cell())
        fields(0) = CellConverter.Convert(CInt(CByte(entry.GetSource())))
        fields(1) = CellConverter.Convert(entry.GetCode())
        fields(2) = CellConverter.Convert(entry.GetLevel())
        fields(3) = CellConverter.Convert(entry.GetTitle())
        fields(4) = CellConverter.Convert(entry.GetDetail())
        fields(5) = CellConverter.Convert(entry.GetTimestamp().ToBinary())
        fields(6) = CellConverter.Convert(entry.GetNote())
    End Sub

End Class
