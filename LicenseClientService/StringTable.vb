' Stand-in for the service's hidden string table, whose texts can't be had here. It decodes nothing:
' every id, whichever accessor asks for it, gives the placeholder "[id]".
Friend Module StringTable

    Friend Function [Get](id As Integer) As String
        Return "[" & id.ToString() & "]"
    End Function

    Friend Function GetString(id As Integer) As String
        Return [Get](id)
    End Function

    Friend Function axx(id As Integer) As String
        Return [Get](id)
    End Function

End Module
