' Stand-in for the outside logging library TuTLogger (not available here): only the members the
' licence client service calls. Every logger really writes each message as one text line; the
' console logger writes it to the console, whatever the message's target.

Public Enum Level
    Debug
    Warning
    [Error]
    Fatal
End Enum

Public Enum Target
    LocalConsole
    File
    All
End Enum

''' <summary>One log message: level, target, event id, optional exception and up to four texts.</summary>
Public Class LogMsg
    Public ReadOnly Level As Level
    Public ReadOnly Target As Target
    Public ReadOnly Id As Integer
    Public ReadOnly Exception As Exception
    Public ReadOnly Message1 As String
    Private ReadOnly _more As String()

    Public Sub New(level As Level, target As Target, id As Integer, ex As Exception, message1 As String, ParamArray more As String())
        Me.Level = level
        Me.Target = target
        Me.Id = id
        Me.Exception = ex
        Me.Message1 = message1
        _more = more
    End Sub

    ''' <summary>"time level target #id [source] text | more texts (ExceptionType: message) for the exception and each cause".</summary>
    Friend Function ToLine(source As String) As String
        Dim texts As New List(Of String) From {Message1}
        texts.AddRange(_more.Where(Function(s) Not String.IsNullOrEmpty(s)))
        Dim line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2} #{3} [{4}] {5}", DateTime.Now, Level, Target, Id, source, String.Join(" | ", texts))
        Dim cause As Exception = Exception
        While cause IsNot Nothing
            line &= String.Format(" ({0}: {1})", cause.GetType().Name, cause.Message)
            cause = cause.InnerException
        End While
        Return line
    End Function
End Class

''' <summary>Writes log messages as lines; sub-loggers write through their parent under their own name.</summary>
Public MustInherit Class Logger
    Private ReadOnly _name As String

    Protected Sub New(name As String)
        _name = name
    End Sub

    Protected MustOverride Sub WriteLine(line As String)

    Public Sub Log(level As Level, target As Target, id As Integer, ex As Exception, message1 As String, message2 As String, message3 As String, message4 As String)
        Log(New LogMsg(level, target, id, ex, message1, message2, message3, message4))
    End Sub

    Public Sub Log(msg As LogMsg)
        WriteLine(msg.ToLine(_name))
    End Sub

    Public Function CreateSubLogger(name As String, id As Integer) As Logger
        Return New SubLogger(Me, If(String.IsNullOrEmpty(_name), name, _name & "/" & name))
    End Function

    Private NotInheritable Class SubLogger
        Inherits Logger
        Private ReadOnly _parent As Logger

        Friend Sub New(parent As Logger, name As String)
            MyBase.New(name)
            _parent = parent
        End Sub

        Protected Overrides Sub WriteLine(line As String)
            _parent.WriteLine(line)
        End Sub
    End Class
End Class

''' <summary>The logger that writes every message to the console.</summary>
Public Class ConsoleLogger
    Inherits Logger

    Public Sub New()
        MyBase.New("LicenseClient")
    End Sub

    Protected Overrides Sub WriteLine(line As String)
        Console.WriteLine(line)
    End Sub
End Class
