''' <summary>
''' Record of a session's start and end times, count, duration, active flag, code, name and
''' description. Each field is set only by the constructor, and the class exposes no accessors for
''' them.
''' </summary>
Friend NotInheritable Class SessionInfo
    Private _startTime As DateTime
    Private _endTime As DateTime
    Private _count As Integer
    Private _duration As TimeSpan
    Private _active As Boolean
    Private _code As Integer
    Private _name As String
    Private _description As String

    Public Sub New(ByVal startTime As DateTime, ByVal endTime As DateTime, ByVal count As Integer, ByVal duration As TimeSpan, ByVal active As Boolean, ByVal code As Integer, ByVal name As String, ByVal description As String)
        _startTime = startTime
        _endTime = endTime
        _count = count
        _duration = duration
        _active = active
        _code = code
        _name = name
        _description = description
    End Sub
End Class
