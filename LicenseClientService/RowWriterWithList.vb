''' <summary>
''' Writes a ListRecord into three cells: cce() as Integer at index 0, the element array through a
''' ValueEncoder at index 1 and the key through a TripleFieldWriter at index 2. Both encoders are
''' created once and reused.
''' </summary>
Friend NotInheritable Class RowWriterWithList
    Inherits RecordWriterBase(Of ListRecord)

    Private m_KeyConverter As Converter3(Of Key)
    Private m_ElementConverter As Converter3(Of Element())

    Friend Sub New()
        MyBase.New(3)
        Me.m_KeyConverter = New TripleFieldWriter()
        Me.m_ElementConverter = New ValueEncoder(Of Element)(New ElementFactory())
    End Sub

    Protected Overrides Sub WriteFields(ByVal record As ListRecord, ByRef cells As Cell())
        cells(0) = CellConverter.amf(CInt(record.cce()))
        cells(1) = Me.m_ElementConverter.Encode(record.ccf())
        cells(2) = Me.m_KeyConverter.Encode(record.awr())
    End Sub
End Class
