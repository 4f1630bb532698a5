''' <summary>
''' Keeps a shared table that maps Header codes to text and an enabled flag. The shared constructor
''' fills it once, before any member is first used, and TryFind looks codes up with Equals.
''' </summary>
Friend NotInheritable Class CodeRegistry

    ''' <summary>
    ''' Code 127 is also registered below, with Enabled set to False.
    ''' </summary>
    Friend Shared DefaultCode As Header = New Header(127)
    Friend Shared Registry As List(Of RegistryEntry) = New List(Of RegistryEntry)()

    Shared Sub New()
        Registry.Add(New RegistryEntry With {.Code = New Header(1), .Text = StringTable.GetText(1223377173), .Enabled = True})
        Registry.Add(New RegistryEntry With {.Code = New Header(2), .Text = StringTable.GetText(1223377391), .Enabled = True})
        Registry.Add(New RegistryEntry With {.Code = New Header(101), .Text = StringTable.GetText(1223377378), .Enabled = False})
        ' Codes 101 and 102 are registered but disabled. Codes 102 and 201 share the same text.
        Registry.Add(New RegistryEntry With {.Code = New Header(102), .Text = StringTable.GetText(1223377396), .Enabled = False})
        Registry.Add(New RegistryEntry With {.Code = New Header(200), .Text = StringTable.GetText(1223377359), .Enabled = True})
        Registry.Add(New RegistryEntry With {.Code = New Header(127), .Text = StringTable.GetText(1223377372), .Enabled = False})
        Registry.Add(New RegistryEntry With {.Code = New Header(201), .Text = StringTable.GetText(1223377396), .Enabled = True})
    End Sub

    ''' <summary>
    ''' Returns the first match in insertion order, so a duplicate code added later is never found.
    ''' On a miss, entry is set to Nothing, which for this structure means all fields are defaults.
    ''' </summary>
    Friend Shared Function TryFind(ByVal code As Header, ByRef entry As RegistryEntry) As Boolean
        Dim result As Boolean
        Dim index As Integer = Registry.FindIndex(Function(candidate As RegistryEntry) candidate.Code.Equals(code))
        If index <> -1 Then
            entry = Registry(index)
            result = True
        Else
            entry = Nothing
            result = False
        End If
        Return result
    End Function

    Friend Structure RegistryEntry
        Friend Code As Header
        Friend Text As String
        Friend Enabled As Boolean
    End Structure

End Class
