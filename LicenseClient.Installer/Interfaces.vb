''' <summary>
''' Serializer contracts that turn an item of type T into a tag and back. The Generic forms let the
''' tag type be any TagBase subclass, while the plain forms fix it to TagComplex. ISerializer
''' combines reading and writing.
''' </summary>
Friend Interface IReadOnlySerializerGeneric(Of T, TagType As {TagBase})
    Function FromTag(tag As TagType) As T
End Interface
Friend Interface IReadOnlySerializer(Of T)
    Inherits IReadOnlySerializerGeneric(Of T, TagComplex)
End Interface

Friend Interface IWriteOnlySerializerGeneric(Of T, TagType As {TagBase})
    Function ToTag(item As T) As TagType
End Interface
Friend Interface IWriteOnlySerializer(Of T)
    Inherits IWriteOnlySerializerGeneric(Of T, TagComplex)
End Interface

Friend Interface ISerializerGeneric(Of T, TagType As {TagBase})
    Inherits IWriteOnlySerializerGeneric(Of T, TagType)
    Inherits IReadOnlySerializerGeneric(Of T, TagType)
End Interface
Friend Interface ISerializer(Of T)
    Inherits ISerializerGeneric(Of T, TagComplex)
    Inherits IReadOnlySerializer(Of T)
    Inherits IWriteOnlySerializer(Of T)
End Interface
