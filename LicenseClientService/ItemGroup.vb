''' <summary>
''' Data holder pairing an index, name and path with settings and ConfigRecord items.
''' </summary>
Friend NotInheritable Class ItemGroup
    Friend Index As Integer
    Friend Name As String
    Friend Path As String
    Friend Settings As ProtocolInfo
    Friend Items As List(Of ConfigRecord)
End Class
