''' <summary>
''' Root of the tag tree; the base returns an empty string and prints nothing.
''' </summary>
Friend MustInherit Class TagBase
    Friend Overridable Function toString() As String
        Return String.Empty
    End Function

    Friend Overridable Sub Print(ByRef sb As Text.StringBuilder, indent As String)
        'do nothing
    End Sub
End Class
