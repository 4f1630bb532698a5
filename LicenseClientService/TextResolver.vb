''' <summary>
''' Resolves text keys by passing each one straight to the TextProvider given at construction.
''' </summary>
Friend NotInheritable Class TextResolver
    Private _provider As TextProvider

    Friend Sub New(provider As TextProvider)
        _provider = provider
    End Sub

    Public Function Resolve(key As String) As String
        Return _provider.Lookup(key)
    End Function
End Class
