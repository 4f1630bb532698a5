''' <summary>
''' Converts a component group to and from a two-slot tag array, with the name as a simple tag in
''' slot 0 and the component list as a complex tag in slot 1. The constructor nests a
''' string-to-string dictionary serializer inside an array serializer. Both directions use that
''' chain, so reading and writing must keep the same slot order.
''' </summary>
Friend Class ComponentGroup_Serializer
    Inherits Serializer(Of ComponentGroup_Base)
    Private ComponentList_Serializer As ISerializer(Of Dictionary(Of String, String)())
    Private Component_Serializer As ISerializer(Of Dictionary(Of String, String))

    Protected Overrides Function FromTagArray(tags As TagBase()) As ComponentGroup_Base
        Dim _name As String = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 0))
        Dim _list As Dictionary(Of String, String)() = ComponentList_Serializer.FromTag(TagEditor.CastTag(Of TagComplex)(tags, 1))

        Return New ComponentGroup_Base(_name, Serializer_List.GenList(Of Dictionary(Of String, String))(_list))
    End Function

    Protected Overrides Sub FillTagArray(item As ComponentGroup_Base, ByRef tags() As TagBase)
        tags(0) = TagEditor.Generate(item.Name)
        tags(1) = ComponentList_Serializer.ToTag(item.ComponentList.ToArray)
    End Sub

    Friend Sub New()
        ' The 2 given to the base matches the two tag slots (0 and 1) that are filled and read
        ' here.
        MyBase.New(2)
        Dim string_serializer = New String_Serializer
        ' One string serializer instance handles both the keys and the values of each component
        ' dictionary.
        Component_Serializer = New Serializer_Dictionary(Of String, TagSimple, String, TagSimple)(string_serializer, string_serializer)
        ComponentList_Serializer = New Serializer_Array(Of Dictionary(Of String, String))(Component_Serializer)
    End Sub
End Class
