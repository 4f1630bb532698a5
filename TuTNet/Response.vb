''' <summary>
''' Response message whose inner type is fixed at 1, which DispatchMessage routes to
''' ProcessResponse, keeping the network stream given to its constructor.
''' </summary>
Public MustInherit Class Response
    Inherits ResponseBase
    Private mStream As Net.Sockets.NetworkStream

    Public Sub New(ByVal outerType As Byte, ByVal flags As Byte(), flagLength As Integer, ByVal data As String, ByVal stream As Net.Sockets.NetworkStream)
        MyBase.New(outerType, 1, flags, flagLength, data)
        mStream = stream
    End Sub
    Public ReadOnly Property Stream As Net.Sockets.NetworkStream
        Get
            Return mStream
        End Get
    End Property
End Class
