''' <summary>
''' Writes a record key and name pair as two fields: slot 0 holds the key encoded by a
''' RecordKeyEncoder, and slot 1 holds the name converted to a cell.
''' </summary>
Friend NotInheritable Class ItemNameSerializer
    Inherits RecordWriterBase(Of Tuple(Of RecordKey, String))

    Private key_encoder As RecordKeyEncoder = New RecordKeyEncoder()

    Friend Sub New()
        MyBase.New(2)
    End Sub

    Protected Overrides Sub WriteFields(ByVal entry As Tuple(Of RecordKey, String), ByRef fields As Cell())
        fields(0) = key_encoder.Encode(entry.Item1)
        fields(1) = CellConverter.FromValue(entry.Item2)
    End Sub
End Class
