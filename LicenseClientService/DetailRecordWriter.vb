''' <summary>
''' Writes a DetailPacket as five cells in the order id, key, first, second and third part, matching
''' the 5 passed to the base. An invalid packet throws before any cell is set.
''' </summary>
Friend NotInheritable Class DetailRecordWriter
    Inherits RecordWriterBase(Of DetailPacket)

    Friend Sub New()
        MyBase.New(5)
    End Sub

    Protected Overrides Sub WriteFields(packet As DetailPacket, ByRef cells As Cell())
        If Not packet.IsValid() Then
            Throw New Exception(StringTable.GetString(1223374487))
        End If
        cells(0) = CellConverter.ToCell(packet.GetId())
        cells(1) = packet.GetKey().ToCell()
        cells(2) = packet.GetFirstPart().ToCell()
        cells(3) = packet.GetSecondPart().ToCell()
        cells(4) = packet.GetThirdPart().ToCell()
    End Sub

End Class
