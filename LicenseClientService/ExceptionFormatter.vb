' Builds readable text for an exception and its chain of inner exceptions, and formats values for
' display. Truncate shortens strings, and the date, time and timestamp helpers apply fixed format
' strings from StringTable. Each nullable overload uses the same format as its plain one and
' returns a fixed StringTable placeholder when the value is missing.
Imports System.Text

Friend NotInheritable Class ExceptionFormatter

    Private Shared _indent As String = StringTable.GetString(1223383228)

    ''' <summary>
    ''' Returns String.Empty for null or empty input and otherwise at most the first length
    ''' characters, e.g. ("abcdef", 3) gives "abc" and ("ab", 3) gives "ab".
    ''' </summary>
    Friend Shared Function Truncate(value As String, length As Integer) As String
        If Not String.IsNullOrEmpty(value) Then
            If value.Length > length Then
                Return Left(value, length)
            Else
                Return value
            End If
        Else
            Return String.Empty
        End If
    End Function

    Friend Shared Function FormatException(ex As Exception) As String
        Dim builder As New StringBuilder()
        AppendException(String.Empty, ex, builder)
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Writes this exception, then recurses into InnerException with a prefix built from the
    ''' current prefix and _indent, so the whole chain is written outermost first.
    ''' </summary>
    Private Shared Sub AppendException(prefix As String, ex As Exception, ByRef builder As StringBuilder)
        AppendExceptionDetails(prefix, ex, builder)
        If ex.InnerException IsNot Nothing Then
            AppendException(String.Format(StringTable.GetString(1223383221), prefix, _indent), ex.InnerException, builder)
        End If
    End Sub

    ''' <summary>
    ''' Appends the type line, the message, a further labelled line and then the stack trace when
    ''' there is one; message and trace pass through IndentLines so each of their lines carries the
    ''' prefix.
    ''' </summary>
    Private Shared Sub AppendExceptionDetails(prefix As String, ex As Exception, ByRef builder As StringBuilder)
        builder.Append(prefix)
        builder.Append(StringTable.GetString(1223383178))
        builder.Append(ex.GetType())
        builder.Append(Environment.NewLine)
        builder.Append(prefix)
        builder.Append(StringTable.GetString(1223383192))
        builder.Append(IndentLines(ex.Message, prefix))
        builder.Append(prefix)
        builder.Append(StringTable.GetString(1223383917))
        builder.Append(Environment.NewLine)
        If ex.StackTrace IsNot Nothing Then
            builder.Append(IndentLines(ex.StackTrace, prefix))
        End If
    End Sub

    ''' <summary>
    ''' Splits on a StringTable separator and drops empty pieces, then trims leading whitespace from
    ''' each piece and rebuilds it with the prefix and the separator, so blank lines vanish and the
    ''' original indentation is replaced.
    ''' </summary>
    Friend Shared Function IndentLines(text As String, prefix As String) As String
        Dim lines As String() = text.Split(New String() {StringTable.GetString(1223376899)}, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To lines.Length - 1
            lines(i) = String.Format(StringTable.GetString(1223383932), prefix, lines(i).TrimStart(), StringTable.GetString(1223376899))
        Next
        Return String.Concat(lines)
    End Function

    Friend Shared Function FormatTimestamp(value As DateTime) As String
        Return value.ToString(StringTable.GetString(1223383884))
    End Function

    Friend Shared Function FormatTimestamp(value As DateTime?) As String
        If value.HasValue Then
            Return value.Value.ToString(StringTable.GetString(1223383884))
        Else
            Return StringTable.GetString(1223383901)
        End If
    End Function

    Friend Shared Function FormatDate(value As DateTime) As String
        Return value.ToString(StringTable.GetString(1223383893))
    End Function

    Friend Shared Function FormatDate(value As DateTime?) As String
        If value.HasValue Then
            Return value.Value.ToString(StringTable.GetString(1223383893))
        Else
            Return StringTable.GetString(1223383901)
        End If
    End Function

    Friend Shared Function FormatTime(value As DateTime) As String
        Return value.ToString(StringTable.GetString(1223383871))
    End Function

    Friend Shared Function FormatTime(value As DateTime?) As String
        If value.HasValue Then
            Return value.Value.ToString(StringTable.GetString(1223383871))
        Else
            Return StringTable.GetString(1223383901)
        End If
    End Function

End Class
