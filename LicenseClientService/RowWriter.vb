''' <summary>
''' Writes a ConfigRecord into five cells: the bvw() results of four members at indexes 0 to 3 in
''' fixed order, and bdd converted directly at index 4.
''' </summary>
Friend NotInheritable Class RowWriter
    Inherits RecordWriterBase(Of ConfigRecord)

    Friend Sub New()
        MyBase.New(5)
    End Sub

    Protected Overrides Sub WriteFields(ByVal record As ConfigRecord, ByRef cells As Cell())
        cells(0) = CellConverter.amf(record.bcz.bvw())
        cells(1) = CellConverter.amf(record.bda.bvw())
        cells(2) = CellConverter.amf(record.bdb.bvw())
        cells(3) = CellConverter.amf(record.bdc.bvw())
        cells(4) = CellConverter.amf(record.bdd)
    End Sub
End Class
