Friend NotInheritable Class ExtendedRowWriter
    Inherits RecordWriterBase(Of RankedRecord)

    Private m_Serializer As KeyRecordSerializer

    Friend Sub New()
        ' One cell more than the serializer fills. The extra cell at index GetCellCount() holds the rank.
        MyBase.New(KeyRecordSerializer.GetCellCount() + 1)
        Me.m_Serializer = New KeyRecordSerializer()
    End Sub

    Protected Overrides Sub WriteFields(ByVal record As RankedRecord, ByRef cells As Cell())
        Me.m_Serializer.Serialize(record, cells)
        cells(KeyRecordSerializer.GetCellCount()) = CellConverter.amf(record.GetRank())
    End Sub
End Class
