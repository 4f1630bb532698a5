''' <summary>
''' Holds an identifier with an optional path, argument array, integer level and read-only tag list
''' as mutable fields. The full constructor sets all five; the level-and-tags constructor leaves
''' Path and Arguments as Nothing; the id-only constructor also leaves Tags as Nothing and sets
''' Level to -1.
''' </summary>
Friend NotInheritable Class LabelInfo

    Friend Id As String
    Friend Path As String
    Friend Arguments() As String
    Friend Level As Integer
    Friend Tags As IReadOnlyList(Of String)

    Friend Sub New(ByVal id As String, ByVal path As String, ByVal arguments() As String, ByVal level As Integer, ByVal tags As IReadOnlyList(Of String))
        Me.Id = id
        Me.Path = path
        Me.Arguments = arguments
        Me.Level = level
        Me.Tags = tags
    End Sub

    Friend Sub New(ByVal id As String, ByVal level As Integer, ByVal tags As IReadOnlyList(Of String))
        Me.Id = id
        Me.Path = Nothing
        Me.Arguments = Nothing
        Me.Level = level
        Me.Tags = tags
    End Sub

    Friend Sub New(ByVal id As String)
        Me.Id = id
        Me.Path = Nothing
        Me.Arguments = Nothing
        Me.Level = -1
        Me.Tags = Nothing
    End Sub
End Class
