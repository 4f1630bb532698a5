''' <summary>
''' Array adapter that produces FieldNode cells, built from the given reader.
''' </summary>
Friend NotInheritable Class SequenceEncoder(Of T0)
    Inherits ArrayAdapter2(Of T0, FieldNode)

    Friend Sub New(ByVal reader As IReader(Of T0))
        MyBase.New(reader)
    End Sub
End Class
