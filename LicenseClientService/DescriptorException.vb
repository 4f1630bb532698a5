''' <summary>
''' Exception that carries the item descriptor and the raw payload involved in a failure, so
''' handlers can inspect both along with the message and any inner exception.
''' </summary>
Public NotInheritable Class DescriptorException
    Inherits Exception

    Friend Descriptor As ItemDescriptor
    Friend Payload As Byte()

    Friend Sub New(ByVal item As ItemDescriptor, ByVal data As Byte(), ByVal message As String)
        MyBase.New(message)
        Descriptor = item
        Payload = data
    End Sub

    Friend Sub New(ByVal item As ItemDescriptor, ByVal data As Byte(), ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
        Descriptor = item
        Payload = data
    End Sub
End Class
