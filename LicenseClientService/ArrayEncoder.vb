''' <summary>
''' Encodes arrays of T0 into a FieldNode by passing each whole array to one ArrayEncoderCore built
''' around the supplied element encoder.
''' </summary>
Friend Class ArrayEncoder(Of T0, T1 As Cell)
    Inherits EncoderBase(Of T0())

    Private encoder_core As ArrayEncoderCore(Of T0, T1)

    Friend Sub New(ByVal element_encoder As ElementEncoder(Of T0, T1))
        encoder_core = New ArrayEncoderCore(Of T0, T1)(element_encoder)
    End Sub

    Friend Function Encode(ByVal values As T0()) As FieldNode
        Return encoder_core.Encode(values)
    End Function
End Class
