''' <summary>
''' Holds three Header keys beside a name given to the base class, built either from TextEntry
''' values wrapped in new Headers or from ready Headers. ReplaceKeys is guarded by the bsu flag: it
''' throws when the flag is set and sets it on success. It needs a current primary key unequal to
''' Header.cfh() and secondary and tertiary keys still equal to it, then runs bsw with the
''' validator, turning any failure into a plain exception. All three new keys must differ from
''' Header.cfh(). Fields change only after every check passes, and the former primary key is
''' returned.
''' </summary>
Friend MustInherit Class KeyHolderBase
    Inherits sd

    Private _primaryKey As Header
    Private _secondaryKey As Header
    Private _tertiaryKey As Header

    Friend Sub New(ByVal name As TextEntry,
                   ByVal primary As TextEntry,
                   ByVal secondary As TextEntry,
                   ByVal tertiary As TextEntry)
        MyBase.New(name)
        _primaryKey = New Header(primary)
        _secondaryKey = New Header(secondary)
        _tertiaryKey = New Header(tertiary)
    End Sub

    Friend Sub New(ByVal name As String,
                   ByVal primary As Header,
                   ByVal secondary As Header,
                   ByVal tertiary As Header)
        MyBase.New(name)
        _primaryKey = primary
        _secondaryKey = secondary
        _tertiaryKey = tertiary
    End Sub

    Friend Function GetPrimaryKey() As Header
        Return _primaryKey
    End Function

    Friend Function GetSecondaryKey() As Header
        Return _secondaryKey
    End Function

    Friend Function GetTertiaryKey() As Header
        Return _tertiaryKey
    End Function

    Friend Function ReplaceKeys(ByVal primary As Header,
                                ByVal secondary As Header,
                                ByVal tertiary As Header,
                                ByVal validator As sd.se) As Header
        If bsu Then
            Throw New Exception(StringTable.axx(1223374767))
        End If

        If _primaryKey.Equals(Header.cfh()) Then
            Throw New Exception(StringTable.axx(1223374725))
        End If

        If Not _secondaryKey.Equals(Header.cfh()) Then
            Throw New Exception(StringTable.axx(1223374462))
        End If

        If Not _tertiaryKey.Equals(Header.cfh()) Then
            Throw New Exception(StringTable.axx(1223374380))
        End If

        Dim previous = _primaryKey

        Try
            bsw(validator)
        Catch
            Throw New Exception(StringTable.axx(1223374337))
        End Try

        If primary.Equals(Header.cfh()) Then
            Throw New Exception(StringTable.axx(1223374567))
        End If

        If secondary.Equals(Header.cfh()) Then
            Throw New Exception(StringTable.axx(1223374556))
        End If

        If tertiary.Equals(Header.cfh()) Then
            Throw New Exception(StringTable.axx(1223374521))
        End If

        _primaryKey = primary
        _secondaryKey = secondary
        _tertiaryKey = tertiary
        bsu = True
        Return previous
    End Function
End Class
