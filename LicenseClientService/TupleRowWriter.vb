''' <summary>
''' Writes a (Key, String) tuple into two cells: the key through a TripleFieldWriter at index 0 and
''' the string through CellConverter.amf at index 1.
''' </summary>
Friend NotInheritable Class TupleRowWriter
    Inherits RecordWriterBase(Of Tuple(Of Key, String))

    Private m_KeyWriter As TripleFieldWriter

    Friend Sub New()
        MyBase.New(2)
        Me.m_KeyWriter = New TripleFieldWriter()
    End Sub

    Protected Overrides Sub WriteFields(ByVal entry As Tuple(Of Key, String), ByRef cells As Cell())
        cells(0) = Me.m_KeyWriter.Encode(entry.Item1)
        cells(1) = CellConverter.amf(entry.Item2)
    End Sub
End Class
