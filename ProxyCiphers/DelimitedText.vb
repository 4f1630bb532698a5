Friend Module DelimitedText

    ''' <summary>
    ''' Joins two values with the separator.
    ''' </summary>
    Friend Function JoinWithSeparator(separator As Char, first As String, second As String) As String
        ' Arguments go in the order first, separator, second. SplitOnce cuts at the first
        ' separator, so a separator inside first would move the cut.
        Return String.Format(StringTable.ck(-2140001064), first, separator, second)
    End Function

    ''' <summary>
    ''' Splits the value at the first separator.
    ''' </summary>
    ''' <param name="separator"></param>
    ''' <param name="val"></param>
    ''' <param name="serr">Error if exists, otherwise NULL.</param>
    ''' <returns>Both parts with success, otherwise NULL and <c>serr</c> is set.</returns>
    Friend Function SplitOnce(separator As Char, val As String, ByRef serr As CryptoException) As Tuple(Of String, String)
        If String.IsNullOrEmpty(val) Then
            serr = New CipherOperationException(StringTable.ck(-2140001112))
            Return Nothing
        End If

        ' Only the first separator counts. For example, "ab|c|d" with '|' gives ("ab", "c|d").
        Dim index As Integer = val.IndexOf(separator)
        If index = -1 Then
            serr = New CipherOperationException(String.Format(StringTable.ck(-2140001152), separator))
            Return Nothing
        ElseIf index = 0 Then
            serr = New CipherOperationException(StringTable.ck(-2140001166))
            Return Nothing
        End If

        Dim first As String = val.Substring(0, index)
        ' This is the length after the separator. For "ab|cd", index is 2 and 5 - 2 - 1 = 2,
        ' giving "cd".
        Dim second As String = val.Substring(index + 1, val.Length - index - 1)
        ' A trailing separator leaves second empty, which is also an error.
        If String.IsNullOrEmpty(second) Then
            serr = New CipherOperationException(StringTable.ck(-2140001241))
            Return Nothing
        End If

        Return New Tuple(Of String, String)(first, second)
    End Function

End Module
