''' <summary>
''' Writes a SummaryPacket as three cells: the status as an integer, then count, then total. No
''' validity check is made first.
''' </summary>
Friend NotInheritable Class SummaryRecordWriter
    Inherits RecordWriterBase(Of SummaryPacket)

    Friend Sub New()
        MyBase.New(3)
    End Sub

    Protected Overrides Sub WriteFields(packet As SummaryPacket, ByRef cells As Cell())
        cells(0) = CellConverter.ToCell(CInt(packet.GetStatus()))
        cells(1) = CellConverter.ToCell(packet.GetCount())
        cells(2) = CellConverter.ToCell(packet.GetTotal())
    End Sub

End Class
