''' <summary>A snapshot of the licence client's state: when it was taken, the state and its details.</summary>
Friend Class Payload
    Friend ReadOnly Created As DateTime = DateTime.Now
    Friend ReadOnly State As String
    Friend ReadOnly Text As String

    Friend Sub New(state As String, text As String)
        Me.State = state
        Me.Text = text
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}: {2}", Created, State, Text)
    End Function
End Class
