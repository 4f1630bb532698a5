''' <summary>
''' Holds one leaf value in two forms: _Value as raw text, and _StringValue escaped and ending in
''' the separator. toString returns the escaped form, while Print writes the raw value unescaped,
''' followed by the separator.
''' </summary>
Friend Class TagSimple
    Inherits TagBase

    Friend _Value As String 'Actual Value
    Friend _StringValue As String 'ToString Value

    Friend Overrides Function toString() As String
        Return _StringValue
    End Function

    Friend Overrides Sub Print(ByRef sb As Text.StringBuilder, indent As String)
        If _Value IsNot Nothing Then
            sb.AppendLine(String.Format("{0}{1}{2}", indent, _Value, Separator))
        Else
            sb.AppendLine(String.Format("{0}{1}", indent, Separator))
        End If
    End Sub
End Class
