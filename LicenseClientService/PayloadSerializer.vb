''' <summary>
''' Serializer for Payload that passes 0 to its base and creates blank Payload instances, with empty
''' bodies for reading and writing fields.
''' </summary>
Friend NotInheritable Class PayloadSerializer
    Inherits SerializerBase(Of Payload)

    Friend Sub New()
        MyBase.New(0)
    End Sub

    Protected Overrides Function CreateInstance() As Payload
        Return New Payload()
    End Function

    Protected Overrides Sub ReadFields(ByVal item As Payload, ByVal cells As Cell())
    End Sub

    Protected Overrides Sub WriteFields(ByVal item As Payload, ByVal cells As Cell())
    End Sub
End Class
