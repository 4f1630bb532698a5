' Stand-in for the program's hidden-string table: it decodes nothing and holds no text; each id
' comes back as a placeholder such as "[427204387]".
Friend Module StringResolver
    Friend Function dj(id As Integer) As String
        Return "[" & id.ToString() & "]"
    End Function
End Module
