''' <summary>
''' Request message whose inner type is fixed at 0, which DispatchMessage routes to ProcessRequest,
''' keeping the stream it was given.
''' </summary>
Public MustInherit Class Request
    Inherits MessageObject
    Private mStream As IO.Stream

    Public Sub New(ByVal outerType As Byte, ByVal flags As Byte(), ByVal flagLength As Integer, ByVal data As String, ByVal stream As IO.Stream)
        MyBase.New(outerType, 0, flags, flagLength, data)
        mStream = stream
    End Sub

    Public ReadOnly Property Stream As IO.Stream
        Get
            Return mStream
        End Get
    End Property
End Class
