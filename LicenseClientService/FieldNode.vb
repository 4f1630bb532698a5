''' <summary>
''' Cell that holds child cells and renders them in one of two ways: as one line with the children's
''' texts between an opening and a closing marker, or as indented multi-line text between bracket
''' lines.
''' </summary>
Friend NotInheritable Class FieldNode
    Inherits Cell

    Friend Children As Cell()
    Friend IsEnabled As Boolean = True

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' If rendering fails, including when Children is Nothing and ToList throws, the exception text
    ''' is returned in a formatted message instead of being thrown.
    ''' </summary>
    Friend Overrides Function ToText() As String
        Dim result As String
        Try
            Dim opening As String = StringTable.Get(1223375362)
            Dim separator As String = String.Empty
            Dim items As List(Of Cell) = Children.ToList()
            result = opening & String.Join(separator, items.ConvertAll(Of String)(Function(c As Cell) c.ToText())) & StringTable.Get(1223375386)
        Catch ex As Exception
            result = String.Format(StringTable.Get(1223375378), ex.ToString())
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Children render into a separate buffer first. Each of their lines is then re-indented with
    ''' spaces as wide as indent and copied under the opening bracket.
    ''' </summary>
    Friend Overrides Sub AppendText(ByRef sb As System.Text.StringBuilder, ByVal indent As String)
        Dim inner As New System.Text.StringBuilder()
        If Children IsNot Nothing Then
            For Each child As Cell In Children
                If child IsNot Nothing Then
                    child.AppendText(inner, indent)
                Else
                    sb.AppendLine(String.Format(StringTable.Get(1223383221), indent, "¶"c))
                End If
            Next
        End If

        Dim padding As New String(" "c, indent.Length)
        sb.AppendLine(String.Format(StringTable.Get(1223383221), indent, "["c))
        ' Splitting on the newline and skipping empty pieces drops the blank entry left after the
        ' last AppendLine, as well as any blank lines the children wrote.
        For Each line As String In inner.ToString().Split(New String() {Environment.NewLine}, StringSplitOptions.None)
            If line <> String.Empty Then
                sb.AppendLine(String.Format(StringTable.Get(1223383221), padding, line))
            End If
        Next
        sb.AppendLine(String.Format(StringTable.Get(1223383221), padding, "]"c))
    End Sub
End Class
