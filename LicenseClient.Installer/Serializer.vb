''' <summary>
''' Base for two-way serializers of a fixed-size record: a subclass passes the sub-tag count to the
''' constructor and implements FromTagArray and FillTagArray. The shared backend calls these after
''' checking or sizing the sub-tag array.
''' </summary>
Friend MustInherit Class Serializer(Of T)
    Implements ISerializer(Of T)

    Private Core As Serializer_Backend(Of T)

#Region "Read Only"
    Protected MustOverride Function FromTagArray(tags() As TagBase) As T
    Friend Function FromTag(tag As TagComplex) As T
        ' A TagComplex with no sub-tag array, which ToTag produces for Nothing, reads back as
        ' Nothing, so Nothing round-trips.
        If tag._Value IsNot Nothing Then
            Return Core.FromTag(tag)
        Else
            Return Nothing
        End If
    End Function
    Private Function FromTag_S(tag As TagComplex) As T Implements IReadOnlySerializerGeneric(Of T, TagComplex).FromTag
        Return FromTag(tag)
    End Function
#End Region

#Region "Write Only"
    Protected MustOverride Sub FillTagArray(item As T, ByRef tags() As TagBase)
    Friend Function ToTag(item As T) As TagComplex
        If item IsNot Nothing Then
            Return Core.ToTag(item)
        Else
            Return New TagComplex
        End If
    End Function
    Private Function ToTag_S(item As T) As TagComplex Implements IWriteOnlySerializerGeneric(Of T, TagComplex).ToTag
        Return ToTag(item)
    End Function
#End Region

    Protected Sub New(tagCount As Integer)
        Core = New Serializer_Backend(Of T)(tagCount, AddressOf FromTagArray, AddressOf FillTagArray)
    End Sub
End Class
