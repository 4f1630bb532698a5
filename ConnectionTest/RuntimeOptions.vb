''' <summary>
''' Holds the settings that ParseArgs fills before any test runs. Values are Nothing until then, and
''' the setters accept any value without checks.
''' </summary>
Module RuntimeOptions
    Private firstOption As String
    Private secondOption As String
    Private directoryPath As String

    Public Function GetFirstOption() As String
        Return firstOption
    End Function

    Public Sub SetFirstOption(ByVal value As String)
        firstOption = value
    End Sub

    Public Function GetSecondOption() As String
        Return secondOption
    End Function

    Public Sub SetSecondOption(ByVal value As String)
        secondOption = value
    End Sub

    Public Function GetDirectoryPath() As String
        Return directoryPath
    End Function

    Public Sub SetDirectoryPath(ByVal value As String)
        directoryPath = value
    End Sub
End Module
