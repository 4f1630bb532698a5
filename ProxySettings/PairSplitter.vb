''' <summary>
''' Joins two strings around a separator character and splits such text back into its two parts.
''' SplitPair cuts at the first separator only, so the second part may itself contain separators. It
''' reports problems through the ByRef failure argument instead of throwing, returns Nothing in that
''' case, and leaves failure untouched on success.
''' </summary>
Friend Module PairSplitter

    Friend Function FormatMessage(separator As Char, first As String, second As String) As String
        Return String.Format("{0}{1}{2}", first, separator, second)
    End Function

    ''' <summary>
    ''' With separator ¶, "ab¶cd" gives ("ab", "cd") and "a¶b¶c" gives ("a", "b¶c"). By contrast
    ''' "¶cd", "ab¶", "abcd" and an empty or Nothing string each yield Nothing plus a
    ''' ConfigurationFailedException.
    ''' </summary>
    Friend Function SplitPair(separator As Char, text As String, ByRef failure As ChainedException) As Tuple(Of String, String)
        Dim result As Tuple(Of String, String)
        If String.IsNullOrEmpty(text) Then
            failure = New ConfigurationFailedException("The value is empty.")
            result = Nothing
        Else
            Dim index As Integer = text.IndexOf(separator)
            If index = -1 Then
                failure = New ConfigurationFailedException(String.Format("The separator '{0}' was not found.", separator))
                result = Nothing
            ElseIf index = 0 Then
                failure = New ConfigurationFailedException("The first part of the value is empty.")
                result = Nothing
            Else
                Dim first As String = text.Substring(0, index)
                Dim second As String = text.Substring(index + 1, text.Length - index - 1)
                If String.IsNullOrEmpty(second) Then
                    failure = New ConfigurationFailedException("The second part of the value is empty.")
                    result = Nothing
                Else
                    result = New Tuple(Of String, String)(first, second)
                End If
            End If
        End If
        Return result
    End Function
End Module
