' Hosts client sessions keyed by tokens that are not tied to a connection. OpenSession issues a
' fresh token for a message with an empty name, lets a new Session answer that message and stores
' the Session. ProcessRequest routes later messages to the session their token names, and
' CloseSession pops a product and drops the token. Every session's product lookup comes from the
' dispatcher stored by Attach, so requests fail until Attach has run.
Imports TuTLogger
Imports TuTNet
Imports TuTNet.Contracts
Imports LicenseClient.Core

Friend NotInheritable Class SessionHost
    Inherits ProtocolServiceBase

    Private _network As LicenseNetwork
    Private _networkRentals As MessageDispatcher
    ''' <summary>
    ''' Maps each issued token to its session. Entries are added by OpenSession and removed only by
    ''' CloseSession.
    ''' </summary>
    Private _activeTokens As New Dictionary(Of Header, Session)
    Private _loggedClientInfo As New ConnectionOptions
    Private _router As MessageRouter

    Friend Sub New(logAdapter As Logger, config As LicenseClientConfig)
        MyBase.New("Core.LicenseClient.", logAdapter, config)
        _router = New MessageRouter(GetLogger(), config.DurableStateInfoPath, Me)
        DoStartup()
    End Sub

#Region "Not Connected Tokens"
    ''' <summary>
    ''' Wraps the next unique counter from the connection options in a Header. OpenSession retries
    ''' when the result is empty or already in use.
    ''' </summary>
    Private Function GetUniqueNotConnectedToken() As Header
        Return New Header(_loggedClientInfo.GetUniqueCounterForName(2))
    End Function

    ''' <summary>
    ''' Returns the session for a parsed token, or Nothing with ex set when the token is empty,
    ''' unknown or fails to compare. ex is untouched on success, so callers must test the return
    ''' value, not ex.
    ''' </summary>
    Private Function TryGetNotConnectedToken(clientToken As RequestParser, ByRef ex As System.Exception) As Session
        Try
            If Not clientToken.Name.Equals(Header.Empty) Then
                Dim ps As Session = Nothing
                If (_activeTokens.TryGetValue(clientToken.Name, ps)) Then
                    Return ps
                Else
                    ex = New System.Exception(String.Format("The NameValue is not a valid NotConnected token: {0}. It does parse to a Guid but does not appear on the active token dictionary.", clientToken.Name.ToString()))
                    Return Nothing
                End If
            Else
                ex = New System.Exception("The NotConnected token cannot be an empty Guid.")
                Return Nothing
            End If
        Catch clientTokenEx As System.Exception
            ex = New System.Exception("The NameValue http token is not a valid NotConnected token.", clientTokenEx)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses nameValue, writes back only the text after the token, then looks the token up.
    ''' nameValue is already shortened if the lookup fails, but stays unchanged if parsing throws.
    ''' </summary>
    Private Function TryGetNotConnectedToken(ByRef nameValue As String, ByRef ex As System.Exception) As Session
        Try
            Dim nv As New RequestParser(nameValue)
            nameValue = nv.Tail

            Return TryGetNotConnectedToken(nv, ex)
        Catch clientTokenEx As System.Exception
            ex = New System.Exception("The NameValue http token is not a valid NotConnected token.", clientTokenEx)
            Return Nothing
        End Try
    End Function

    Public Function OpenSession(inputMessage As String, state As TuTNet.State, ByRef postResponseHandler As TuTNet.Contracts.BaseProtocolStream, ByRef resultEx As System.Exception) As ResponseBase
        Try

            Dim messageNameValue As New RequestParser(inputMessage)

            ' Only a message with no token starts a session. One that already carries a name is
            ' refused so that another handler can take it.
            If messageNameValue.Name.Equals(Header.Empty) Then
                Dim clientToken As Header = Nothing
                ' Loops until the counter yields a token that is neither empty nor already active.
                Do
                    clientToken = GetUniqueNotConnectedToken()
                Loop While _activeTokens.ContainsKey(clientToken) Or clientToken.IsEmpty

                Dim protectionsOb As New Session(clientToken, _logger)
                ' The session answers the first message before it is stored, so if HandleMessage
                ' throws, no token is left behind in the dictionary.
                Dim response As String = protectionsOb.HandleMessage(messageNameValue.Tail, AddressOf _networkRentals.GetCachedProduct, postResponseHandler)
                _activeTokens.Add(clientToken, protectionsOb)
                Dim newResponse As New ResponseMessage(response, state)
                Try
                    GetLogger().Log(Level.Audit, Target.Local, 0, Nothing, String.Format("Wrote this response '{0}|{1}|{2}'", newResponse.OuterType, newResponse.Flags(0), newResponse.Data), String.Empty, String.Empty, String.Empty)
                Catch ex As Exception 'Be resilient, in the event this fails, be silent, sorry charlie, give em' the pass
                End Try
                Return newResponse
            Else
                resultEx = New System.Exception(String.Format("The provided name is not intended for this handler: {0}. Consider using a different handler.", messageNameValue.Name.ToString()))
                Return Nothing
            End If
        Catch ex As System.Exception
            resultEx = New System.Exception("Exception thrown in the process.", ex)
            Return Nothing
        End Try
    End Function

    Public Function CloseSession(inputMessage As String, state As TuTNet.State, ByRef postResponseHandler As TuTNet.Contracts.BaseProtocolStream, ByRef resultEx As System.Exception) As ResponseBase
        Try
            Dim nvClientToken As New RequestParser(inputMessage)
            ' When the token is missing, the lookup sets resultEx and the method returns Nothing
            ' with that error.
            Dim msgProtections As Session = TryGetNotConnectedToken(nvClientToken, resultEx)

            'The client token has already been used and found in the list, return the value
            If msgProtections IsNot Nothing Then
                Dim requestedProductString As String = msgProtections.PopAvailableProduct(nvClientToken.Tail)
                ' Removing the token ends the session, so a second close with the same token fails
                ' the lookup.
                If _activeTokens.Remove(nvClientToken.Name) Then
                    Return New ResponseMessage(requestedProductString, state)
                Else
                    resultEx = New System.Exception(StringTable.Get(1223413497))
                    Return Nothing
                End If
            End If

            Return Nothing
        Catch ex As System.Exception
            resultEx = New System.Exception("Exception thrown in the process.", ex)
            Return Nothing
        End Try
    End Function

    Friend Function ProcessRequest(inputMessage As String, state As TuTNet.State, ByRef resultEx As System.Exception) As ResponseBase
        Try
            Dim nv As New RequestParser(inputMessage)
            Dim msgProtections As Session = TryGetNotConnectedToken(nv, resultEx)
            If msgProtections IsNot Nothing Then
                ' The session receives both lookups so that it can resolve other tokens and cached
                ' products itself. A Nothing result means no response, with any error left in
                ' resultEx by the session.
                Dim sessionResult As String = msgProtections.GetResult(New Session.TokenLookup(AddressOf TryGetNotConnectedToken), New Session.ProductLookup(AddressOf _networkRentals.GetCachedProduct), nv.Tail, resultEx)
                If sessionResult IsNot Nothing Then
                    Return New ResponseMessage(sessionResult, state)
                Else
                    Return Nothing
                End If
            End If
            Return Nothing
        Catch ex As System.Exception
            resultEx = New System.Exception(StringTable.Get(1223413403), ex)
            Return Nothing
        End Try
    End Function

    Friend Function IsEmpty() As Boolean
        Return _activeTokens.Count = 0
    End Function
#End Region

    ''' <summary>
    ''' Stores the network and rental dispatcher and reports both to the base as dependencies.
    ''' RegisterHandlers reads _network, so it relies on this having run first.
    ''' </summary>
    Friend Sub Attach(network As LicenseNetwork, rentals As MessageDispatcher)
        _network = network
        _networkRentals = rentals
        SetDependenciesComplete(New ServiceModule() {_network, _networkRentals})
    End Sub

    Protected Overrides Sub OnPrepare()
    End Sub

    Protected Overrides Sub RegisterHandlers()
        _network.RegisterProtocol(_router)
    End Sub

End Class
