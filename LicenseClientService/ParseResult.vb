''' <summary>
''' Bundles what a parse produces: header keys, section keys, route keys, report items, a root log
''' entry and a map from integers to names. The first constructor starts every collection empty
''' around the given root. The second stores the caller's objects as given, without copying them.
''' Every getter returns the live object, so anything added through it becomes part of this result.
''' </summary>
Friend NotInheritable Class ParseResult

    Private headers As List(Of Key)
    Private sections As List(Of RecordKey)
    Private links As List(Of RouteKey)
    Private fields As List(Of ReportItem)
    Private root As LogEntry
    Private names As Dictionary(Of Integer, String)

    Friend Sub New(ByVal _root As LogEntry)
        headers = New List(Of Key)()
        sections = New List(Of RecordKey)()
        links = New List(Of RouteKey)()
        fields = New List(Of ReportItem)()
        names = New Dictionary(Of Integer, String)()
        root = _root
    End Sub

    ''' <summary>
    ''' Any argument may be Nothing, in which case the matching getter returns Nothing.
    ''' </summary>
    Friend Sub New(ByVal _headers As List(Of Key), ByVal _sections As List(Of RecordKey), ByVal _links As List(Of RouteKey), ByVal _fields As List(Of ReportItem), ByVal _root As LogEntry, ByVal _names As Dictionary(Of Integer, String))
        headers = _headers
        sections = _sections
        links = _links
        fields = _fields
        root = _root
        names = _names
    End Sub

    Friend Function GetHeaders() As List(Of Key)
        Return headers
    End Function

    Friend Function GetSections() As List(Of RecordKey)
        Return sections
    End Function

    Friend Function GetLinks() As List(Of RouteKey)
        Return links
    End Function

    Friend Function GetFields() As List(Of ReportItem)
        Return fields
    End Function

    Friend Function GetRoot() As LogEntry
        Return root
    End Function

    Friend Function GetNames() As Dictionary(Of Integer, String)
        Return names
    End Function

End Class
