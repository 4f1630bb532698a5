''' <summary>
''' Counter wraps an integer that Decrease lowers only when the result stays at zero or above.
''' CounterStorage looks counters up by activation ID and call.
''' </summary>
Friend Class Counter

  Private value As Integer

#Region "Methods: Counter"

  Friend Function Decrease() As Boolean
    If value > 0 Then
      value -= 1
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' Fails without any change when the step would go below zero: with value 3, Decrease(5) returns
  ''' False and Decrease(3) leaves 0.
  ''' </summary>
  Friend Function Decrease(val As Integer) As Boolean
    If (value - val) >= 0 Then
      value -= val
      Return True
    Else
      Return False
    End If
  End Function

  Friend Function IsEmpty() As Boolean
    Return value > 0
  End Function

#End Region

  Friend Sub New(val As Integer)
    Me.value = val
  End Sub

End Class

Friend Class CounterStorage

  Private _storage As New Dictionary(Of Integer, List(Of Tuple(Of FXCall, Counter)))

  ''' <summary>
  ''' Needs exactly one matching entry; no match or duplicate matches return False and leave counter
  ''' as passed.
  ''' </summary>
  Friend Function TryGetCounter(ByRef counter As Counter, activationID As Integer, fxCall As FXCall) As Boolean
    If _storage.ContainsKey(activationID) Then
      Dim contents = _storage(activationID).FindAll(Function(c As Tuple(Of FXCall, Counter)) c.Item1.Equals(fxCall))
      If contents.Count = 1 Then
        counter = contents(0).Item2
        Return True
      End If
    End If
    Return False
  End Function

End Class
