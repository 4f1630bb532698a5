''' <summary>
''' A bracketed group of child tags that forms an inner node of the tag tree. _Value holds the
''' children in order, and the parser uses isOpen to mark a '[' whose ']' has not been read yet.
''' </summary>
Friend Class TagComplex
    Inherits TagBase

    Friend _Value() As TagBase
    Friend isOpen As Boolean = True

    Friend Overrides Function toString() As String
        Try
            ' Any exception, such as one from a Nothing _Value, is caught and its text is returned
            ' in place of the tag text.
            Return "[" & String.Join("", _Value.ToList.ConvertAll(Of String)(Function(v) v.toString)) & "]"
        Catch ex As Exception
            Return String.Format("Error in TagComplex.toString. {0}", ex.ToString)
        End Try
    End Function

    Friend Overrides Sub Print(ByRef sb As Text.StringBuilder, indent As String)
        Dim t As New Text.StringBuilder
        'get all Subtags
        If _Value IsNot Nothing Then
            For Each s In _Value
                If s IsNot Nothing Then
                    s.Print(t, indent)
                Else
                    t.AppendLine(String.Format("{0}{1}", indent, TagEditor.Separator))
                End If
            Next
        End If

        'Convert SubTags to Lines
        Dim spaces As String = New String(" "c, indent.Length)
        ' Children are first printed into their own builder. Each non-empty line is then
        ' re-indented with spaces as wide as indent and framed by brackets on their own lines.
        sb.AppendLine(String.Format("{0}{1}", indent, TagEditor.LevelSeparatorOpen))
        For Each s In t.ToString.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
            If s <> String.Empty Then sb.AppendLine(String.Format("{0}{1}", spaces, s))
        Next
        sb.AppendLine(String.Format("{0}{1}", spaces, TagEditor.LevelSeparatorClose))
    End Sub
End Class
