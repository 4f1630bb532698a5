''' <summary>
''' Formats two strings around a separator using a string-table pattern. Also splits a string at its
''' first separator into a non-empty head and tail, reporting failures through a ByRef exception
''' instead of throwing.
''' </summary>
Friend Module StringHelpers
    Friend Function JoinWithSeparator(separator As Char, first As String, second As String) As String
        Return String.Format(StringTable.Get(1223383932), first, separator, second)
    End Function

    ''' <summary>
    ''' With separator '|', "a|b|c" gives ("a", "b|c"). "|b" fails on the empty head, "a|" fails on
    ''' the empty tail, and "ab" fails because it has no separator. failure is left unchanged on
    ''' success.
    ''' </summary>
    Friend Function SplitOnce(separator As Char, value As String, ByRef failure As LicenseException) As Tuple(Of String, String)
        Dim result As Tuple(Of String, String)
        If String.IsNullOrEmpty(value) Then
            failure = New CryptoFailure(StringTable.Get(1223381173))
            result = Nothing
        Else
            Dim index As Integer = value.IndexOf(separator)
            If index = -1 Then
                failure = New CryptoFailure(String.Format(StringTable.Get(1223381149), separator))
                result = Nothing
            ElseIf index = 0 Then
                failure = New CryptoFailure(StringTable.Get(1223381839))
                result = Nothing
            Else
                Dim head As String = value.Substring(0, index)
                Dim tail As String = value.Substring(index + 1, value.Length - index - 1)
                If String.IsNullOrEmpty(tail) Then
                    failure = New CryptoFailure(StringTable.Get(1223381812))
                    result = Nothing
                Else
                    result = New Tuple(Of String, String)(head, tail)
                End If
            End If
        End If
        Return result
    End Function
End Module
