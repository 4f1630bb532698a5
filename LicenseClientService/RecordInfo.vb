''' <summary>
''' Plain field holder for one record; Codes starts as an empty list, while both strings start as
''' Nothing.
''' </summary>
Friend NotInheritable Class RecordInfo

    Friend Index As Integer
    Friend Size As Integer
    Friend Description As String = Nothing
    Friend Flags As Integer
    Friend Kind As Integer
    Friend Token As Guid
    Friend Revision As Integer
    Friend Label As String = Nothing
    Friend Codes As New List(Of Integer)()
    Friend Timestamp As DateTime

End Class
