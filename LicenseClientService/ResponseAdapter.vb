''' <summary>
''' Array encoder producing FieldNode output, whose per-element behaviour comes wholly from the
''' given encoder.
''' </summary>
Friend NotInheritable Class ResponseAdapter(Of T)
    Inherits ArrayEncoder(Of T, FieldNode)

    Friend Sub New(encoder As ElementEncoder(Of T))
        MyBase.New(encoder)
    End Sub
End Class
