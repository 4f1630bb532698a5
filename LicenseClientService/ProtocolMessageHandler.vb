''' <summary>
''' Routes incoming requests by their first flag byte to the matching dispatcher method. Every
''' failure becomes an ErrorReply, tagged with the request state where one is known.
''' </summary>
Friend NotInheritable Class ProtocolMessageHandler
    Inherits TuTNet.MessageHandlerSpecific

    ''' <summary>
    ''' Sub-logger made once in the constructor. Every log entry this class writes goes through it,
    ''' including the ones BuildErrorResponse writes for each error reply.
    ''' </summary>
    Private _logger As TuTLogger.Logger
    ''' <summary>
    ''' Does the real work for each recognised flag. It is set once in the constructor and only read
    ''' by HandleRequest.
    ''' </summary>
    Private _dispatcher As MessageDispatcher

    ''' <summary>
    ''' The base must be built first, as Visual Basic requires. After that, the exception delegate
    ''' is wired before the logger and dispatcher fields are filled in.
    ''' </summary>
    Friend Sub New(logger As TuTLogger.Logger, handlerId As Integer, dispatcher As MessageDispatcher)
        MyBase.New(64, 1, 1, 1, handlerId, Nothing)
        ' Exceptions the base reports outside the handlers are only logged.
        _On_HandleException = New TuTNet.MessageHandlerSpecific.MsgHandler_HandleException(AddressOf OnHandleException)
        ' The sub-logger is created from the logger passed in. That logger must therefore be
        ' non-Nothing, or construction throws here.
        _logger = logger.CreateSubLogger(StringTable.GetString(1223365775), 0)
        _dispatcher = dispatcher
    End Sub

    ''' <summary>
    ''' Errors inside the Try produce an error response instead of propagating: dispatcher errors,
    ''' unknown flags, and exceptions while parsing or dispatching.
    ''' </summary>
    Protected Overrides Function HandleRequest(flags As Byte(), sender As String, ByRef stream As TuTNet.Contracts.BaseProtocolStream, ByRef failure As Exception) As TuTNet.ResponseBase
        ' Starts as Nothing, so a non-Nothing value after a dispatcher call can only have come
        ' from that call. It is then tested right after the call to choose between the
        ' dispatcher's response and an error reply.
        Dim dispatchError As Exception = Nothing
        ' Every Select branch and the Catch assign this. It is Nothing on return only if a
        ' dispatcher call returns Nothing without setting dispatchError.
        Dim response As TuTNet.ResponseBase = Nothing
        ' Declared outside the Try so the Catch can still hand it to MsgObjectToString when
        ' building the failure text.
        Dim request As CommandRequest = Nothing
        Try
            ' Everything after this reads the parsed request, not the raw flags array. The byte
            ' tested below is therefore whatever the CommandRequest constructor stored in Flags.
            request = New CommandRequest(sender, flags, stream)
            ' Only the first flag byte selects the handler. Each offline flag is its online flag
            ' plus 128: 129 = 1 + 128, 144 = 16 + 128, 145 = 17 + 128, 147 = 19 + 128, 149 = 21 +
            ' 128.
            Dim flag As Byte = request.Flags(0)
            ' An empty Flags array makes the index above throw. The Catch then answers with a
            ' state None reply. A byte that matches no State member falls through to Case Else.
            Select Case flag
                ' Only Logon and Logon_Offline hand the protocol stream to the dispatcher. Every
                ' other case passes just the sender and, for most, its own state.
                Case ProtocolEvents.State.Logon
                    ' In every case, a set dispatchError replaces whatever the dispatcher returned
                    ' with an error reply, so a partial response is discarded. Only one case runs
                    ' per call, so sharing dispatchError is safe.
                    response = _dispatcher.HandleLogon(sender, stream, dispatchError)
                    If dispatchError IsNot Nothing Then
                        ' Each case picks its own message text and passes its own state.
                        ' BuildErrorResponse logs the failure at Error level and then wraps it in
                        ' an ErrorReply tagged with that state.
                        response = BuildErrorResponse(StringTable.GetString(1223366504), dispatchError, ProtocolEvents.State.Logon)
                    End If
                Case ProtocolEvents.State.Logon_Offline
                    response = _dispatcher.HandleLogonOffline(sender, stream, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223366485), dispatchError, ProtocolEvents.State.Logon_Offline)
                    End If
                Case ProtocolEvents.State.GetBindingpoints
                    ' The state passed to the dispatcher is the same constant the case matched.
                    ' This means the dispatcher receives the request type without reading the
                    ' flags itself.
                    response = _dispatcher.GetBindingpoints(sender, ProtocolEvents.State.GetBindingpoints, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223366428), dispatchError, ProtocolEvents.State.GetBindingpoints)
                    End If
                Case ProtocolEvents.State.UpdateBindingpoints
                    response = _dispatcher.UpdateBindingpoints(sender, ProtocolEvents.State.UpdateBindingpoints, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223366601), dispatchError, ProtocolEvents.State.UpdateBindingpoints)
                    End If
                Case ProtocolEvents.State.GetStatus
                    ' GetStatus, GetServices, GetLicenses and ReleaseLicenses pass no state to the
                    ' dispatcher. Their state appears only in the error reply built when
                    ' dispatchError is set.
                    response = _dispatcher.GetStatus(sender, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223366580), dispatchError, ProtocolEvents.State.GetStatus)
                    End If
                Case ProtocolEvents.State.GetServices
                    response = _dispatcher.GetServices(sender, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223366268), dispatchError, ProtocolEvents.State.GetServices)
                    End If
                Case ProtocolEvents.State.GetLicenses
                    response = _dispatcher.GetLicenses(sender, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223366189), dispatchError, ProtocolEvents.State.GetLicenses)
                    End If
                Case ProtocolEvents.State.ReleaseLicenses
                    response = _dispatcher.ReleaseLicenses(sender, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223366169), dispatchError, ProtocolEvents.State.ReleaseLicenses)
                    End If
                Case ProtocolEvents.State.RequestActivation
                    ' The activation cases share one message text but pass their own state, so
                    ' each reply still identifies its request.
                    response = _dispatcher.RequestActivation(sender, ProtocolEvents.State.RequestActivation, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223366342), dispatchError, ProtocolEvents.State.RequestActivation)
                    End If
                Case ProtocolEvents.State.RequestActivation_Offline
                    response = _dispatcher.RequestActivationOffline(sender, ProtocolEvents.State.RequestActivation_Offline, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223366342), dispatchError, ProtocolEvents.State.RequestActivation_Offline)
                    End If
                Case ProtocolEvents.State.ConfirmActivation
                    response = _dispatcher.ConfirmActivation(sender, ProtocolEvents.State.ConfirmActivation, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223366342), dispatchError, ProtocolEvents.State.ConfirmActivation)
                    End If
                Case ProtocolEvents.State.ConfirmActivation_Offline
                    response = _dispatcher.ConfirmActivationOffline(sender, ProtocolEvents.State.ConfirmActivation_Offline, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223366342), dispatchError, ProtocolEvents.State.ConfirmActivation_Offline)
                    End If
                Case ProtocolEvents.State.UpdateActivation
                    response = _dispatcher.UpdateActivation(sender, ProtocolEvents.State.UpdateActivation, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223366342), dispatchError, ProtocolEvents.State.UpdateActivation)
                    End If
                Case ProtocolEvents.State.DeleteActivation
                    response = _dispatcher.DeleteActivation(sender, ProtocolEvents.State.DeleteActivation, dispatchError)
                    If dispatchError IsNot Nothing Then
                        ' DeleteActivation and DeleteActivation_Offline share one message text, as
                        ' the activation cases do. Their state still tells the replies apart.
                        response = BuildErrorResponse(StringTable.GetString(1223366320), dispatchError, ProtocolEvents.State.DeleteActivation)
                    End If
                Case ProtocolEvents.State.DeleteActivation_Offline
                    response = _dispatcher.DeleteActivationOffline(sender, ProtocolEvents.State.DeleteActivation_Offline, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223366320), dispatchError, ProtocolEvents.State.DeleteActivation_Offline)
                    End If
                Case ProtocolEvents.State.KeepAlive
                    response = _dispatcher.KeepAlive(sender, ProtocolEvents.State.KeepAlive, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223364960), dispatchError, ProtocolEvents.State.KeepAlive)
                    End If
                Case ProtocolEvents.State.GetCorrespondence
                    response = _dispatcher.GetCorrespondence(sender, ProtocolEvents.State.GetCorrespondence, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223364946), dispatchError, ProtocolEvents.State.GetCorrespondence)
                    End If
                Case ProtocolEvents.State.SetRegistration
                    response = _dispatcher.SetRegistration(sender, ProtocolEvents.State.SetRegistration, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223364894), dispatchError, ProtocolEvents.State.SetRegistration)
                    End If
                Case ProtocolEvents.State.GetAllRegistrations
                    response = _dispatcher.GetAllRegistrations(sender, ProtocolEvents.State.GetAllRegistrations, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223365111), dispatchError, ProtocolEvents.State.GetAllRegistrations)
                    End If
                Case ProtocolEvents.State.ReceiveMail
                    response = _dispatcher.ReceiveMail(sender, ProtocolEvents.State.ReceiveMail, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223365053), dispatchError, ProtocolEvents.State.ReceiveMail)
                    End If
                Case ProtocolEvents.State.FullSync
                    response = _dispatcher.FullSync(sender, ProtocolEvents.State.FullSync, dispatchError)
                    If dispatchError IsNot Nothing Then
                        ' FullSync and its offline form use different message texts, unlike the
                        ' activation and delete pairs. Logon and Logon_Offline also use separate
                        ' texts.
                        response = BuildErrorResponse(StringTable.GetString(1223365010), dispatchError, ProtocolEvents.State.FullSync)
                    End If
                Case ProtocolEvents.State.FullSync_Offline
                    response = _dispatcher.FullSyncOffline(sender, ProtocolEvents.State.FullSync_Offline, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223364691), dispatchError, ProtocolEvents.State.FullSync_Offline)
                    End If
                Case ProtocolEvents.State.TestConnection
                    response = _dispatcher.TestConnection(sender, ProtocolEvents.State.TestConnection, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223364837), dispatchError, ProtocolEvents.State.TestConnection)
                    End If
                Case ProtocolEvents.State.Installation
                    ' The remaining cases follow the same pattern: dispatch with the matched
                    ' state, then swap in an error reply if dispatchError was set.
                    response = _dispatcher.Installation(sender, ProtocolEvents.State.Installation, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223364820), dispatchError, ProtocolEvents.State.Installation)
                    End If
                Case ProtocolEvents.State.InitDongles
                    response = _dispatcher.InitDongles(sender, ProtocolEvents.State.InitDongles, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223364759), dispatchError, ProtocolEvents.State.InitDongles)
                    End If
                Case ProtocolEvents.State.GetPCInfo
                    response = _dispatcher.GetPCInfo(sender, ProtocolEvents.State.GetPCInfo, dispatchError)
                    If dispatchError IsNot Nothing Then
                        response = BuildErrorResponse(StringTable.GetString(1223365440), dispatchError, ProtocolEvents.State.GetPCInfo)
                    End If
                Case Else
                    ' This cast works only while the State enum's underlying type is Byte.
                    ' Otherwise it throws, and the Catch below answers instead.
                    Dim values As Byte() = DirectCast([Enum].GetValues(GetType(ProtocolEvents.State)), Byte())
                    ' The log message is built first so its Message1 text can be reused word for
                    ' word as the reply text. UnknownFlagToString receives the parsed request
                    ' together with every known State value.
                    Dim unknownMessage As New TuTLogger.LogMsg(TuTLogger.Level.Warning, TuTLogger.Target.File, 3, Nothing, MyBase.UnknownFlagToString(StringTable.GetString(1223365435), request, values))
                    ' The warning is logged here. CreateErrorResponse then routes through
                    ' BuildErrorResponse, which logs the same text a second time at Error level.
                    _logger.Log(unknownMessage)
                    ' The unknown flag is logged with the known values and answered with state
                    ' None.
                    response = CreateErrorResponse(unknownMessage.Message1, Nothing)
            End Select
        Catch ex As Exception
            ' request is Nothing when the CommandRequest constructor itself threw.
            Dim errorMessage As New TuTLogger.LogMsg(TuTLogger.Level.Warning, TuTLogger.Target.File, 5, ex, String.Format(StringTable.GetString(1223365624), MyBase.MsgObjectToString(request)))
            ' Parse and dispatch exceptions are logged at Warning with the exception attached. The
            ' reply built next is logged again at Error, without it.
            _logger.Log(errorMessage)
            ' Nothing is passed for the exception, so the reply text is built from the message
            ' alone. The exception details survive only in the warning entry above.
            response = CreateErrorResponse(errorMessage.Message1, Nothing)
        End Try
        ' HandleRequest never assigns failure. Callers see problems only as an ErrorReply inside
        ' the returned response.
        Return response
    End Function

    ''' <summary>
    ''' This handler only serves requests. A response message is rejected with an error reply and
    ''' failure is set.
    ''' </summary>
    Protected Overrides Function HandleResponse(flags As Byte(), sender As String, ByRef stream As TuTNet.Contracts.BaseProtocolStream, ByRef failure As Exception) As TuTNet.ResponseBase
        ' failure is set before logging, so the log entry carries the exception. The ByRef caller
        ' also receives it after the call returns.
        failure = New NotImplementedException(StringTable.GetString(1223365545))
        _logger.Log(TuTLogger.Level.Error, TuTLogger.Target.File, 1, failure, StringTable.GetString(1223365244), String.Empty, String.Empty, String.Empty)
        ' The exception just created supplies both the reply text and the exception argument.
        ' BuildErrorResponse logs it once more and tags the reply with state None.
        Return CreateErrorResponse(failure.Message, failure)
    End Function

    ''' <summary>
    ''' Error messages are rejected the same way as responses.
    ''' </summary>
    Protected Overrides Function HandleError(flags As Byte(), sender As String, ByRef failure As Exception) As TuTNet.ResponseBase
        ' This mirrors HandleResponse but uses its own exception text and log text. The caller
        ' gets failure set and a state None error reply.
        failure = New NotImplementedException(StringTable.GetString(1223365205))
        _logger.Log(TuTLogger.Level.Error, TuTLogger.Target.File, 1, failure, StringTable.GetString(1223365357), String.Empty, String.Empty, String.Empty)
        Return CreateErrorResponse(failure.Message, failure)
    End Function

    ''' <summary>
    ''' Every error reply is logged at Error level before it is built.
    ''' </summary>
    Private Function BuildErrorResponse(message As String, ex As Exception, state As ProtocolEvents.State) As TuTNet.ErrorResponse
        ' ex may be Nothing here. That happens for unknown flags and parse failures, which reach
        ' this method through CreateErrorResponse with Nothing.
        _logger.Log(TuTLogger.Level.Error, TuTLogger.Target.File, 3, ex, message, String.Empty, String.Empty, String.Empty)
        ' The declared return type is ErrorResponse, so ErrorReply must derive from it. The reply
        ' text comes from the base's formatting of the message and exception, and the state
        ' travels alongside it.
        Return New ErrorReply(MyBase.ConvertErrorResponseToString(message, ex), state)
    End Function

    ''' <summary>
    ''' Error replies raised by the base carry state None, since no request state is known there.
    ''' </summary>
    Protected Overrides Function CreateErrorResponse(message As String, ex As Exception) As TuTNet.ErrorResponse
        ' Overriding this sends every error reply created through CreateErrorResponse into
        ' BuildErrorResponse, so each one is logged. That covers the base's replies as well as
        ' this class's own calls for unknown flags, caught exceptions and rejected responses or
        ' errors.
        Return BuildErrorResponse(message, ex, ProtocolEvents.State.None)
    End Function

    ''' <summary>
    ''' Bound to the base's exception delegate in the constructor. It only logs: it builds no reply,
    ''' sets no failure and does not rethrow.
    ''' </summary>
    Private Sub OnHandleException(ex As Exception)
        ' The exception is logged at Error level with a fixed message text and no request details,
        ' since none are passed to this handler.
        _logger.Log(TuTLogger.Level.Error, TuTLogger.Target.File, 1, ex, StringTable.GetString(1223365323), String.Empty, String.Empty, String.Empty)
    End Sub

End Class
