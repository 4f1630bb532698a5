' Collects a machine fingerprint from three sources and hands it to HWFilter. Registry groups are
' read first and also decide the filter options. WMI classes on the given host follow, with two
' class filters, and then version data for files named in the registry groups. The list puts WMI
' groups first, then registry groups 0 and 1, then file groups, because HWFilter fingerprints only
' the first eight entries. Shared helpers later judge whether a result looks virtual and whether
' enough categories were filled.
Imports System.IO

Friend Class HWScanner

    Friend ReadOnly Property Path As String
    Friend ReadOnly Property SubPath As String = "DataStore\Hardware"

    Friend Function Scan(hostName As String, userName As String, passWord As String) As AggregateFingerprint
        ' The registry scan must come first, since its options change how the WMI scan formats the
        ' operating system data.
        Dim regInfo As ComponentGroup_Base() = Me.CaptureRegistry
        Dim Win32_options As New HWFilterOption(regInfo)

        Dim wmiInfo As ComponentGroup_Base() = Me.CaptureWMI(hostName, userName, passWord, Win32_options.OSFormatInstallDateVCOmitCaption)
        ' Registry groups 2 to 6 are the ones checked for file paths, and fewer than seven
        ' registry groups throws IndexOutOfRangeException.
        Dim files As ComponentGroup_Base() = Me.CaptureFiles({regInfo(2), regInfo(3), regInfo(4), regInfo(5), regInfo(6)})
        Dim filter As HWFilter = New HWFilter
        Dim fingerprints = New List(Of ComponentGroup_Base)

        fingerprints.AddRange(wmiInfo)
        fingerprints.AddRange({regInfo(0), regInfo(1)})
        fingerprints.AddRange(files)

        Return filter.Filter(fingerprints.ToArray)
    End Function

    ''' <summary>
    ''' Each non-empty slot adds its weight, and the result is valid only when the total exceeds 60.
    ''' Physical example: slots 0 to 3 give 18+18+18+15=69, which passes. Virtual example: slots 2,
    ''' 5 and 6 give exactly 60, which fails until one more slot is filled.
    ''' </summary>
    Friend Shared Function ValidateAggregateFingerprint(scanResults As AggregateFingerprint) As Boolean
        Dim result As Boolean = False
        Dim virtualMachine As Boolean = scanResults IsNot Nothing AndAlso IsVirtual(scanResults)

        ' The result must have exactly eight fingerprint slots, or it is rejected.
        If scanResults IsNot Nothing AndAlso scanResults.Fingerprints.Count = 8 Then
            Dim l As Integer() = If(virtualMachine, {8, 8, 20, 8, 8, 20, 20, 8}, {18, 18, 18, 15, 15, 5, 5, 5})
            Dim s As Integer = 0
            For c As Integer = 0 To 7
                ' In VB a Nothing string compares equal to String.Empty, so a null slot counts as
                ' empty.
                s = If(scanResults.Fingerprints(c) <> String.Empty, s + l(c), s)
            Next
            result = If(s > 60, True, result)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Flags a virtual machine when the "BaseBoard" group has no components or its Product contains
    ''' a known virtual board name. The "Bios" group is flagged the same way, using Manufacturer.
    ''' The matching is case-sensitive and stops at the first hit, and scanResults must not be
    ''' Nothing.
    ''' </summary>
    Friend Shared Function IsVirtual(scanResults As AggregateFingerprint) As Boolean
        Dim result As Boolean = False
        Dim product As String = Nothing
        Dim manufacturer As String = Nothing

        For c = 0 To scanResults.RawFingerprints.Count - 1
            If scanResults.RawFingerprints(c).Name = "BaseBoard" Then
                If scanResults.RawFingerprints(c).ComponentList.Count = 0 Then  'Check for Mainboards without citeria
                    result = True
                ElseIf scanResults.RawFingerprints(c).ComponentList(0).TryGetValue("Product", product) Then
                    For Each element In {"440BX Desktop Reference Platform", "VirtualBox", "Virtual Machine", "Parallels Virtual Platform", "Parallels ARM Virtual Platform"}   'Check against list of known VM Mainboards
                        If product.Contains(element) Then
                            result = True
                            Exit For
                        End If
                    Next
                End If
            ElseIf scanResults.RawFingerprints(c).Name = "Bios" Then
                If scanResults.RawFingerprints(c).ComponentList.Count = 0 Then  'Check for Bios's without citeria
                    result = True
                ElseIf scanResults.RawFingerprints(c).ComponentList(0).TryGetValue("Manufacturer", manufacturer) Then
                    For Each element In {"Xen", "EFI Development Kit"}  'Check against list of known VM Bios manufacturers
                        If manufacturer.Contains(element) Then
                            result = True
                            Exit For
                        End If
                    Next
                End If
            End If
            If result Then Exit For
        Next

        Return result
    End Function

    Private Function CaptureWMI(hostName As String, userName As String, passWord As String, osformatinstalldatevcomitcaption_version As Boolean) As ComponentGroup_Base()
        Using scanner = New WMIScanner_win32(hostName, userName, passWord)

            ' The option must be set before Scan runs so that it affects the captured data.
            scanner.OSFormatInstallDateVCOmitCaption_Version = osformatinstalldatevcomitcaption_version

            Dim filter As Dictionary(Of String, String) = New Dictionary(Of String, String)
            ' Keys are WMI group names and values are the conditions applied to that class.
            filter.Add("DiskDrive", "MediaType = 'Fixed hard disk media'")
            filter.Add("NetworkAdapter", "(AdapterType = 'Ethernet 802.3' OR AdapterType = 'Wireless') AND PhysicalAdapter = True")
            ' ToArray materializes the results before the Using block disposes the scanner.
            Return scanner.Scan(filter).ToArray
        End Using
    End Function

    Private Function CaptureRegistry() As ComponentGroup_Base()
        Dim scanner As RegistryScanner = New RegistryScanner
        Return scanner.Scan()
    End Function

    ''' <summary>
    ''' Only registry groups whose first component has a non-empty "File" value produce a file
    ''' entry.
    ''' </summary>
    Private Function CaptureFiles(regScan As ComponentGroup_Base()) As ComponentGroup_Base()
        Dim scanner As FileScanner = New FileScanner
        Dim filter = New List(Of Tuple(Of String, String))

        For Each fileregistry In regScan
            If fileregistry.ComponentList.Count > 0 Then
                Dim filePath As String = Nothing
                If fileregistry.ComponentList(0).TryGetValue("File", filePath) Then
                    If filePath <> String.Empty Then
                        ' Strips as many leading characters as RegistryScanner.prefix is long,
                        ' without checking they match it. If a group is named that prefix plus
                        ' "Tool", its file group becomes "File-Tool".
                        Dim name As String = fileregistry.Name.Substring(RegistryScanner.prefix.Length, fileregistry.Name.Length - RegistryScanner.prefix.Length)
                        filter.Add(New Tuple(Of String, String)(name, filePath))
                    End If
                End If
            End If
        Next
        Return scanner.Scan(filter)
    End Function


    ''' <summary>
    ''' The default base is the application's own folder, under which SubPath is appended.
    ''' </summary>
    Friend Sub New()
        Me.New(My.Application.Info.DirectoryPath)
    End Sub

    Friend Sub New(basePath As String)
        Me.Path = IO.Path.Combine(basePath, SubPath)
    End Sub

End Class
