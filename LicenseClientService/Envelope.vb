''' <summary>
''' Payload subtype that adds a typed Value. The copying constructor takes every header field from
''' an existing payload, and AppendTo writes those fields, then a separator, then the value.
''' </summary>
Friend NotInheritable Class Envelope(Of T0)
    Inherits Payload

    Friend Value As T0

    Friend Sub New()
        Value = Nothing
    End Sub

    Friend Sub New(ByVal source As Payload, ByVal value As T0)
        Id = source.Id
        Kind = source.Kind
        Sender = source.Sender
        Receiver = source.Receiver
        Created = source.Created
        Version = source.Version
        Flags = source.Flags
        State = source.State
        Code = source.Code
        Text = source.Text
        Me.Value = value
    End Sub

    Friend Sub AppendTo(ByRef sb As System.Text.StringBuilder)
        AppendFields(sb)
        sb.Append(StringTable.Get(1223392415))
        sb.Append(CObj(Value))
    End Sub
End Class
