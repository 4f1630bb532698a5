''' <summary>
''' Holds the caller name, adapter name and directory path as process-wide module state.
''' Startup.ParseArgs writes the defaults and any command-line overrides, and each getter returns
''' Nothing until its setter has run.
''' </summary>
Module RuntimeOptions
    Private caller As String
    Private adapterName As String
    Private directoryPath As String

    Public Function GetCaller() As String
        Return caller
    End Function

    Public Sub SetCaller(ByVal value As String)
        caller = value
    End Sub

    Public Function GetAdapterName() As String
        Return adapterName
    End Function

    Public Sub SetAdapterName(ByVal value As String)
        adapterName = value
    End Sub

    Public Function GetDirectoryPath() As String
        Return directoryPath
    End Function

    Public Sub SetDirectoryPath(ByVal value As String)
        directoryPath = value
    End Sub
End Module
