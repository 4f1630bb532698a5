''' <summary>
''' Base for types that can only be read from a TagComplex: a subclass gives the expected sub-tag
''' count and FromTagArray, and the shared backend checks the count before calling it.
''' </summary>
Friend MustInherit Class ReadOnlySerializer(Of T)
    Implements IReadOnlySerializer(Of T)

    Private Core As Serializer_Backend(Of T)

#Region "Read Only"
    Protected MustOverride Function FromTagArray(tags() As TagBase) As T
    Friend Function FromTag(tag As TagComplex) As T
        Return Core.FromTag(tag)
    End Function
    Private Function FromTag_ROS(tag As TagComplex) As T Implements IReadOnlySerializerGeneric(Of T, TagComplex).FromTag
        Return FromTag(tag)
    End Function
#End Region

    Protected Sub New(tagCount As Integer)
        Core = New Serializer_Backend(Of T)(tagCount, AddressOf FromTagArray, Nothing)
    End Sub
End Class
