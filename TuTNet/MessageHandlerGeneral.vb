' Reads the first two bytes of an incoming message, picks the registered specific handler by the
' first (outer type) byte, and passes the rest of the stream to that handler's request, response
' or error processing according to the second (inner type) byte. Handlers are keyed by their Type
' in a dictionary that RegisterHandler fills before dispatching starts. On each failure path the
' stream is closed through BuildReadException and the cause is stored in the ByRef lastError. An
' error response is then returned, so exceptions raised while dispatching become a returned value
' instead of propagating to the caller.
Imports TuTNet.Contracts

Public Class MessageHandlerGeneral
    Inherits MessageHandlerBase

    ''' <summary>
    ''' Turns a formatted error text into an ErrorResponse; the owner supplies it, so the concrete
    ''' error type comes from outside this class.
    ''' </summary>
    Friend Delegate Function ErrorResponseFactory(ByVal message As String) As ErrorResponse

    ''' <summary>
    ''' Maps an outer type byte to its handler; Dictionary.Add in RegisterHandler throws
    ''' ArgumentException if two handlers share a Type.
    ''' </summary>
    Private specificHandlers As Dictionary(Of Byte, MessageHandlerSpecific) = New Dictionary(Of Byte, MessageHandlerSpecific)
    ''' <summary>
    ''' Inner type values DispatchMessage accepts; a value outside this list is rejected before the
    ''' Select Case runs, even if it is 0, 1 or 255.
    ''' </summary>
    Private validMessageTypes As Integer()
    Private errorResponseCreator As ErrorResponseFactory

    ''' <summary>
    ''' Both arguments are required; a null factory or list throws here, so later dispatching
    ''' invokes them without further checks.
    ''' </summary>
    Friend Sub New(ByVal factory As ErrorResponseFactory, ByVal messageTypes As Integer())
        If factory Is Nothing Then
            Throw New Exception(My.Resources.No_Creator_For_ErrorResponse_Method)
        Else
            errorResponseCreator = factory
        End If
        If messageTypes Is Nothing Then
            Throw New Exception(My.Resources.No_ValidMessageTypes_Specified)
        Else
            validMessageTypes = messageTypes
        End If
    End Sub

    ''' <summary>
    ''' Combines the message and the exception through the base's ConvertErrorResponseToString and
    ''' hands that string to the factory, so errors built here all come from the same factory.
    ''' </summary>
    Protected Overrides Function CreateErrorResponse(ByVal message As String, ByVal ex As Exception) As ErrorResponse
        Return errorResponseCreator.Invoke(ConvertErrorResponseToString(message, ex))
    End Function

    ''' <summary>
    ''' Must be called before messages with this handler's Type arrive; a message whose outer type
    ''' has no entry gets a server error response and its connection closed.
    ''' </summary>
    Friend Sub RegisterHandler(ByVal handler As MessageHandlerSpecific)
        specificHandlers.Add(handler.Type, handler)
    End Sub

    ''' <summary>
    ''' Reads one message from the stream and returns the handler's result; e.g. leading bytes 5, 1
    ''' route to the handler with Type 5 and its ProcessResponse, which goes on reading flags,
    ''' length and data from the same reader.
    ''' </summary>
    Friend Function DispatchMessage(ByVal stream As Contracts.BaseProtocolStream, ByRef lastError As Exception) As ResponseBase
        Try
            Dim reader As ByteReaderBlocking = New ByteReaderBlocking(stream)
            Dim err As ErrorResponse = Nothing
            ' The handler is only meaningful when err stays Nothing; on failure the stream is
            ' already closed and the error is returned as it is.
            Dim handler As MessageHandlerSpecific = ConsumeReceivedMessageAndMapToSpecificHandler(reader, err, lastError)
            If err IsNot Nothing Then
                Return err
            End If

            Dim innerType As Byte = 0
            Try
                innerType = reader.ReadSingleByte()
            Catch ex As ByteReaderException
                Dim closeError As MessageHandlerException = BuildReadException(stream)
                lastError = New MessageHandlerAggregateException(My.Resources.MsgHndGen_ByteReaderEx_And_MessageHndEx, ex, closeError)
                Return CreateErrorResponse(lastError.Message, lastError)
            End Try

            ' Check if read type identifier is valid
            If Not validMessageTypes.Contains(innerType) Then
                Dim closeError As MessageHandlerException = BuildReadException(stream)
                lastError = New MessageHandlerException(String.Format(My.Resources.MsgHndGen_No_Handler_With_Type, innerType), closeError)
                Return CreateErrorResponse(lastError.Message, lastError)
            End If

            ' 0 is a request, 1 a response and 255 an error; Request and Response construct their
            ' messages with inner types 0 and 1.
            Select Case innerType
                Case 0
                    Return handler.ProcessRequest(reader, lastError)
                Case 1
                    Return handler.ProcessResponse(reader, lastError)
                Case 255
                    Return handler.ProcessError(reader, lastError)
                Case Else
                    Dim closeError As MessageHandlerException = BuildReadException(stream)
                    lastError = New MessageHandlerException(String.Format(My.Resources.MsgHndGen_Illegal_Type_Message_Discarded, innerType), closeError)
                    Return CreateErrorResponse(lastError.Message, lastError)
            End Select
        Catch gex As Exception
            BuildReadException(stream)
            lastError = New MessageHandlerException(String.Format(My.Resources.General_Exception_Data_Discarded, gex.Message), gex)
            Return CreateErrorResponse(lastError.Message, lastError)
        End Try
    End Function

    ''' <summary>
    ''' Reads the outer type byte and looks up its handler; on failure it returns Nothing with
    ''' response set, and DispatchMessage checks that response.
    ''' </summary>
    Private Function ConsumeReceivedMessageAndMapToSpecificHandler(ByVal reader As ByteReaderBase, ByRef response As ErrorResponse, ByRef lastError As Exception) As MessageHandlerSpecific
        Dim outerType As Byte = 0
        Try
            outerType = reader.ReadSingleByte()
        Catch ex As ByteReaderException
            Dim closeError As MessageHandlerException = BuildReadException(reader.GetStream())
            lastError = New MessageHandlerAggregateException(My.Resources.No_Mapped_SpecificHandler, ex, closeError)
            response = CreateErrorResponse(lastError.Message, lastError)
            Return Nothing
        End Try

        Dim handler As MessageHandlerSpecific = Nothing
        If specificHandlers.TryGetValue(outerType, handler) Then
            Return handler
        Else
            ' Unlike the other failure paths, this builds TuTNet_ServerErrorResponse directly
            ' instead of going through the factory, and lastError holds only the close report.
            lastError = BuildReadException(reader.GetStream())
            response = New TuTNet_ServerErrorResponse(String.Format(My.Resources.Type_Not_In_SpecificHandlerDictionary, outerType.ToString))
            Return Nothing
        End If
    End Function
End Class
