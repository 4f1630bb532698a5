''' <summary>
''' Writes a pair of strings as a two-slot record, with the first string at index 0 and the second
''' at index 1.
''' </summary>
Friend NotInheritable Class StringPairSerializer
    Inherits RecordWriterBase(Of Tuple(Of String, String))

    Friend Sub New()
        MyBase.New(2)
    End Sub

    Protected Overrides Sub WriteFields(ByVal pair As Tuple(Of String, String), ByRef fields As Cell())
        fields(0) = CellConverter.FromValue(pair.Item1)
        fields(1) = CellConverter.FromValue(pair.Item2)
    End Sub
End Class
