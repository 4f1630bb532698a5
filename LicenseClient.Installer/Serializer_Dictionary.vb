''' <summary>
''' Serializes a Dictionary as one flat TagComplex whose sub-tags alternate key and value, so {a:1,
''' b:2} becomes key a, value 1, key b, value 2. Both facade classes forward to a shared backend
''' built from a key serializer and a value serializer. The form taking plain ISerializer arguments
''' fixes both tag types to TagComplex, while the four-parameter form lets keys or values use
''' another TagBase subclass.
''' </summary>
Friend Class Serializer_Dictionary(Of TKey, TValue)
    Implements ISerializer(Of Dictionary(Of TKey, TValue))

    Private Core As Serializer_Dictionary_Backend(Of TKey, TagComplex, TValue, TagComplex)

#Region "Read Only"
    Friend Function FromTag(tag As TagComplex) As Dictionary(Of TKey, TValue) Implements IReadOnlySerializerGeneric(Of Dictionary(Of TKey, TValue), TagComplex).FromTag
        Return Core.FromTag(tag)
    End Function
#End Region
#Region "Write Only"
    Friend Function ToTag(items As Dictionary(Of TKey, TValue)) As TagComplex Implements IWriteOnlySerializerGeneric(Of Dictionary(Of TKey, TValue), TagComplex).ToTag
        Return Core.ToTag(items)
    End Function
#End Region

    Friend Sub New(keySerializer As ISerializer(Of TKey), valueSerializer As ISerializer(Of TValue))
        Core = New Serializer_Dictionary_Backend(Of TKey, TagComplex, TValue, TagComplex)(keySerializer, valueSerializer)
    End Sub
End Class
Friend Class Serializer_Dictionary(Of TKey, KeyTagType As TagBase, TValue, ValueTagType As TagBase)
    Implements ISerializer(Of Dictionary(Of TKey, TValue))

    Private Core As Serializer_Dictionary_Backend(Of TKey, KeyTagType, TValue, ValueTagType)

#Region "Read Only"
    Friend Function FromTag(tag As TagComplex) As Dictionary(Of TKey, TValue) Implements IReadOnlySerializerGeneric(Of Dictionary(Of TKey, TValue), TagComplex).FromTag
        Return Core.FromTag(tag)
    End Function
#End Region
#Region "Write Only"
    Friend Function ToTag(items As Dictionary(Of TKey, TValue)) As TagComplex Implements IWriteOnlySerializerGeneric(Of Dictionary(Of TKey, TValue), TagComplex).ToTag
        Return Core.ToTag(items)
    End Function
#End Region

    Friend Sub New(keySerializer As ISerializerGeneric(Of TKey, KeyTagType), valueSerializer As ISerializerGeneric(Of TValue, ValueTagType))
        Core = New Serializer_Dictionary_Backend(Of TKey, KeyTagType, TValue, ValueTagType)(keySerializer, valueSerializer)
    End Sub
End Class

Friend Class Serializer_Dictionary_Backend(Of TKey, KeyTagType As TagBase, TValue, ValueTagType As TagBase)
    Implements ISerializer(Of Dictionary(Of TKey, TValue))

    Private _KeySerializer As ISerializerGeneric(Of TKey, KeyTagType)
    Private _ValueSerializer As ISerializerGeneric(Of TValue, ValueTagType)

    Friend Function FromTag(tag As TagComplex) As Dictionary(Of TKey, TValue) Implements IReadOnlySerializerGeneric(Of Dictionary(Of TKey, TValue), TagComplex).FromTag
        Try
            Dim TagArray() As TagBase = TagEditor.GetTags(tag)
            ' The dictionary is created before the null check, so a TagComplex with no sub-tag
            ' array reads back as an empty dictionary rather than Nothing.
            Dim result As New Dictionary(Of TKey, TValue)
            If TagArray IsNot Nothing Then
                ' Pairs start at even indexes. With an odd sub-tag count, index + 1 falls outside
                ' the array on the last step, and that exception is wrapped below. Each key tag
                ' must be exactly KeyTagType and each value tag exactly ValueTagType.
                For index = 0 To TagArray.Length - 1 Step 2
                    ' Dictionary.Add throws on a repeated key, so duplicate keys in the tag fail
                    ' the whole read instead of overwriting.
                    result.Add(_KeySerializer.FromTag(TagEditor.CastTag(Of KeyTagType)(TagArray, index)), _ValueSerializer.FromTag(TagEditor.CastTag(Of ValueTagType)(TagArray, index + 1)))
                Next
            End If
            Return result
        Catch ex As Exception
            ' Any failure is wrapped with the text of the whole tag, including a
            ' SerializerException from a key or value serializer.
            Throw New SerializerException("Unexpected Exception occurred while building Object from Tag.", tag.toString, ex)
        End Try
    End Function


    ''' <summary>
    ''' items must not be Nothing. Pairs are written in the dictionary's enumeration order.
    ''' </summary>
    Friend Function ToTag(items As Dictionary(Of TKey, TValue)) As TagComplex Implements IWriteOnlySerializerGeneric(Of Dictionary(Of TKey, TValue), TagComplex).ToTag
        Dim result As New List(Of TagBase)
        For Each kvp In items
            result.Add(_KeySerializer.ToTag(kvp.Key))
            result.Add(_ValueSerializer.ToTag(kvp.Value))
        Next
        ' The result has twice as many sub-tags as the dictionary has entries, and an empty
        ' dictionary gives an empty sub-tag array.
        Return TagEditor.Generate(result.ToArray)
    End Function

    Friend Sub New(keySerializer As ISerializerGeneric(Of TKey, KeyTagType), valueSerializer As ISerializerGeneric(Of TValue, ValueTagType))
        _KeySerializer = keySerializer
        _ValueSerializer = valueSerializer
    End Sub

End Class
