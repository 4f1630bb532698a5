''' <summary>
''' Writes a ProtocolFrame as six cells in fixed order: id, sender, receiver, name, value, then the
''' state as an integer. An invalid frame throws before any cell is written.
''' </summary>
Friend NotInheritable Class StatusRecordWriter
    Inherits RecordWriterBase(Of ProtocolFrame)

    Friend Sub New()
        MyBase.New(6)
    End Sub

    Protected Overrides Sub WriteFields(frame As ProtocolFrame, ByRef cells As Cell())
        If Not frame.IsValid() Then
            Throw New Exception(StringTable.GetString(1223389159))
        End If
        cells(0) = CellConverter.ToCell(frame.GetId())
        cells(1) = frame.GetSender().ToCell()
        cells(2) = frame.GetReceiver().ToCell()
        cells(3) = CellConverter.ToCell(frame.GetName())
        cells(4) = CellConverter.ToCell(frame.GetValue())
        cells(5) = CellConverter.ToCell(CInt(frame.GetState()))
    End Sub

End Class
