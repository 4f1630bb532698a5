''' <summary>
''' Writes a page as four field cells: its state as an integer, its number, its elements encoded
''' through a value encoder, and its text.
''' </summary>
Friend NotInheritable Class StatusSerializer
    Inherits RecordWriterBase(Of PageData)

    Private element_encoder As Converter3(Of Element()) = New ValueEncoder(Of Element)(New ElementFactory())

    Friend Sub New()
        ' Four field slots, so WriteFields must set indices 0 to 3.
        MyBase.New(4)
    End Sub

    Protected Overrides Sub WriteFields(ByVal page As PageData, ByRef fields As Cell())
        ' The state is cast to Integer before conversion, so the cell holds its numeric value
        ' rather than an enum.
        fields(0) = CellConverter.FromValue(CInt(page.GetState()))
        fields(1) = CellConverter.FromValue(page.GetNumber())
        fields(2) = element_encoder.Encode(page.GetElements().ToArray())
        fields(3) = CellConverter.FromValue(page.GetText())
    End Sub
End Class
