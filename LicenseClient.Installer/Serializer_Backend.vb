''' <summary>
''' Shared engine for fixed-size record serializers. It holds the expected sub-tag count and two
''' delegates supplied by the wrapper classes. On read it checks the count before handing the
''' sub-tag array to the read delegate, and on write it hands a pre-sized empty array to the fill
''' delegate. Wrappers that pass Nothing for one delegate expose only the other direction.
''' </summary>
Friend Class Serializer_Backend(Of T)
    Implements ISerializer(Of T)

    Private _TagCount As Integer
    Private _Del_FromTag As Del_FromTagArray
    Private _Del_ToTag As Del_FillTagArray

#Region "Read Only"
    Friend Delegate Function Del_FromTagArray(tags() As TagBase) As T
    Friend Function FromTag(tag As TagComplex) As T Implements IReadOnlySerializerGeneric(Of T, TagComplex).FromTag
        Try
            Dim TagArray() As TagBase = TagEditor.GetTags(tag)
            If TagArray IsNot Nothing Then
                'check TagCount
                If TagArray.Length = _TagCount Then
                    'Parse Values
                    Return _Del_FromTag(TagArray)
                Else
                    ' The count must match exactly, so with tagCount 3 a tag with 2 or 4 sub-tags
                    ' fails here. The Catch below rethrows this exception unwrapped.
                    Throw New SerializerException(String.Format("Could not build Object from Tag. Expected Sub-Tag-Count={0}. Found{1}", _TagCount.ToString, TagArray.Length.ToString), tag.toString)
                End If
            Else
                Return Nothing
            End If
        Catch ex As SerializerException
            Throw
        Catch ex As Exception
            Throw New SerializerException("Unexpected Exception occurred while building Object from Tag.", tag.toString, ex)
        End Try
    End Function

#End Region

#Region "Write Only"
    Friend Delegate Sub Del_FillTagArray(item As T, ByRef tags() As TagBase)
    Friend Function ToTag(item As T) As TagComplex Implements IWriteOnlySerializerGeneric(Of T, TagComplex).ToTag
        'generate emty tags
        Dim tags(_TagCount - 1) As TagBase
        'let implementing class fill tags
        _Del_ToTag(item, tags)
        'generate TagComplex and return
        Return TagEditor.Generate(tags)
    End Function
#End Region

    Friend Sub New(tagCount As Integer, fromTag As Del_FromTagArray, toTag As Del_FillTagArray)
        _TagCount = tagCount
        _Del_FromTag = fromTag
        _Del_ToTag = toTag
    End Sub
End Class
