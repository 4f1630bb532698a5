''' <summary>
''' Holds one ConnectionDefaults built once from three string-table entries. GetDefaults returns it,
''' and because ConnectionDefaults is a structure, each caller gets its own copy, so changing a
''' returned field leaves the stored defaults untouched.
''' </summary>
Friend Module ConfigDefaults

    Private m_defaults As New ConnectionDefaults(StringTable.axx(1223372463), StringTable.axx(1223372442), StringTable.axx(1223371122))

    Public Function GetDefaults() As ConnectionDefaults
        Return m_defaults
    End Function

    Friend Structure ConnectionDefaults

        Friend Primary As String
        Friend Secondary As String
        Friend Tertiary As String

        Friend Sub New(ByVal primaryValue As String, ByVal secondaryValue As String, ByVal tertiaryValue As String)
            Me.Primary = primaryValue
            Me.Secondary = secondaryValue
            Me.Tertiary = tertiaryValue
        End Sub

    End Structure

End Module
