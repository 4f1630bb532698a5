''' <summary>
''' Stores the ItemCollection passed to its constructor, as a reader over arrays of T0 elements.
''' </summary>
Friend NotInheritable Class ArrayAdapter(Of T0, T1 As Cell)
    Inherits IReader(Of T0())

#Region " Constructors "

    Friend Sub New(source As ItemCollection(Of T0, T1))

        Me.Source = source

    End Sub

#End Region

#Region " Private Fields "

    Private Source As ItemCollection(Of T0, T1)

#End Region

End Class
