''' <summary>
''' Groups an entry header, a pair of strings and a collection of items into one record. It either
''' builds each part from loose values or takes ready-made parts. The getters return the stored
''' objects themselves, so changes made through them affect the record.
''' </summary>
Friend NotInheritable Class EntryRecord

    Private recordHeader As EntryHeader
    Private details As StringPair
    Private entries As EntryCollection(Of EntryItem)

    Friend Sub New(ByVal data As Byte(), ByVal hardware As HardwareKind, ByVal machine As MachineKind, ByVal number As Integer, ByVal id As Guid, ByVal name As String, ByVal value1 As Integer, ByVal value2 As Integer, ByVal value3 As Integer, ByVal firstDate As DateTime, ByVal secondDate As DateTime, ByVal note As String, ByVal pairFirst As String, ByVal pairSecond As String, ByVal items As List(Of EntryItem))
        ' The machine kind is passed before the hardware kind here, the reverse of this
        ' constructor's own parameter order.
        recordHeader = New EntryHeader(data, machine, hardware, number, id, name, value1, value2, value3, firstDate, secondDate, note)
        details = New StringPair(pairFirst, pairSecond)
        entries = New EntryCollection(Of EntryItem)(items)
    End Sub

    Friend Sub New(ByVal _header As EntryHeader, ByVal _details As StringPair, ByVal _entries As EntryCollection(Of EntryItem))
        recordHeader = _header
        details = _details
        entries = _entries
    End Sub

    Friend Function GetHeader() As EntryHeader
        Return recordHeader
    End Function

    Friend Function GetDetails() As StringPair
        Return details
    End Function

    Friend Function GetEntries() As EntryCollection(Of EntryItem)
        Return entries
    End Function

End Class
