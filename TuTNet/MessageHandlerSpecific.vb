' Base for handlers of one outer message type. After the general dispatcher has consumed the two
' type bytes, it reads the flag bytes, a four-byte payload length and the payload text, then runs
' the subclass's HandleRequest, HandleResponse or HandleError on a worker task bounded by a
' timeout. The number of flag bytes read depends on the inner type and is fixed at construction.
' Each Consume step reports failure by setting the ByRef response and lastError and closing the
' stream, and later steps run only after earlier ones succeed. Subclasses also get formatting
' helpers and ReportException for describing and forwarding problems.
Imports TuTNet.Contracts

Public MustInherit Class MessageHandlerSpecific
    Inherits MessageHandlerBase

    ''' <summary>
    ''' Callback that subclasses reach through ReportException; it is set from the constructor.
    ''' </summary>
    Public Delegate Sub MsgHandler_HandleException(ByVal ex As Exception)
    ''' <summary>
    ''' Shape of the lambdas that wrap a Handle call, so HandleThreadedWithTimeOut can run any of
    ''' the three on a task.
    ''' </summary>
    Private Delegate Function HandleMethodCall(ByRef err As Exception) As ResponseBase

    Protected _On_HandleException As MsgHandler_HandleException

    ''' <summary>
    ''' Number of flag bytes expected on the wire for each inner type; 0 means no flag bytes are
    ''' read and flags reaches the handler as Nothing.
    ''' </summary>
    Private flagLengthRequest As Integer
    Private flagLengthResponse As Integer
    Private flagLengthError As Integer
    ''' <summary>
    ''' Milliseconds Task.Wait grants a handler; Task.Wait treats -1 as no limit and throws
    ''' ArgumentOutOfRangeException for other negative values.
    ''' </summary>
    Private timeOutMessageHandlingMS As Integer
    Private myType As Byte

    ''' <summary>
    ''' Runs on a thread-pool task, not on the caller's thread; the stream argument is the one the
    ''' message was read from.
    ''' </summary>
    Protected MustOverride Function HandleRequest(ByVal flags As Byte(), ByVal data As String, ByRef stream As Contracts.BaseProtocolStream, ByRef err As Exception) As ResponseBase
    Protected MustOverride Function HandleResponse(ByVal flags As Byte(), ByVal data As String, ByRef stream As Contracts.BaseProtocolStream, ByRef err As Exception) As ResponseBase
    Protected MustOverride Function HandleError(ByVal flags As Byte(), ByVal data As String, ByRef err As Exception) As ResponseBase

    ''' <summary>
    ''' Each flag length must lie in 0 to 255, as MessageObject.IsValidFlagLength checks, and the
    ''' checks run in request, response, error order; e.g. 300 for the request throws with the
    ''' validation error as inner exception.
    ''' </summary>
    Protected Sub New(ByVal type As Byte, ByVal flagLengthRequest As Integer, ByVal flagLengthResponse As Integer, ByVal flagLengthError As Integer, ByVal callTimeout As Integer, ByVal HandleException As MsgHandler_HandleException)
        Dim err As Exception = Nothing
        myType = type
        timeOutMessageHandlingMS = callTimeout
        _On_HandleException = HandleException

        If MessageObject.IsValidFlagLength(flagLengthRequest, err) Then
            Me.flagLengthRequest = flagLengthRequest
        Else
            Throw New Exception(My.Resources.Exception_Wrong_Flaglength_For_Request, err)
        End If
        If MessageObject.IsValidFlagLength(flagLengthResponse, err) Then
            Me.flagLengthResponse = flagLengthResponse
        Else
            Throw New Exception(My.Resources.Exception_Wrong_Flaglength_For_Response, err)
        End If
        If MessageObject.IsValidFlagLength(flagLengthError, err) Then
            Me.flagLengthError = flagLengthError
        Else
            Throw New Exception(My.Resources.Exception_Wrong_Flaglength_For_Error, err)
        End If
    End Sub

    Public ReadOnly Property Type As Byte
        Get
            Return myType
        End Get
    End Property

    ''' <summary>
    ''' Reads this message's flags and payload with the request flag length, then runs HandleRequest
    ''' under the timeout; if a read fails, it returns the error response already built, and the
    ''' stream is by then closed.
    ''' </summary>
    Friend Function ProcessRequest(ByVal reader As ByteReaderBase, ByRef lastError As Exception) As ResponseBase
        Dim flags As Byte() = Nothing
        Dim data As String = String.Empty
        Dim err As ErrorResponse = Nothing
        If ConsumeFlagsAndData(reader, flagLengthRequest, flags, data, err, lastError) Then
            Return HandleThreadedWithTimeOut(Function(ByRef e As Exception)
                                                 Return HandleRequest(flags, data, reader.GetStream(), e)
                                             End Function, My.Resources.MsgHandler_HandleResquest, lastError)
        Else
            Return err
        End If
    End Function

    ''' <summary>
    ''' Same sequence as ProcessRequest, using the response flag length and HandleResponse.
    ''' </summary>
    Friend Function ProcessResponse(ByVal reader As ByteReaderBase, ByRef lastError As Exception) As ResponseBase
        Dim flags As Byte() = Nothing
        Dim data As String = String.Empty
        Dim err As ErrorResponse = Nothing
        If ConsumeFlagsAndData(reader, flagLengthResponse, flags, data, err, lastError) Then
            Return HandleThreadedWithTimeOut(Function(ByRef e As Exception)
                                                 Return HandleResponse(flags, data, reader.GetStream(), e)
                                             End Function, My.Resources.MsgHandler_HandleResponse, lastError)
        Else
            Return err
        End If
    End Function

    ''' <summary>
    ''' Same sequence, using the error flag length; HandleError is not given the stream.
    ''' </summary>
    Friend Function ProcessError(ByVal reader As ByteReaderBase, ByRef lastError As Exception) As ResponseBase
        Dim flags As Byte() = Nothing
        Dim data As String = String.Empty
        Dim err As ErrorResponse = Nothing
        If ConsumeFlagsAndData(reader, flagLengthError, flags, data, err, lastError) Then
            Return HandleThreadedWithTimeOut(Function(ByRef e As Exception)
                                                 Return HandleError(flags, data, e)
                                             End Function, My.Resources.MHS_Error, lastError)
        Else
            Return err
        End If
    End Function

    ''' <summary>
    ''' Runs the handler on a task and waits up to the timeout. If the wait expires, err is replaced
    ''' by a timeout exception and an error response is returned; the task itself is not cancelled.
    ''' Otherwise the handler's error is copied back and its result returned. An exception thrown by
    ''' the handler surfaces from Wait as an AggregateException to the caller.
    ''' </summary>
    Private Function HandleThreadedWithTimeOut(ByVal HandleMethod As HandleMethodCall, ByVal addInfo As String, ByRef err As Exception) As ResponseBase
        ' A lambda cannot capture a ByRef parameter, so the error goes through a local, and what the
        ' handler sets there is copied back once it has finished.
        Dim handlerError As Exception = err
        Dim t As Task(Of ResponseBase) = Task.Run(Function()
                                                      Return HandleMethod.Invoke(handlerError)
                                                  End Function)

        Try
            ' Example: with a timeout of 5000, a handler still running after five seconds yields
            ' the timeout response, and its later result is never read.
            If Not t.Wait(timeOutMessageHandlingMS) Then
                err = New MessageHandlerException(String.Format(My.Resources.MSH_Timeout_Expired, addInfo, timeOutMessageHandlingMS.ToString))
                Return CreateErrorResponse(String.Format(My.Resources.MSH_HandlerTimeout, addInfo), err)
            End If
        Catch ex As OperationCanceledException
            'can't happen, but put here anyway
        End Try
        ' Reached only after the task has finished, so t.Result returns without blocking.
        err = handlerError
        Return t.Result
    End Function

    ''' <summary>
    ''' The order mirrors the writer's layout after the two type bytes: flags, then the length, then
    ''' the payload. Returns True only when all three reads succeed; on False, response and
    ''' lastError describe the first failure.
    ''' </summary>
    Private Function ConsumeFlagsAndData(ByVal reader As ByteReaderBase, ByVal flagLength As Integer, ByRef flags As Byte(), ByRef data As String, ByRef response As ErrorResponse, ByRef lastError As Exception) As Boolean
        flags = ConsumeFlags(reader, flagLength, response, lastError)
        ' ConsumeFlags signals failure through response, because Nothing is also a valid result
        ' when the flag length is zero.
        If response IsNot Nothing Then
            Return False
        End If

        Dim len As Integer = -1
        If Not ConsumeDataLength(len, reader, response, lastError) Then
            Return False
        End If
        data = ConsumeData(reader, len, response, lastError)
        If response IsNot Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function ConsumeFlags(ByVal reader As ByteReaderBase, ByVal flagLength As Integer, ByRef response As ErrorResponse, ByRef lastError As Exception) As Byte()
        ' With a zero flag length no bytes belong to the flags on the wire, so nothing is read.
        If flagLength = 0 Then
            Return Nothing
        End If
        Try
            Return reader.ReadRequired(flagLength)
        Catch ex As ByteReaderException
            Dim closeError As MessageHandlerException = BuildReadException(reader.GetStream())
            lastError = New MessageHandlerAggregateException(My.Resources.No_FlagBytes_Received_In_Time, ex, closeError)
            response = CreateErrorResponse(lastError.Message, lastError)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the four-byte payload length into the ByRef length. A failed TryReadInt32 and a thrown
    ''' ByteReaderException both close the stream, each with its own error text.
    ''' </summary>
    Private Function ConsumeDataLength(ByRef length As Integer, ByVal reader As ByteReaderBase, ByRef response As ErrorResponse, ByRef lastError As Exception) As Boolean
        Try
            If Not reader.TryReadInt32(length) Then
                Dim closeError As MessageHandlerException = BuildReadException(reader.GetStream())
                lastError = New MessageHandlerException(My.Resources.Disconnect_During_DataSize_Read_MsgData_Discarded, closeError)
                response = CreateErrorResponse(lastError.Message, lastError)
                Return False
            End If
        Catch ex As ByteReaderException
            Dim closeError As MessageHandlerException = BuildReadException(reader.GetStream())
            lastError = New MessageHandlerAggregateException(My.Resources.Disconnect_During_Read_MsgData, ex, closeError)
            response = CreateErrorResponse(lastError.Message, lastError)
            Return False
        End Try

        ' Checked before any payload byte is read; e.g. with MaxMsgLength at 1,048,576, an
        ' announced length of 2,000,000 closes the stream and the payload is never read.
        If length > MaxMsgLength Then
            Dim closeError As MessageHandlerException = BuildReadException(reader.GetStream())
            lastError = New MessageHandlerException(String.Format(My.Resources.DataSize_LargerThanMaxLengthMsgDisc,
                                                          length, MaxMsgLength), closeError)
            response = CreateErrorResponse(lastError.Message, lastError)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reads the announced number of payload bytes and decodes them with the shared
    ''' MessageIOBase.Encoding, the encoding MessageWriter also uses; e.g. a length of 6 gives a
    ''' three-character string in UTF-16.
    ''' </summary>
    Private Function ConsumeData(ByVal reader As ByteReaderBase, ByVal length As Integer, ByRef response As ErrorResponse, ByRef lastError As Exception) As String
        Dim bytesData As Byte() = Nothing
        Try
            bytesData = reader.ReadRequired(length)
        Catch ex As ByteReaderException
            Dim closeError As MessageHandlerException = BuildReadException(reader.GetStream())
            lastError = New MessageHandlerAggregateException(My.Resources.Disconnect_During_MsgData_Read, ex, closeError)
            response = CreateErrorResponse(lastError.Message, lastError)
            Return Nothing
        End Try

        Return MessageIOBase.Encoding.GetString(bytesData)
    End Function

    ''' <summary>
    ''' Builds a description for a subclass that received a flag value it does not expect, combining
    ''' the message text, the expected flag values and the received object.
    ''' </summary>
    Protected Function UnknownFlagToString(ByVal message As String, ByVal obj As MessageObject, ByVal expectedFlags As Byte()) As String
        Return String.Format(My.Resources.ToString_UnknownFlag, message, ExpectedBytesToString(expectedFlags), MsgObjectToString(obj))
    End Function

    ''' <summary>
    ''' Renders bytes as e.g. (1|4) for {1, 4}, or (NONE) for Nothing.
    ''' </summary>
    Private Function ExpectedBytesToString(ByVal bytes As Byte()) As String
        Dim sb As Text.StringBuilder = New Text.StringBuilder
        sb.Append("("c)
        If bytes IsNot Nothing Then
            sb.Append(bytes(0).ToString)
            For i As Integer = 1 To bytes.Length - 1
                sb.Append("|"c)
                sb.Append(bytes(i).ToString)
            Next
        Else
            sb.Append("NONE")
        End If
        sb.Append(")"c)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Example: outer type 5, inner type 0, flags {1} and data abc give "( Type: 5, Innertype: 0
    ''' Flags: (1), Data: abc)"; when there are no flags, the part after "Flags:" stays empty.
    ''' </summary>
    Protected Function MsgObjectToString(ByVal obj As MessageObject) As String
        Dim sb As Text.StringBuilder = New Text.StringBuilder("(")
        If obj IsNot Nothing Then
            sb.Append(" Type: ")
            sb.Append(obj.OuterType)
            sb.Append(", Innertype: ")
            sb.Append(obj.InnerType)
            sb.Append(" Flags: ")
            If obj.Flags IsNot Nothing Then
                sb.Append(ExpectedBytesToString(obj.Flags))
            End If
            sb.Append(", Data: ")
            sb.Append(obj.Data)
        Else
            sb.Append("NONE")
        End If
        sb.Append(")"c)
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Forwards to the callback passed to the constructor, so a subclass can report a problem
    ''' without changing the response it returns.
    ''' </summary>
    Protected Sub ReportException(ByVal ex As Exception)
        _On_HandleException.Invoke(ex)
    End Sub
End Class
