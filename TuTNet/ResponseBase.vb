''' <summary>
''' Common base for what a handler returns; the subclass chooses the inner type.
''' </summary>
Public MustInherit Class ResponseBase
    Inherits MessageObject

    Protected Sub New(ByVal outerType As Byte, ByVal innerType As Byte, ByVal flags As Byte(), ByVal flagLength As Integer, ByVal data As String)
        MyBase.New(outerType, innerType, flags, flagLength, data)
    End Sub
End Class
