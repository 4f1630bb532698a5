''' <summary>
''' Does what ProtocolMessageHandler's requests ask, for the client named by the request text
''' (sender). Status, services, PC info, keep-alive, test connection and licences held come from the
''' engine and this machine; what needs the licence server goes to it, dongle queries to the HASP
''' runtime. A failure is handed back through err, and the handler answers it with an ErrorReply.
''' </summary>
Friend NotInheritable Class MessageDispatcher

    Private ReadOnly _engine As LicenseClient.Core.LicenseClientEngine
    Private ReadOnly _server As ServiceReference1.LicenseServerClient

    Friend Sub New(engine As LicenseClient.Core.LicenseClientEngine, server As ServiceReference1.LicenseServerClient)
        _engine = engine
        _server = server
    End Sub

    Private Shared Function Reply(state As ProtocolEvents.State, text As String) As TuTNet.ResponseBase
        Return New CommandReply(text, state)
    End Function

    ''' <summary>Sends the operation named by the state to the licence server and answers with its result.</summary>
    Private Function AskServer(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Try
            Return Reply(state, _server.Send(state.ToString(), sender, Environment.MachineName))
        Catch ex As Exception
            err = ex
            Return Nothing
        End Try
    End Function

    ''' <summary>Asks the HASP runtime for the dongles attached to this machine; none is an error.</summary>
    Private Shared Function AskDongles(state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Dim info As String = Nothing
        Dim status As Aladdin.HASP.HaspStatus = Aladdin.HASP.Hasp.GetInfo("<haspscope/>", "<haspformat format=""keyinfo""/>", String.Empty, info)
        If status <> Aladdin.HASP.HaspStatus.StatusOk Then
            err = New InvalidOperationException(String.Format("No dongle found on {0} (HASP status {1}).", Environment.MachineName, status))
            Return Nothing
        End If
        Return Reply(state, info)
    End Function

    Friend Function HandleLogon(sender As String, stream As TuTNet.Contracts.BaseProtocolStream, ByRef err As Exception) As TuTNet.ResponseBase
        Dim response As TuTNet.ResponseBase = AskServer(sender, ProtocolEvents.State.Logon, err)
        If err Is Nothing Then _engine.Hold(sender, response.Data)
        Return response
    End Function

    ''' <summary>Offline, the licences come from a dongle on this machine.</summary>
    Friend Function HandleLogonOffline(sender As String, stream As TuTNet.Contracts.BaseProtocolStream, ByRef err As Exception) As TuTNet.ResponseBase
        Dim response As TuTNet.ResponseBase = AskDongles(ProtocolEvents.State.Logon_Offline, err)
        If err Is Nothing Then _engine.Hold(sender, response.Data)
        Return response
    End Function

    Friend Function GetBindingpoints(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function UpdateBindingpoints(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function GetStatus(sender As String, ByRef err As Exception) As TuTNet.ResponseBase
        Return Reply(ProtocolEvents.State.GetStatus, _engine.GetStatus().ToString())
    End Function

    ''' <summary>The engine's one service: its request processing.</summary>
    Friend Function GetServices(sender As String, ByRef err As Exception) As TuTNet.ResponseBase
        Dim config As LicenseClient.Core.LicenseClientConfig = _engine.Config
        Return Reply(ProtocolEvents.State.GetServices, String.Format("RequestProcessing {0}:{1} {2}", config.RequestAddress, config.RequestPort, If(_engine.GetClientInfo().IsProcessing, "running", "stopped")))
    End Function

    Friend Function GetLicenses(sender As String, ByRef err As Exception) As TuTNet.ResponseBase
        Return Reply(ProtocolEvents.State.GetLicenses, String.Join(";", _engine.HeldBy(sender)))
    End Function

    ''' <summary>Held licences are given back to the licence server before they are dropped.</summary>
    Friend Function ReleaseLicenses(sender As String, ByRef err As Exception) As TuTNet.ResponseBase
        If _engine.HeldBy(sender).Length > 0 AndAlso AskServer(sender, State.ReleaseLicenses, err) Is Nothing Then Return Nothing
        Return Reply(ProtocolEvents.State.ReleaseLicenses, _engine.Release(sender).ToString())
    End Function

    Friend Function RequestActivation(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function RequestActivationOffline(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function ConfirmActivation(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function ConfirmActivationOffline(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function UpdateActivation(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function DeleteActivation(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function DeleteActivationOffline(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function KeepAlive(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return Reply(state, _engine.KeepAlive(sender).ToString("o"))
    End Function

    Friend Function GetCorrespondence(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function SetRegistration(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function GetAllRegistrations(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function ReceiveMail(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function FullSync(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function FullSyncOffline(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function TestConnection(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return Reply(state, String.Format("{0} reached the licence client on {1} ({2}).", sender, Environment.MachineName, _engine.State))
    End Function

    Friend Function Installation(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskServer(sender, state, err)
    End Function

    Friend Function InitDongles(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return AskDongles(state, err)
    End Function

    Friend Function GetPCInfo(sender As String, state As ProtocolEvents.State, ByRef err As Exception) As TuTNet.ResponseBase
        Return Reply(state, String.Format("Machine={0}; OS={1}; Processors={2}; User={3}; Runtime={4}", Environment.MachineName, Environment.OSVersion, Environment.ProcessorCount, Environment.UserName, Environment.Version))
    End Function

End Class
