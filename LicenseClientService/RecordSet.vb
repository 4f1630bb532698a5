''' <summary>
''' Data holder for a list of records, each with an id, a timestamp and entries whose date and
''' start/end values are Nullable.
''' </summary>
Friend NotInheritable Class RecordSet
    Friend Records As List(Of Record)

    Friend NotInheritable Class Record
        Friend Id As Integer
        Friend Timestamp As Date
        Friend Entries As List(Of Entry)
    End Class

    Friend NotInheritable Class Entry
        Friend Number As Integer
        Friend OptionalDate As Date?
        Friend OptionalStart As Integer?
        Friend OptionalEnd As Integer?
    End Class
End Class
