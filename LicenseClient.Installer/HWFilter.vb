' Turns raw component groups into an AggregateFingerprint made of the raw groups, one hash over
' all raw data, and eight per-category fingerprint strings. Filter reads version-dependent options
' from the groups themselves and may first drop virtual network adapters from the first group. It
' then hashes every group and fingerprints only the first eight against the eight
' Scanner_Params_WMI parameter sets. HWFilterOption.Sort decides whether keys and components are
' sorted before concatenation, so the same hardware gives different strings in the two modes. A
' missing group or an out-of-range component index raises FingerprintException.
Imports System.Security.Cryptography
Imports System.Text

Friend Class HWFilter

    Friend Function Filter(RawFingerprints As ComponentGroup_Base()) As AggregateFingerprint
        Dim result = New AggregateFingerprint
        Dim option_ As New HWFilterOption(RawFingerprints)

        ' This runs only when the first group is named "NetworkAdapter". It removes entries from
        ' the caller's own list, so the hash and fingerprints below see the filtered adapters.
        If option_.NAOmitVirtual AndAlso RawFingerprints.Count >= 1 AndAlso RawFingerprints(0).Name = "NetworkAdapter" Then
            'find index of real network adapter
            Dim VirtualMACAdapterNames = New Scanner_Params_WMI().ParamList(0).ComponentFilter.Select(Function(x) x.ToLower())
            Dim VirtualMACAdapterProductNames = New Scanner_Params_WMI().AdditionalNetworkAdapterFilter.Select(Function(x) x.ToLower())

            Dim WordList = VirtualMACAdapterNames.Concat(VirtualMACAdapterProductNames)

            Dim Attrib As String = New Scanner_Params_WMI().ParamList(0).ComponentFilterAttribute
            ' The loop walks a ToArray snapshot, so removing from the live list inside it does not
            ' break the enumeration.
            For Each component In RawFingerprints(0).ComponentList.ToArray
                ' A component is dropped if its value for the filter attribute contains any word
                ' as a substring. With no match, FirstOrDefault gives False, and a component
                ' lacking that attribute key throws KeyNotFoundException.
                If WordList.Where(Function(word) component(Attrib).ToLower().Contains(word)).Select(Function(word) True).FirstOrDefault Then
                    RawFingerprints(0).ComponentList.Remove(component)
                End If
            Next
        End If

        ' Upper bound 7 gives eight slots. Array.Copy throws if fewer than eight groups arrive,
        ' and groups past the eighth reach the hash but no fingerprint.
        Dim RawFingerprints_WMI = New ComponentGroup_Base(7) {}
        Array.Copy(RawFingerprints, 0, RawFingerprints_WMI, 0, RawFingerprints_WMI.Length)

        result.RawFingerprints = RawFingerprints
        result.RawFingerprintHash = GetRawFingerprintHash(RawFingerprints)
        ' Groups are found by name, so their order inside the eight-slot copy does not matter,
        ' only which groups made it in.
        result.Fingerprints = FingerprintWMI(RawFingerprints_WMI, option_.Sort)

        Return result
    End Function

    ''' <summary>
    ''' Legacy hash form, used when Sort is off: each group appends its own text to one builder in
    ''' array order, and the whole text is hashed.
    ''' </summary>
    Friend Shared Function OldGetRawFingerprintHash(RawFingerprints As ComponentGroup_Base()) As String
        Dim strb As StringBuilder = New StringBuilder
        For Each group In RawFingerprints
            group.ToString(strb)
        Next
        Return GenerateHash(strb.ToString)
    End Function

    ''' <summary>
    ''' This builds its own options from the same groups, so the mode comes from the
    ''' Reg-LicenseClient group inside the array, not from the caller.
    ''' </summary>
    Friend Shared Function GetRawFingerprintHash(RawFingerprints As ComponentGroup_Base()) As String
        Dim option_ As New HWFilterOption(RawFingerprints)
        If option_.Sort = False Then
            Return OldGetRawFingerprintHash(RawFingerprints)
        End If

        Dim strb As StringBuilder = New StringBuilder
        For Each group In RawFingerprints
            ' Components are joined with no separator, group after group in array order.
            strb.Append(String.Concat(group.GetSortedRawComponents))
        Next
        Return GenerateHash(strb.ToString)
    End Function

    ''' <summary>
    ''' Slot i of the result always comes from ParamList(i), whatever the order of the raw groups.
    ''' HWScanner.ValidateAggregateFingerprint weighs slots by this position.
    ''' </summary>
    Friend Function FingerprintWMI(rawFingerprints As ComponentGroup_Base(), sort As Boolean) As String()
        Dim params As Scanner_Params_WMI = New Scanner_Params_WMI()
        Dim processor As String = Fingerprint_Group(Of ComponentGroup_Base)(rawFingerprints, params.ParamList(0), sort)
        Dim desktoppc As String = Fingerprint_Group(Of ComponentGroup_Base)(rawFingerprints, params.ParamList(1), sort)
        Dim bios As String = Fingerprint_Group(Of ComponentGroup_Base)(rawFingerprints, params.ParamList(2), sort)
        Dim baseboard As String = Fingerprint_Group(Of ComponentGroup_Base)(rawFingerprints, params.ParamList(3), sort)
        Dim netadapter As String = Fingerprint_Group(Of ComponentGroup_Base)(rawFingerprints, params.ParamList(4), sort)
        Dim osystem As String = Fingerprint_Group(Of ComponentGroup_Base)(rawFingerprints, params.ParamList(5), sort)
        Dim disk As String = Fingerprint_Group(Of ComponentGroup_Base)(rawFingerprints, params.ParamList(6), sort)
        Dim volume As String = Fingerprint_Group(Of ComponentGroup_Base)(rawFingerprints, params.ParamList(7), sort)

        Return {processor, desktoppc, bios, baseboard, netadapter, osystem, disk, volume}
    End Function

    Private Function Fingerprint_Group(Of CG As ComponentGroup_Base)(rawGroup As CG(), param As Scanner_Param, sort As Boolean) As String
        Dim targetGroup As CG = FindGroup(rawGroup, param.Name)
        Dim cleaned As List(Of Dictionary(Of String, String))

        ' Filtering needs both the attribute and the word list. Otherwise cleaned is the group's
        ' own list object, so the sort step below reorders the raw group itself.
        If (param.ComponentFilterAttribute IsNot Nothing) And (param.ComponentFilter IsNot Nothing) Then
            cleaned = Filter_ComponentList(targetGroup.ComponentList, param.ComponentFilterAttribute, param.ComponentFilter)
        Else
            cleaned = targetGroup.ComponentList
        End If

        ' ComponentIndex -1 concatenates all components and 0 or more picks one. With one
        ' component, index 1 gives Math.Max(1,1)=1 and throws.
        If param.ComponentIndex < -1 Then
            Throw New ArgumentException(String.Format("ComponentIndex {0} is not allowed. Must be -1 or bigger.", param.ComponentIndex))
        ElseIf param.ComponentIndex >= Math.Max(cleaned.Count, 1) Then ' index 0 of no components gives "" below
            Throw New FingerprintException(String.Format("Group {0} not found.", param.Name))
        End If

        If param.ComponentIndex = -1 Then
            Dim result As String = String.Empty

            If sort Then
                Dim tempList As List(Of Tuple(Of String, Dictionary(Of String, String))) = New List(Of Tuple(Of String, Dictionary(Of String, String)))

                For Each item In cleaned
                    ' The sort key is the component's values joined in alphabetical key order,
                    ' e.g. {"b":"2","a":"1"} gives "12".
                    Dim keys As String() = item.Keys.ToArray
                    Array.Sort(keys)
                    Dim key As String = ""
                    For Each index In keys
                        key += item(index)
                    Next
                    tempList.Add(New Tuple(Of String, Dictionary(Of String, String))(key, item))
                Next
                tempList.Sort(Function(p, q) p.Item1.CompareTo(q.Item1))
                ' The same list object is cleared and refilled in sorted order, so any other
                ' holder of it sees the new order.
                cleaned.Clear()

                For Each item In tempList
                    cleaned.Add(item.Item2)
                Next
            End If

            For Each component In cleaned
                result += Filter_Keys_ToString(component, param.KeyList, sort)
            Next
            Return result
        ElseIf cleaned.Count > 0 Then
            Dim selected As Dictionary(Of String, String) = cleaned(param.ComponentIndex)
            Return Filter_Keys_ToString(selected, param.KeyList, sort)
        End If
        Return ""
    End Function

    Private Function Filter_ComponentList(componentList As List(Of Dictionary(Of String, String)), attribute As String, filterWords As String()) As List(Of Dictionary(Of String, String))
        ' Keeps components whose attribute value contains none of the filter words, ignoring case.
        ' A component lacking the attribute throws KeyNotFoundException.
        Return componentList.FindAll(Function(x) Contains(x.Item(attribute), filterWords) = False)
    End Function

    ''' <summary>
    ''' With a key list, only listed keys present in the component contribute, and absent keys are
    ''' skipped silently. Without a list, every value contributes. Sorted mode orders keys with
    ''' Array.Sort; unsorted mode follows the list order or the dictionary's enumeration order.
    ''' </summary>
    Private Function Filter_Keys_ToString(component As Dictionary(Of String, String), keyList As IReadOnlyList(Of String), sort As Boolean) As String
        Dim strb As New StringBuilder

        If sort Then
            If keyList IsNot Nothing Then
                Dim keys() As String = keyList.ToArray
                Array.Sort(keys)
                For Each key In keys
                    If component.ContainsKey(key) Then
                        strb.Append(component(key))
                    End If
                Next
            Else
                Dim keys() As String = component.Keys.ToArray
                Array.Sort(keys)
                For Each key In keys
                    strb.Append(component.Item(key))
                Next
            End If
        Else
            If keyList IsNot Nothing Then
                For Each key In keyList
                    If component.ContainsKey(key) Then
                        strb.Append(component.Item(key))
                    End If
                Next
            Else
                For Each kvp In component
                    strb.Append(kvp.Value)
                Next
            End If
        End If

        Return strb.ToString
    End Function

    ''' <summary>
    ''' Returns the first group whose Name matches exactly, so with duplicate names the earliest one
    ''' wins.
    ''' </summary>
    Private Function FindGroup(Of CG As ComponentGroup_Base)(rawGroup As CG(), groupName As String) As CG
        Dim fingerprintgroup_list = New List(Of CG)(rawGroup)
        Dim foundGroup As CG = fingerprintgroup_list.Find(Function(x) x.Name = groupName)

        If foundGroup IsNot Nothing Then
            Return foundGroup
        Else
            Throw New FingerprintException(String.Format("Group {0} not found.", groupName))
        End If
    End Function

    Private Shared Function GenerateHash(msg As String) As String
        Try
            Using hasher As SHA512Cng = New SHA512Cng()
                ' Hashes the UTF-16 bytes of the text with SHA-512. The 64-byte digest always
                ' becomes an 88-character Base64 string.
                Return Convert.ToBase64String(hasher.ComputeHash(Encoding.Unicode.GetBytes(msg)))
            End Using
        Catch ex As Exception
            Throw New Exception("Unexpected Exception Fingerprinter.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Case-insensitive substring test that is True if any word occurs in base. An empty word list
    ''' gives False.
    ''' </summary>
    Private Function Contains(base As String, values As String()) As Boolean
        Dim result As Boolean = False

        For Each word In values
            result = result Or base.ToLower.Contains(word.ToLower)
        Next
        Return result
    End Function
End Class
