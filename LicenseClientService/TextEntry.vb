''' <summary>
''' Cell holding a label and a value. ToText returns Value, while AppendText writes the indent, the
''' label if there is one and a fixed ¶ mark instead of the value.
''' </summary>
Friend NotInheritable Class TextEntry
    Inherits Cell

    Friend Label As String
    Friend Value As String

    Friend Sub New()
    End Sub

    Friend Overrides Function ToText() As String
        Return Me.Value
    End Function
    Friend Overrides Sub AppendText(ByRef sb As System.Text.StringBuilder, ByVal indent As String)
        If Not Me.Label Is Nothing Then
            sb.AppendLine(String.Format("{0}: attribute({1}=^{2}^)", indent, Me.Label, "¶"c))
        Else
            sb.AppendLine(String.Format("{0}: attribute()={1}", indent, "¶"c))
        End If
    End Sub
End Class
