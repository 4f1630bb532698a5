''' <summary>
''' Reads a T from a field node through a PartReader that is given the expected part count and uses
''' the subclass's ParseParts to turn the cells into a value.
''' </summary>
Friend MustInherit Class ResultConverter(Of T)
    Implements IReader(Of T)

    Private _reader As PartReader(Of T)

    Protected MustOverride Function ParseParts(parts As Cell()) As T

    Protected Sub New(partCount As Integer)
        _reader = New PartReader(Of T)(partCount, New PartReader(Of T).PartParser(AddressOf ParseParts), Nothing)
    End Sub

    Friend Function Read(node As FieldNode) As T Implements IReader(Of T).Read
        Return _reader.Read(node)
    End Function
End Class
