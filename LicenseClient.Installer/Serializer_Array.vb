''' <summary>
''' Serializers for arrays in which each element becomes one sub-tag of a TagComplex, in index
''' order. The facade classes hold a read backend, a write backend or both, and forward calls to
''' them. The backends take an element serializer and, when reading, require every sub-tag to be
''' exactly the element tag type. The one-parameter forms fix that tag type to TagComplex.
''' </summary>
Friend Class Serializer_Array(Of T)
    Inherits Serializer_Array(Of T, TagComplex)

    Friend Sub New(serializer As ISerializer(Of T))
        MyBase.New(serializer)
    End Sub
End Class

Friend Class Serializer_Array(Of T, TagType As TagBase)
    Implements ISerializer(Of T())

    Private ROCore As ROSerializer_Array_Backend(Of T, TagType)
    Private WOCore As WOSerializer_Array_Backend(Of T, TagType)

#Region "Read Only"
    Friend Function FromTag(tag As TagComplex) As T() Implements IReadOnlySerializerGeneric(Of T(), TagComplex).FromTag
        Return ROCore.FromTag(tag)
    End Function
#End Region
#Region "Write Only"
    Friend Function ToTag(items() As T) As TagComplex Implements IWriteOnlySerializerGeneric(Of T(), TagComplex).ToTag
        Return WOCore.ToTag(items)
    End Function
#End Region

    '#1 Default
    Friend Sub New(serializer As ISerializerGeneric(Of T, TagType))
        ' Both backends share the same element serializer, so one object handles both directions
        ' for each element.
        ROCore = New ROSerializer_Array_Backend(Of T, TagType)(serializer)
        WOCore = New WOSerializer_Array_Backend(Of T, TagType)(serializer)
    End Sub

End Class

'#############
Friend Class ROSerializer_Array(Of T)
    Inherits ROSerializer_Array(Of T, TagComplex)

    Friend Sub New(serializer As IReadOnlySerializer(Of T))
        MyBase.New(serializer)
    End Sub
End Class

Friend Class ROSerializer_Array(Of T, TagType As TagBase)
    Implements IReadOnlySerializer(Of T())

    Private Core As ROSerializer_Array_Backend(Of T, TagType)
#Region "Read Only"
    Friend Function FromTag(tag As TagComplex) As T() Implements IReadOnlySerializerGeneric(Of T(), TagComplex).FromTag
        Return Core.FromTag(tag)
    End Function
#End Region

    Friend Sub New(serializer As IReadOnlySerializerGeneric(Of T, TagType))
        Core = New ROSerializer_Array_Backend(Of T, TagType)(serializer)
    End Sub
End Class
Friend Class WOSerializer_Array(Of T)
    Inherits WOSerializer_Array(Of T, TagComplex)

    Friend Sub New(serializer As IWriteOnlySerializer(Of T))
        MyBase.New(serializer)
    End Sub
End Class
Friend Class WOSerializer_Array(Of T, TagType As TagBase)
    Implements IWriteOnlySerializer(Of T())

    Private Core As WOSerializer_Array_Backend(Of T, TagType)

#Region "Write Only"
    Friend Function ToTag(items() As T) As TagComplex Implements IWriteOnlySerializerGeneric(Of T(), TagComplex).ToTag
        Return Core.ToTag(items)
    End Function
#End Region

    Friend Sub New(serializer As IWriteOnlySerializerGeneric(Of T, TagType))
        Core = New WOSerializer_Array_Backend(Of T, TagType)(serializer)
    End Sub
End Class

#Region "Read/Write"
''' <summary>
''' Read half of the array serializer: it applies the element serializer to each sub-tag in turn.
''' </summary>
Friend Class ROSerializer_Array_Backend(Of T, TagType As TagBase)
    Implements IReadOnlySerializer(Of T())

    Private _Serializer As IReadOnlySerializerGeneric(Of T, TagType)

#Region "Read Only"
    Friend Function FromTag(tag As TagComplex) As T() Implements IReadOnlySerializerGeneric(Of T(), TagComplex).FromTag
        Try
            Dim TagArray() As TagBase = TagEditor.GetTags(tag)
            ' A TagComplex with no sub-tag array reads back as Nothing, not as an empty array.
            If TagArray IsNot Nothing Then
                'Parse Values
                Dim result(TagArray.Length - 1) As T
                For index = 0 To TagArray.Length - 1
                    ' CastTag rejects a sub-tag whose runtime type is not exactly TagType, such as
                    ' a TagSimple where TagComplex is expected. That exception, like any from the
                    ' element serializer, is wrapped by the Catch below.
                    result(index) = _Serializer.FromTag(TagEditor.CastTag(Of TagType)(TagArray, index))
                Next
                Return result
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Every exception is wrapped here with the whole tag's text, including a
            ' SerializerException raised for one element, so the inner exception points at the
            ' failing element.
            Throw New SerializerException("Unexpected Exception occurred while building Object from Tag.", tag.toString, ex)
        End Try
    End Function
#End Region

    Friend Sub New(serializer As IReadOnlySerializerGeneric(Of T, TagType))
        _Serializer = serializer
    End Sub
End Class
Friend Class WOSerializer_Array_Backend(Of T, TagType As TagBase)
    Implements IWriteOnlySerializer(Of T())

    Private _Serializer As IWriteOnlySerializerGeneric(Of T, TagType)

#Region "Write Only"
    Friend Function ToTag(items() As T) As TagComplex Implements IWriteOnlySerializerGeneric(Of T(), TagComplex).ToTag
        ' items must not be Nothing. For 3 items this allocates tags(0) to tags(2), and a
        ' zero-length input gives a TagComplex whose sub-tag array is empty rather than Nothing.
        Dim tags(items.Length - 1) As TagBase
        For index = 0 To items.Length - 1
            tags(index) = _Serializer.ToTag(items(index))
        Next
        Return TagEditor.Generate(tags)
    End Function
#End Region

    Friend Sub New(serializer As IWriteOnlySerializerGeneric(Of T, TagType))
        _Serializer = serializer
    End Sub
End Class
#End Region
