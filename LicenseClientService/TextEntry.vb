Friend NotInheritable Class TextEntry
    Inherits Cell

    Friend Label As String
    Friend Value As String

    Friend Sub New()
    End Sub

    Friend Overrides Function Text() As String
        Return Me.Value
    End Function
    ''' <summary>
    ''' Value is never written here. Both branches emit a literal ¶ character, with or without the
    ''' label.
    ''' </summary>
    Friend Overrides Sub AppendTo(ByRef _Text As System.Text.StringBuilder, ByVal newLine As String)
        If Not Me.Label Is Nothing Then
            _Text.AppendLine(String.Format("{0}: attribute({1}=^{2}^)", newLine, Me.Label, "¶"c))
        Else
            _Text.AppendLine(String.Format("{0}: attribute()={1}", newLine, "¶"c))
        End If
    End Sub
End Class
