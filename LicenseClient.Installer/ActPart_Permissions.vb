''' <summary>
''' Wraps a permission list and finds the first entry whose FxCall equals the given call; with no
''' match, value becomes Nothing and the result is False.
''' </summary>
Friend Class ActPart_Permissions(Of P As CallPermission)

  Friend ReadOnly Property Permissions As List(Of P)

  Friend Function TryGetValue(fxCall As FXCall, ByRef value As P) As Boolean
    Dim tmp = Me.Permissions.Find(Function(cp As P) cp.FxCall.Equals(fxCall))
    value = tmp
    Return tmp IsNot Nothing
  End Function


  Friend Sub New(permissions As List(Of P))
    Me._Permissions = permissions
  End Sub

End Class
