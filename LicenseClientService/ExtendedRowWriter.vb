Friend NotInheritable Class ExtendedRowWriter
    Inherits RecordWriterBase(Of RankedRecord)

    Private m_Serializer As MessageSerializer2

    Friend Sub New()
        ' One cell more than the serializer fills. The extra cell at index btz() holds the rank.
        MyBase.New(MessageSerializer2.btz() + 1)
        Me.m_Serializer = New MessageSerializer2()
    End Sub

    Protected Overrides Sub __ne5250c19a9cc53b594645b48(ByVal record As RankedRecord, ByRef cells As Cell())
        Me.m_Serializer.btz(record, cells)
        cells(MessageSerializer2.btz()) = CellConverter.amf(record.GetRank())
    End Sub
End Class
