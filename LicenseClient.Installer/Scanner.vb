' Collects machine fingerprint data from two sources: WMI classes queried through one shared
' searcher, and fixed string values under the 32-bit view of HKLM. Parameter objects describe
' which WMI class to read, which properties to keep and which substring filters belong to it.
' WMIScanner_base turns a subclass's group list into WQL queries and fills each group with one
' string dictionary per returned object. RegistryScanner builds its groups directly, with one
' component per group, and turns every registry failure into an empty string instead of an error.
' Version constants are kept alongside as shared fields.
Imports System.Management
Imports System.ServiceProcess

#Region "Scanner General"
''' <summary>
''' Describes one WMI class to scan: its name, an optional property with substrings to filter on, an
''' index and the property names to read.
''' </summary>
Class Scanner_Param
    Friend Name As String
    Friend ComponentFilterAttribute As String
    Friend ComponentFilter As String()
    Friend ComponentIndex As Integer
    Friend KeyList As IReadOnlyList(Of String)

    ''' <summary>
    ''' Full form, for a class that needs a substring filter on one property, such as NetworkAdapter
    ''' filtered on Name.
    ''' </summary>
    Friend Sub New(ByVal name As String, ByVal componentFilterAttribute As String, ByVal componentFilter As String(), ByVal componentIndex As Integer, ByVal keyList As IReadOnlyList(Of String))
        Me.Name = name
        Me.ComponentFilterAttribute = componentFilterAttribute
        Me.ComponentFilter = componentFilter
        Me.ComponentIndex = componentIndex
        Me.KeyList = keyList
    End Sub
    ''' <summary>
    ''' No substring filter here, so both filter fields stay Nothing.
    ''' </summary>
    Friend Sub New(ByVal name As String, ByVal ComponentIndex As Integer, ByVal keyList As IReadOnlyList(Of String))
        Me.Name = name
        Me.ComponentFilterAttribute = Nothing
        Me.ComponentFilter = Nothing
        Me.ComponentIndex = ComponentIndex
        Me.KeyList = keyList
    End Sub
    ''' <summary>
    ''' Name only: the index defaults to -1 and KeyList is Nothing.
    ''' </summary>
    Friend Sub New(ByVal name As String)
        Me.Name = name
        Me.ComponentFilterAttribute = Nothing
        Me.ComponentFilter = Nothing
        Me.ComponentIndex = -1
        Me.KeyList = Nothing
    End Sub
End Class
''' <summary>
''' Base class holding the ordered parameter list that each concrete parameter set fills in its
''' constructor.
''' </summary>
MustInherit Class Scanner_Params
    Friend ParamList As New List(Of Scanner_Param)
End Class
#End Region

#Region "WMI Scanner"
Class Scanner_Params_WMI
    Inherits Scanner_Params
    Friend AdditionalNetworkAdapterFilter As String()
    Sub New()
        ' This is the only entry built with a filter attribute and substrings, and it carries no
        ' key list.
        Me.ParamList.Add(New Scanner_Param("NetworkAdapter", "Name", New String() {"Npcap", "Loopback", "USB", "Bluetooth"}, -1, Nothing))
        ' A second substring list for network adapters, kept in its own field rather than in the
        ' parameter entry, so code that reads only ComponentFilter does not see it.
        Me.AdditionalNetworkAdapterFilter = New String() {"virtual", "VPN", "Hyper-V", "Tunnel", "Sophos", "Symantec", "Kaspersky", "TomTom", "XBox", "AVAST", "AVG", "Devolo", "Remote"}
        ' This is the only entry with index 0; every other entry uses -1.
        Me.ParamList.Add(New Scanner_Param("DiskDrive", 0, New String() {"Caption", "Model", "SerialNumber"}))
        Me.ParamList.Add(New Scanner_Param("OperatingSystem", -1, New String() {"Caption", "InstallDate", "ProductType", "OSProductSuite", "SerialNumber", "Version"}))
        ' BaseBoard and Processor use the name-only constructor, so they have no key list.
        Me.ParamList.Add(New Scanner_Param("BaseBoard"))
        Me.ParamList.Add(New Scanner_Param("Bios", -1, New String() {"SMBIOSBIOSVersion"}))
        Me.ParamList.Add(New Scanner_Param("Processor"))
        Me.ParamList.Add(New Scanner_Param("ComputerSystem", -1, New String() {"DNSHostname", "Name"}))
        Me.ParamList.Add(New Scanner_Param("VideoController", -1, New String() {"Name", "Caption", "VideoProcessor"}))
    End Sub
End Class
''' <summary>
''' Shared Version constants, each built from a four-part tuple; for example, (0, 1, 7726, 0)
''' becomes 0.1.7726.0. The second and third constants are both 1.1.7989.0.
''' </summary>
Class SpecialVersions
    Friend Shared LP_Feb2021_MasterFP_ResponseZBV_Tuple As New Tuple(Of Integer, Integer, Integer, Integer)(0, 1, 7726, 0)
    Friend Shared LP_Feb2021_MasterFP_ResponseZBV_Version As New Version(LP_Feb2021_MasterFP_ResponseZBV_Tuple.Item1, LP_Feb2021_MasterFP_ResponseZBV_Tuple.Item2, LP_Feb2021_MasterFP_ResponseZBV_Tuple.Item3, LP_Feb2021_MasterFP_ResponseZBV_Tuple.Item4)
    Friend Shared LC_Nov2021_FilteredFP_Sorted_Tuple As New Tuple(Of Integer, Integer, Integer, Integer)(1, 1, 7989, 0)
    Friend Shared LC_Nov2021_FilteredFP_Sorted_Version As New Version(LC_Nov2021_FilteredFP_Sorted_Tuple.Item1, LC_Nov2021_FilteredFP_Sorted_Tuple.Item2, LC_Nov2021_FilteredFP_Sorted_Tuple.Item3, LC_Nov2021_FilteredFP_Sorted_Tuple.Item4)
    Friend Shared LC_Nov2021_FilteredFP_OSFormatInstallDateVCOmitCaption_Tuple As New Tuple(Of Integer, Integer, Integer, Integer)(1, 1, 7989, 0)
    Friend Shared LC_Nov2021_FilteredFP_OSFormatInstallDateVCOmitCaption_Version As New Version(LC_Nov2021_FilteredFP_OSFormatInstallDateVCOmitCaption_Tuple.Item1, LC_Nov2021_FilteredFP_OSFormatInstallDateVCOmitCaption_Tuple.Item2, LC_Nov2021_FilteredFP_OSFormatInstallDateVCOmitCaption_Tuple.Item3, LC_Nov2021_FilteredFP_OSFormatInstallDateVCOmitCaption_Tuple.Item4)
    Friend Shared LC_Apr2022_FilteredFP_NAOmitVirtual_Tuple As New Tuple(Of Integer, Integer, Integer, Integer)(1, 1, 8147, 0)
    Friend Shared LC_Apr2022_FilteredFP_NAOmitVirtual_Version As New Version(LC_Apr2022_FilteredFP_NAOmitVirtual_Tuple.Item1, LC_Apr2022_FilteredFP_NAOmitVirtual_Tuple.Item2, LC_Apr2022_FilteredFP_NAOmitVirtual_Tuple.Item3, LC_Apr2022_FilteredFP_NAOmitVirtual_Tuple.Item4)

    ''' <summary>
    ''' The private constructor means the class is used only through its shared fields.
    ''' </summary>
    Private Sub New()
    End Sub
End Class


''' <summary>
''' Abstract WMI scanner: subclasses supply Prefix and the groups to fill, while the base class owns
''' the searcher and runs one query per group.
''' </summary>
MustInherit Class WMIScanner_base
    Implements IDisposable
    ''' <summary>
    ''' Prepended to each group name to form the WMI class name in the query.
    ''' </summary>
    Protected Prefix As String
    ''' <summary>
    ''' One searcher is reused for every query, and its Query is replaced before each Get.
    ''' </summary>
    Private _ManagementSearcher As ManagementObjectSearcher

    ''' <summary>
    ''' Called afresh on every Scan, so each call returns new group objects.
    ''' </summary>
    Protected MustOverride Function CreateGroups() As List(Of ComponentGroup_VariableKeys)

    ''' <summary>
    ''' Runs one query per group, in order. The filter must not be Nothing; it maps a group name to
    ''' a WQL condition without the WHERE keyword. For example, {"DiskDrive": "Index = 0"} yields
    ''' SELECT * FROM &lt;Prefix&gt;DiskDrive WHERE Index = 0, while groups absent from the map are
    ''' queried without a condition.
    ''' </summary>
    Friend Overridable Overloads Function Scan(filter As Dictionary(Of String, String)) As List(Of ComponentGroup_VariableKeys)
        Dim groups As List(Of ComponentGroup_VariableKeys) = Me.CreateGroups
        For Each group As ComponentGroup_VariableKeys In groups
            ' Cleared first so that a group holds only the results of this query.
            group.Clear()
            If filter.ContainsKey(group.Name) Then
                Me.Scan(group, String.Format("WHERE {0}", filter(group.Name)))
            Else
                Me.Scan(group)
            End If
        Next
        Return groups
    End Function

    ''' <summary>
    ''' Unfiltered form, which passes an empty filter string.
    ''' </summary>
    Private Overloads Sub Scan(ByRef componentGroup As ComponentGroup_VariableKeys)
        Me.Scan(componentGroup, String.Empty)
    End Sub

    Private Overloads Sub Scan(ByRef componentGroup As ComponentGroup_VariableKeys, ByVal filter As String)
        ' The WQL text is assembled by plain string formatting, so the filter must already be
        ' valid WQL.
        Me._ManagementSearcher.Query = New ObjectQuery(String.Format("SELECT * FROM {0}{1} {2}", Me.Prefix, componentGroup.Name, filter))
        Dim objects As ManagementObjectCollection = Me._ManagementSearcher.Get()
        Dim component As Dictionary(Of String, String)
        ' One component is made per returned object; if no objects come back, the group stays
        ' empty.
        For Each obj As ManagementBaseObject In objects
            ' Each object gets a fresh dictionary from the group, and the values are added to it
            ' below.
            component = componentGroup.GenerateComponent()
            For Each key As String In componentGroup.KeyList
                Dim value As Object = Nothing
                Try
                    ' A property the class lacks raises NotFound, and that case is recorded as
                    ' empty, like a null value; any other WMI error propagates.
                    value = obj.GetPropertyValue(key)
                Catch ex As ManagementException
                    If ex.ErrorCode <> ManagementStatus.NotFound Then
                        Throw
                    End If
                End Try

                ' Every key ends up in the dictionary, so all components have the same keys; a
                ' repeated key in KeyList would make Add throw.
                If value IsNot Nothing Then
                    component.Add(key, value.ToString)
                Else
                    component.Add(key, "")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Checks that the WMI service is running and creates a searcher with its default scope.
    ''' </summary>
    Protected Sub New(hostName As String, userName As String, passWord As String)
        ' Check Service
        Dim wService As New ServiceProcess.ServiceController("Winmgmt")
        ' Fails fast and reports the current status, such as Stopped, instead of letting the first
        ' query fail.
        If wService.Status <> ServiceProcess.ServiceControllerStatus.Running Then
            Throw New Exception(String.Format("Winmgmt is not running. Status={0}", wService.Status))
        End If

        ' Create Searcher
        Me._ManagementSearcher = New ManagementObjectSearcher
    End Sub

    ''' <summary>
    ''' Points a searcher at root\cimv2 on another host, using the given credentials. The local
    ''' machine name is rejected, compared case-insensitively, so "PC01" matches "pc01". Connect
    ''' runs before the scope is assigned, so a failed connection leaves the searcher's scope
    ''' unchanged.
    ''' </summary>
    Private Sub InitScanner(searcher As ManagementObjectSearcher, hostName As String, userName As String, passWord As String)
        If hostName.ToLower = Environment.MachineName.ToLower Then
            Throw New Security.Authentication.AuthenticationException("Connection to WMI-Service failed. Hostname is invalid.")
        End If

        Dim scope As New ManagementScope(String.Format("\\{0}\root\cimv2", hostName), New ConnectionOptions With {.Username = userName, .Password = passWord})
        scope.Connect()
        searcher.Scope = scope
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ' The searcher is disposed only on the first explicit Dispose; later calls just set the
        ' flag again.
        If Not Me.disposedValue Then
            If disposing Then
                Me._ManagementSearcher.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(disposing As Boolean) weiter oben ein.
        Me.Dispose(True)
    End Sub
#End Region
End Class
#End Region

#Region "Registry Scanner"
''' <summary>
''' Reads fixed registry values from the 32-bit HKLM view and wraps each one in a single-component
''' group.
''' </summary>
Class RegistryScanner
    ''' <summary>
    ''' Shared prefix: changing it renames every group except InstallID.
    ''' </summary>
    Friend Shared prefix As String = "Reg-"

    ''' <summary>
    ''' Returns seven groups in a fixed order, each with one component holding a single key. Missing
    ''' keys or values appear as empty strings rather than being left out.
    ''' </summary>
    Friend Function Scan() As ComponentGroup_StaticKeys()
        Dim componentGroup_InstallID As New ComponentGroup_StaticKeys("InstallID")
        ' GenerateComponent returns the dictionary that receives the value.
        componentGroup_InstallID.GenerateComponent.Add("InstallID", Me.GetInstallID)

        Dim componentGroup_LC As New ComponentGroup_StaticKeys(String.Format("{0}LicenseClient", prefix))
        ' Reads the Version value from the same App Paths entry that GetInstallID uses.
        componentGroup_LC.GenerateComponent.Add("InstallVersion", Me.ReadKey(Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32), {"SOFTWARE", "Microsoft", "Windows", "CurrentVersion", "App Paths", "LorlaLio"}, "Version"))

        Dim componentGroup_LandA10 As New ComponentGroup_StaticKeys(String.Format("{0}GAEB-Konverter 10", prefix))
        ' An empty value name reads the key's default value.
        componentGroup_LandA10.GenerateComponent.Add("File", Me.ReadKey(Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32), {"SOFTWARE", "Microsoft", "Windows", "CurrentVersion", "App Paths", "GAEB-Konverter 10"}, ""))
        Dim componentGroup_LandA9 As New ComponentGroup_StaticKeys(String.Format("{0}GAEB-Konverter 9", prefix))
        componentGroup_LandA9.GenerateComponent.Add("File", Me.ReadKey(Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32), {"SOFTWARE", "Microsoft", "Windows", "CurrentVersion", "App Paths", "GAEB-Konverter 9"}, ""))

        Dim componentGroup_VP10 As New ComponentGroup_StaticKeys(String.Format("{0}GAEB-Viewer 10", prefix))
        componentGroup_VP10.GenerateComponent.Add("File", Me.ReadKey(Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32), {"SOFTWARE", "Microsoft", "Windows", "CurrentVersion", "App Paths", "GAEB-Viewer 10"}, ""))
        Dim componentGroup_VP9 As New ComponentGroup_StaticKeys(String.Format("{0}GAEB-Viewer 9", prefix))
        componentGroup_VP9.GenerateComponent.Add("File", Me.ReadKey(Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32), {"SOFTWARE", "Microsoft", "Windows", "CurrentVersion", "App Paths", "GAEB-Viewer 9"}, ""))

        Dim componentGroup_VP11 As New ComponentGroup_StaticKeys(String.Format("{0}GAEB-Viewer 11", prefix))
        componentGroup_VP11.GenerateComponent.Add("File", Me.ReadKey(Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32), {"SOFTWARE", "Microsoft", "Windows", "CurrentVersion", "App Paths", "GAEB-Viewer 11"}, ""))

        Return {componentGroup_InstallID, componentGroup_LC, componentGroup_LandA10, componentGroup_LandA9, componentGroup_VP10, componentGroup_VP9, componentGroup_VP11}
    End Function

    ''' <summary>
    ''' Reads InstallID from the same App Paths key as the Version entry, giving "" when it is
    ''' absent or not a string.
    ''' </summary>
    Friend Function GetInstallID() As String
        Return Me.ReadKey(Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32), {"SOFTWARE", "Microsoft", "Windows", "CurrentVersion", "App Paths", "LorlaLio"}, "InstallID")
    End Function

    ''' <summary>
    ''' Walks subKeys one level at a time from root, then reads valueName. It returns "" for a
    ''' missing key, a missing or non-string value, or any exception, so callers never see a
    ''' failure. For example, an expandable-string value also yields "", because only
    ''' RegistryValueKind.String passes.
    ''' </summary>
    Private Function ReadKey(root As Microsoft.Win32.RegistryKey, subKeys As String(), valueName As String) As String
        Try
            Dim key As Microsoft.Win32.RegistryKey = root
            For Each subKey As String In subKeys
                Try
                    Dim subTree As Microsoft.Win32.RegistryKey = key.OpenSubKey(subKey)
                    If subTree Is Nothing Then
                        Return ""
                    End If

                    key = subTree
                Catch ex As Security.SecurityException
                    Return ""
                End Try
            Next

            Try
                ' GetValueKind throws IOException for a missing value, which is caught below.
                If key.GetValueKind(valueName) <> Microsoft.Win32.RegistryValueKind.String Then
                    Return ""
                Else
                    Return CType(key.GetValue(valueName), String)
                End If
            Catch ex As System.IO.IOException
                Return ""
            Catch ex As Security.SecurityException
                Return ""
            End Try
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
#End Region
