''' <summary>
''' Base for types that are only written: a subclass gives the sub-tag count and FillTagArray, and
''' the backend hands it a pre-sized empty array to fill before wrapping it in a TagComplex.
''' </summary>
Friend MustInherit Class WriteOnlySerializer(Of T)
    Implements IWriteOnlySerializer(Of T)

    Private Core As Serializer_Backend(Of T)

#Region "Write Only"
    Protected MustOverride Sub FillTagArray(item As T, ByRef tags() As TagBase)
    Friend Function ToTag(item As T) As TagComplex
        Return Core.ToTag(item)
    End Function
    Private Function ToTag_WOS(item As T) As TagComplex Implements IWriteOnlySerializerGeneric(Of T, TagComplex).ToTag
        Return ToTag(item)
    End Function
#End Region

    Protected Sub New(tagCount As Integer)
        Core = New Serializer_Backend(Of T)(tagCount, Nothing, AddressOf FillTagArray)
    End Sub
End Class
