''' <summary>
''' Reads a dongle record for an id. When the read succeeds, it turns the id, the caller's data and
''' the record's flags into three named entries, which a ModuleBuilder assembles into a module
''' descriptor. The base path is the application directory joined with a fixed file name.
''' </summary>
Friend NotInheritable Class ReportLocator
    Private base_path As String
    Private file_name As String

    Friend Sub New()
        file_name = StringTable.Get(1223388780)
        ' GetFileName reads file_name, so this line must stay after the assignment above or the
        ' path would lose its file name.
        base_path = IO.Path.Combine(My.Application.Info.DirectoryPath, GetFileName())
    End Sub

    Friend Function GetBasePath() As String
        Return base_path
    End Function

    Friend Function GetFileName() As String
        Return file_name
    End Function

    ''' <summary>
    ''' Returns Nothing when the dongle read reports any status other than StatusOk. The status is
    ''' handed to the reader and then passed back to the caller.
    ''' </summary>
    Friend Function Export(ByVal id As Integer, ByVal data As Byte(), ByRef status As ProtocolConstants.HaspStatus) As ModuleDescriptor
        Dim result As ModuleDescriptor
        Dim entries As ErrorBase() = ReadEntries(id, data, status)
        If entries Is Nothing Then
            result = Nothing
        Else
            Dim builder As New ModuleBuilder()
            result = builder.Build(entries)
        End If
        Return result
    End Function

    Private Function ReadEntries(ByVal id As Integer, ByVal data As Byte(), ByRef status As ProtocolConstants.HaspStatus) As ErrorBase()
        Dim result As ErrorBase()
        Dim record As ProtocolConstants.DongleRecord = DongleReader.ReadRecord(id, status)
        If status <> ProtocolConstants.HaspStatus.StatusOk Then
            result = Nothing
        Else
            result = BuildEntries(id, data, record._flags)
        End If
        Return result
    End Function

    Private Function BuildEntries(ByVal id As Integer, ByVal data As Byte(), ByVal flags As Integer) As ErrorBase()
        ' The data travels as Base64 text. Each of the three entries stores its value under the
        ' same attribute name; for example, id 7 is stored as the text 7.
        Dim encoded As String = Convert.ToBase64String(data)
        Dim idEntry As New ErrorBase(StringTable.Get(1223388795))
        idEntry.GetAttributes().Add(StringTable.Get(1223388737), id.ToString())
        Dim dataEntry As New ErrorBase(StringTable.Get(1223388757))
        dataEntry.GetAttributes().Add(StringTable.Get(1223388737), encoded)
        Dim flagsEntry As New ErrorBase(StringTable.Get(1223388709))
        flagsEntry.GetAttributes().Add(StringTable.Get(1223388737), flags.ToString())
        Return New ErrorBase() {idEntry, dataEntry, flagsEntry}
    End Function
End Class
