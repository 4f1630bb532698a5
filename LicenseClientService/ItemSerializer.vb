''' <summary>
''' Writes an envelope as a single cell at offset axc, holding Value as converted by Selector.
''' </summary>
Friend NotInheritable Class ItemSerializer(Of T0)
    Inherits SerializerBase(Of Envelope(Of T0))

    Protected Selector As Converter2(Of T0, TextEntry)

    Friend Sub New(ByVal valueConverter As Converter2(Of T0, TextEntry))
        ' The 1 is the cell count and must match the single write in WriteValues.
        MyBase.New(1)
        Selector = valueConverter
    End Sub

    Protected Overrides Function CreateInstance() As Envelope(Of T0)
        Return New Envelope(Of T0)()
    End Function

    Protected Overrides Sub WriteValues(ByVal args As Envelope(Of T0), ByVal retvals As Cell())
        retvals(axc + 0) = Selector.Encode(args.Value)
    End Sub
End Class
