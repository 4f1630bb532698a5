''' <summary>
''' Encoder adapter that produces FieldNode cells from the given converter.
''' </summary>
Friend NotInheritable Class ValueEncoder(Of T0)
    Inherits EncoderAdapter(Of T0, FieldNode)

    Friend Sub New(ByVal converter As Converter3(Of T0))
        MyBase.New(converter)
    End Sub
End Class
