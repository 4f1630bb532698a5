''' <summary>
''' Flattens a dictionary into one list of alternating key and value cells, using the two element
''' converters, and wraps the list as a single node. Two entries give four cells (key1, value1,
''' key2, value2) in the dictionary's enumeration order.
''' </summary>
Friend NotInheritable Class DictionarySerializer(Of T0, T1 As Cell, T2, T3 As Cell)
    Inherits Converter3(Of Dictionary(Of T0, T2))

    Private keySerializer As Converter2(Of T0, T1)
    Private valueSerializer As Converter2(Of T2, T3)

    Friend Sub New(ByVal serKey As Converter2(Of T0, T1), ByVal serEntry As Converter2(Of T2, T3))
        keySerializer = serKey
        valueSerializer = serEntry
    End Sub

    Friend Function Serialize(ByVal values As Dictionary(Of T0, T2)) As FieldNode
        Dim cells As New List(Of Cell)

        For Each entry As KeyValuePair(Of T0, T2) In values
            cells.Add(keySerializer.Serialize(entry.Key))
            cells.Add(valueSerializer.Serialize(entry.Value))
        Next

        ' An empty dictionary still yields a node, built from zero cells.
        Return CellConverter.Convert(cells.ToArray())
    End Function

End Class
