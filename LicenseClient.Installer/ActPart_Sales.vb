''' <summary>
''' Pairs a name with a data string, both fixed at construction.
''' </summary>
Friend Class ActPart_Sales

  Friend ReadOnly Property Name As String
  Friend ReadOnly Property Data As String

  Friend Sub New(
    name As String,
    data As String
  )
    Me._Name = name
    Me._Data = data
  End Sub

End Class
