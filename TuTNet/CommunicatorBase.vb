Imports TuTNet.Contracts

Public MustInherit Class CommunicatorBase
    Protected _MessageHandlerGeneral As MessageHandlerGeneral
    Protected _MessageWriter As MessageWriter
    Public Delegate Sub StreamCallback(ByRef stream As BaseProtocolStream)

    ''' <remarks>The library is using 255 as the error response type, try to avoid using that number if regardless of this library rules you are also using the ErrorResponse()</remarks>
    Protected MustOverride Function CreateErrorResponse(message As String) As ErrorResponse

    ''' <summary>
    ''' Only a delegate is bound here, nothing is called. The derived class decides whether client
    ''' or server error responses are built.
    ''' </summary>
    Protected Sub New(handledInnerTypes As Integer())
        Me._MessageHandlerGeneral = New MessageHandlerGeneral(AddressOf Me.CreateErrorResponse, handledInnerTypes)
        Me._MessageWriter = New MessageWriter
    End Sub

    ''' <summary>
    ''' Failures can come back through err instead of being thrown. Both callers check err after the
    ''' call.
    ''' </summary>
    Protected Function ReadMessage(stream As BaseProtocolStream, ByRef err As Exception) As ResponseBase
        Return Me._MessageHandlerGeneral.DispatchMessage(stream, err)
    End Function

    Protected Sub WriteMessage(message As MessageObject, stream As IO.Stream)
        Me._MessageWriter.Write(message, stream)
    End Sub

    Public Sub AddMsgHandler(msgHandler As MessageHandlerSpecific)
        Me._MessageHandlerGeneral.RegisterHandler(msgHandler)
    End Sub
End Class
