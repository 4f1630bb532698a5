''' <summary>
''' Wraps one string taken either from a text entry or from a literal, and remembers which.
''' Subclasses can rewrite the string in place through Transform.
''' </summary>
Friend Class TextHolder

    Protected IsLiteral As Boolean
    Protected Text As String

    Friend Sub New(ByVal entry As TextEntry)
        Text = CellConverter.GetText(entry)
    End Sub

    Friend Sub New(ByVal literal As String)
        Text = literal
        IsLiteral = True
    End Sub

    Friend Function IsLiteralValue() As Boolean
        Return IsLiteral
    End Function

    Friend Function GetText() As String
        Return Text
    End Function

    ''' <summary>
    ''' Passes the candidate first and the held text second. A Nothing value or comparer gives False
    ''' without calling the comparer.
    ''' </summary>
    Friend Function Matches(ByVal value As String, ByVal comparer As Matcher) As Boolean
        Dim result As Boolean
        If value IsNot Nothing And comparer IsNot Nothing Then
            result = comparer.Invoke(value, Text)
        Else
            result = False
        End If
        Return result
    End Function

    Protected Sub Transform(ByVal converter As Transformer)
        ' A missing transformer throws instead of leaving the text unchanged.
        If converter Is Nothing Then
            Throw New Exception(StringTable.GetText(1223389126))
        End If
        Text = converter.Invoke(Text)
    End Sub

    Friend Delegate Function Transformer(ByVal value As String) As String
    Friend Delegate Function Matcher(ByVal value As String, ByVal pattern As String) As Boolean

End Class
