''' <summary>
''' Log record holding a source, a numeric code and level, a title, detail and note, and a creation
''' time, each exposed through a getter and setter pair.
''' </summary>
Friend NotInheritable Class LogEntry
    Private _source As LogSource
    Private _code As Integer
    Private _level As Integer
    Private _title As String
    Private _detail As String
    ''' <summary>
    ''' Comes from DateTime.Now in the non-empty constructors, so it is local time, not UTC.
    ''' </summary>
    Private _timestamp As DateTime
    Private _note As String

    ''' <summary>
    ''' Leaves every field at its default, so the timestamp stays DateTime.MinValue and the strings
    ''' stay Nothing until their setters run.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Stamps the entry with the local time and starts title and detail as empty strings. The note
    ''' is not set and stays Nothing.
    ''' </summary>
    Friend Sub New(ByVal source As LogSource, ByVal code As Integer, ByVal level As Integer)
        SetSource(source)
        SetCode(code)
        SetTimestamp(DateTime.Now)
        SetLevel(level)
        SetTitle(String.Empty)
        SetDetail(String.Empty)
    End Sub

    ''' <summary>
    ''' Same as the three-argument form, but also records the note.
    ''' </summary>
    Friend Sub New(ByVal source As LogSource, ByVal code As Integer, ByVal level As Integer, ByVal note As String)
        SetSource(source)
        SetCode(code)
        SetLevel(level)
        SetTimestamp(DateTime.Now)
        SetNote(note)
        SetTitle(String.Empty)
        SetDetail(String.Empty)
    End Sub

    ''' <summary>
    ''' Sets every field from the arguments except the timestamp, which is taken from the local
    ''' clock.
    ''' </summary>
    Friend Sub New(ByVal source As LogSource, ByVal code As Integer, ByVal level As Integer, ByVal title As String, ByVal detail As String, ByVal note As String)
        SetSource(source)
        SetCode(code)
        SetLevel(level)
        SetTimestamp(DateTime.Now)
        SetTitle(title)
        SetDetail(detail)
        SetNote(note)
    End Sub

    Friend Function GetSource() As LogSource
        Return _source
    End Function

    Friend Sub SetSource(ByVal value As LogSource)
        _source = value
    End Sub

    Friend Function GetCode() As Integer
        Return _code
    End Function

    Friend Sub SetCode(ByVal value As Integer)
        _code = value
    End Sub

    Friend Function GetLevel() As Integer
        Return _level
    End Function

    Friend Sub SetLevel(ByVal value As Integer)
        _level = value
    End Sub

    Friend Function GetTitle() As String
        Return _title
    End Function

    Friend Sub SetTitle(ByVal value As String)
        _title = value
    End Sub

    Friend Function GetDetail() As String
        Return _detail
    End Function

    Friend Sub SetDetail(ByVal value As String)
        _detail = value
    End Sub

    Friend Function GetTimestamp() As DateTime
        Return _timestamp
    End Function

    Friend Sub SetTimestamp(ByVal value As DateTime)
        _timestamp = value
    End Sub

    Friend Function GetNote() As String
        Return _note
    End Function

    ''' <summary>
    ''' Any string is accepted, including Nothing; nothing here validates values.
    ''' </summary>
    Friend Sub SetNote(ByVal value As String)
        _note = value
    End Sub
End Class
