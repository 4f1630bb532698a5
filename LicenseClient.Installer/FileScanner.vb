' Builds one component group per program file, and each group holds a single component with the
' file's product version. Three fixed paths under the 32-bit Program Files folder are checked
' first and are skipped when absent. Each caller-supplied name and path pair then adds a group.
' Group names are the shared prefix followed by the name, and a failed version read gives an empty
' string rather than an exception.
Imports System.IO

Friend Class FileScanner
    ''' <summary>
    ''' Shared and writable, and put in front of every group name this scanner makes, e.g. "File-"
    ''' plus "ClientService.Core".
    ''' </summary>
    Friend Shared prefix As String = "File-"

    Friend Function Scan(filter As List(Of Tuple(Of String, String))) As ComponentGroup_StaticKeys()
        Dim result As List(Of ComponentGroup_StaticKeys) = New List(Of ComponentGroup_StaticKeys)
        Dim clientsvcCore As ComponentGroup_StaticKeys
        Dim clientsvcService As ComponentGroup_StaticKeys
        Dim filepath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "ClientService", "ClientService.Core.dll")

        If File.Exists(filepath) Then
            clientsvcCore = New ComponentGroup_StaticKeys(String.Format("{0}ClientService.Core", prefix))
            clientsvcCore.GenerateComponent.Add("Version", Me.ReadVersion(filepath))
            result.Add(clientsvcCore)
        End If

        Dim servicePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "ClientService", "ClientService.Service.exe")
        If File.Exists(servicePath) Then
            clientsvcService = New ComponentGroup_StaticKeys(String.Format("{0}ClientService.Service", prefix))
            clientsvcService.GenerateComponent.Add("Version", Me.ReadVersion(servicePath))
            result.Add(clientsvcService)
        End If

        filepath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "ElsaTec GmbH", "GAEB-Office", "GaebOffice.exe")
        If File.Exists(filepath) Then
            Dim gaebOfficeservice As ComponentGroup_StaticKeys = New ComponentGroup_StaticKeys(String.Format("{0}GAEB-Vergleich", prefix))
            gaebOfficeservice.GenerateComponent.Add("Version", Me.ReadVersion(filepath))
            result.Add(gaebOfficeservice)
        End If

        ' These pairs are not checked with File.Exists, so a missing file still yields a group
        ' whose Version is "".
        For Each element In filter
            Dim fileGroup As ComponentGroup_StaticKeys = New ComponentGroup_StaticKeys(String.Format("{0}{1}", prefix, element.Item1))
            fileGroup.GenerateComponent.Add("Version", Me.ReadVersion(element.Item2))
            result.Add(fileGroup)
        Next
        Return result.ToArray
    End Function

    Private Function ReadVersion(fileName As String) As String
        Try
            ' Every exception, a missing file included, ends in "" rather than being passed on to
            ' the caller.
            Return FileVersionInfo.GetVersionInfo(fileName).ProductVersion
        Catch ex As FileNotFoundException
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
