Friend NotInheritable Class MessageSerializer
    Inherits RecordWriterBase(Of Item2)

    Friend Sub New()
        ' There are 15 field slots, but only indices 0, 2 and 14 are written or read here.
        MyBase.New(15)
    End Sub

    ''' <summary>
    ''' The indices must match the ones used in WriteFields, so changing one side requires changing
    ''' the other.
    ''' </summary>
    Protected Overrides Function ReadFields(ByVal fields As Cell()) As Item2
        Dim pair As StringPair = FieldCodec.ReadPair(0, fields)
        Dim value As ValueData = FieldCodec.ReadValue(2, fields)
        Dim records As RecordCollection(Of RankedRecord) = FieldCodec.ReadRecords(14, fields)
        Return New Item2(value, pair, records)
    End Function

    Protected Overrides Sub WriteFields(ByVal message As Item2, ByRef fields As Cell())
        FieldCodec.Write(0, message.GetPair(), fields)
        FieldCodec.Write(2, message.GetValue(), fields)
        FieldCodec.Write(14, message.GetRecords(), fields)
    End Sub
End Class
