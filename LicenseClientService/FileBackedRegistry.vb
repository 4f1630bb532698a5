''' <summary>
''' Keeps a name-keyed set of RouteKey entries persisted to a file in the application directory. It
''' loads that file at construction or, when the file is absent, creates an empty dictionary that
''' ignores case and saves it at once. RegisterEntry adds unknown names as Added and replaces
''' entries whose content differs as Updated (or still Added if the old one was), carrying over the
''' stored label; identical content returns False. UpdateEntryNames relabels entries found by Item2,
''' marks each found entry Unchanged, and saves and raises EntriesUpdated once only when some label
''' changed. I/O failures are logged as fatal and rethrown.
''' </summary>
Friend NotInheritable Class FileBackedRegistry

    Private _entries As Dictionary(Of String, RouteKey)
    Private _filePath As String
    Private _readOnlyEntries As ReadOnlyList(Of KeyValuePair(Of String, RouteKey))
    Private _logger As TuTLogger.Logger

    Friend Event EntryAdded As EntryAddedHandler
    Friend Event EntryUpdated As EntryUpdatedHandler
    Friend Event EntriesUpdated As EntriesUpdatedHandler

    Friend Sub New(logger As TuTLogger.Logger)
        _filePath = String.Format(StringTable.GetString(1223367558), My.Application.Info.DirectoryPath)
        _logger = logger.CreateSubLogger(StringTable.GetString(1223367270), 0)
        LoadEntries()
        _readOnlyEntries = New ReadOnlyList(Of KeyValuePair(Of String, RouteKey))(_entries)
    End Sub

    Friend Sub UpdateEntryNames(names As List(Of Tuple(Of String, String)))
        Dim item As Tuple(Of String, String)
        Dim entry As RouteKey
        Dim changed As New List(Of RouteKey)()
        For Each item In names
            If _entries.ContainsKey(item.Item2) Then
                entry = _entries(item.Item2)
                If Not String.IsNullOrEmpty(item.Item1) AndAlso item.Item1 <> entry._label Then
                    entry._label = item.Item1
                    changed.Add(entry)
                End If
                entry._kind = RouteKey.RouteKind.Unchanged
            Else
                _logger.Log(TuTLogger.Level.Warning, TuTLogger.Target.EventLog, 5, Nothing, String.Format(StringTable.GetString(1223367246), item.Item2), String.Empty, String.Empty, String.Empty)
            End If
        Next
        If changed.Count > 0 Then
            SaveEntries()
            RaiseEvent EntriesUpdated(changed.ToArray())
        End If
    End Sub

    Friend Function RegisterEntry(entry As RouteKey) As Boolean
        If _entries.ContainsKey(entry._name) Then
            Dim existing As RouteKey = _entries(entry._name)
            If Not entry.HasSameContent(existing) Then
                If existing._kind = RouteKey.RouteKind.Added Then
                    entry._kind = RouteKey.RouteKind.Added
                Else
                    entry._kind = RouteKey.RouteKind.Updated
                End If
                entry._label = existing._label
                _entries(entry._name) = entry
                SaveEntries()
                _logger.Log(TuTLogger.Level.Info, TuTLogger.Target.EventLog, 5, Nothing, String.Format(StringTable.GetString(1223367219), entry._name), String.Empty, String.Empty, String.Empty)
                RaiseEvent EntryUpdated(entry)
                Return True
            Else
                _logger.Log(TuTLogger.Level.Info, TuTLogger.Target.EventLog, 5, Nothing, String.Format(StringTable.GetString(1223367400), entry._name), String.Empty, String.Empty, String.Empty)
                Return False
            End If
        Else
            entry._kind = RouteKey.RouteKind.Added
            _entries.Add(entry._name, entry)
            SaveEntries()
            _logger.Log(TuTLogger.Level.Info, TuTLogger.Target.EventLog, 5, Nothing, String.Format(StringTable.GetString(1223367389), entry._name), String.Empty, String.Empty, String.Empty)
            RaiseEvent EntryAdded(entry)
            Return True
        End If
    End Function

    Friend Function ContainsEntry(name As String) As Boolean
        Return _entries.ContainsKey(name)
    End Function

    Friend Function FindEntry(name As String) As RouteKey
        Dim entry As RouteKey = Nothing
        _entries.TryGetValue(name, entry)
        Return entry
    End Function

    Friend Function GetReadOnlyEntries() As ReadOnlyList(Of KeyValuePair(Of String, RouteKey))
        Return _readOnlyEntries
    End Function

    Private Sub LoadEntries()
        If New IO.FileInfo(_filePath).Exists Then
            Dim readError As IO.IOException = Nothing
            Dim text As String = FileHelper.TryReadAllText(_filePath, readError)
            If readError IsNot Nothing Then
                _logger.Log(TuTLogger.Level.Fatal, TuTLogger.Target.File, 0, readError, StringTable.GetString(1223367348), String.Empty, String.Empty, String.Empty)
                Throw readError
            End If
            Dim adapter As New DictionaryAdapter(Of String, TextEntry, RouteKey, FieldNode)(New StringKeyConverter(), New EntryValueConverter())
            _entries = adapter.Deserialize(TreeParser.ParseText(text))
            Return
        End If
        _entries = New Dictionary(Of String, RouteKey)(StringComparer.InvariantCultureIgnoreCase)
        SaveEntries()
    End Sub

    Private Sub SaveEntries()
        Dim writeError As IO.IOException = Nothing
        Dim adapter As New DictionaryAdapter(Of String, TextEntry, RouteKey, FieldNode)(New StringKeyConverter(), New EntryValueConverter())
        FileHelper.TryWriteAllText(CellConverter.ToText(adapter.Serialize(_entries)), _filePath, writeError)
        If writeError IsNot Nothing Then
            _logger.Log(TuTLogger.Level.Fatal, TuTLogger.Target.File, 0, writeError, StringTable.GetString(1223366004), String.Empty, String.Empty, String.Empty)
            Throw writeError
        End If
    End Sub

    Friend Delegate Sub EntryAddedHandler(entry As RouteKey)
    Friend Delegate Sub EntryUpdatedHandler(entry As RouteKey)
    Friend Delegate Sub EntriesUpdatedHandler(entries As RouteKey())

End Class
