' Client side of a duplex WCF stream. It opens the service client, starts a stream to obtain its
' id, and sends chunks and text messages through the client. Data and state events pushed back by
' the server are fed into a StreamLayer's receiver. A one-slot semaphore makes incoming data
' callbacks and CloseStream exclusive, so a close request and a received chunk are never handled
' at the same moment. Attach must run before the other members, because the client, stream layer
' and text resolver are only set there.
Imports System.ServiceModel
Imports LicenseClient.Core.ServiceReference1

''' <summary>
''' Callbacks may arrive at the same time on service threads instead of a captured synchronization
''' context, which is why receiving and closing are serialized by the semaphore.
''' </summary>
<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
Friend NotInheritable Class ServerCallbackHandler
    Implements IWcf_ServerCallback
    Implements IStreamSender
    Implements ServiceSession

#Region " Declarations "

    Dim client As Wcf_ServerClient
    ''' <summary>
    ''' Set by a successful StartSession. Callbacks carrying any other id are rejected by
    ''' VerifyStreamId.
    ''' </summary>
    Dim stream_id As Integer
    Dim protocol_stack_WCF As StreamLayer
    Dim text_resolver As TextResolver

    ''' <summary>
    ''' With an initial and maximum count of one, this acts as a mutual-exclusion lock.
    ''' SemaphoreSlim is not reentrant, so a holder must not wait on it again.
    ''' </summary>
    Dim smphr_rcv_response As New System.Threading.SemaphoreSlim(1, 1)

#End Region 'Declarations

    Friend Sub New()
    End Sub

#Region " Callback-handling "

    Friend Function GetClient() As Wcf_ServerClient
        Return client
    End Function

    ''' <summary>
    ''' Throws a plain Exception on mismatch, which stops the callback before any data reaches the
    ''' receiver.
    ''' </summary>
    Private Sub VerifyStreamId(ByVal strid As Integer)
        If strid <> stream_id Then
            Throw New Exception("Wrong Stream ID")
        End If
    End Sub

    Friend Function GetSessionId() As Integer
        Return stream_id
    End Function

    Friend ReadOnly Property OutStream As IO.Stream
        Get
            Return protocol_stack_WCF.GetOutStream
        End Get
    End Property

    Friend Function IsFinal() As Boolean
        Return protocol_stack_WCF.IsFinal
    End Function

    Friend Function Localize(ByVal key As String) As String
        Return text_resolver.Resolve(key)
    End Function

    Friend Function SendMessage(ByVal text As String) As String
        Return client.Message(stream_id, text)
    End Function

    ''' <summary>
    ''' On any state other than OK, the previous stream_id is kept, but the mapped error is still
    ''' returned.
    ''' </summary>
    Friend Function StartSession() As StreamProtocol.StreamError
        Dim response As StartSession_Response = client.StartStream()
        If response.State = IWcf_IOStream_ServerState.OK Then
            stream_id = response.ID
        End If
        Return StateMapper.Map(response.State)
    End Function

    ''' <summary>
    ''' Uses the current stream_id, so StartSession must have succeeded first.
    ''' </summary>
    Friend Function SendChunk(ByVal buffer() As Byte) As StreamProtocol.StreamError
        Return StateMapper.Map(client.ReceiveFromClient(stream_id, buffer))
    End Function

    Friend Function ReceiveFromServer(ByVal strid As Integer, ByVal buffer() As Byte) As IWcf_IOStream_ServerState Implements IWcf_ServerCallback.ReceiveFromServer
        'The callback must wait until the response was sent back to the caller!
        smphr_rcv_response.Wait()
        Dim err As StreamProtocol.StreamError
        Try
            ' If the id check throws, Finally still releases the semaphore and the exception
            ' propagates to the service runtime.
            VerifyStreamId(strid)

            err = protocol_stack_WCF.GetReceiver.Receive(buffer)
        Finally
            smphr_rcv_response.Release()
        End Try

        Return StateMapper.Map(err)
    End Function

    ''' <summary>
    ''' Waits for any ReceiveFromServer call in progress to finish, then holds the lock during the
    ''' close call so that no chunk is processed meanwhile.
    ''' </summary>
    Friend Function CloseStream() As StreamProtocol.StreamError
        smphr_rcv_response.Wait()
        Dim err As IWcf_IOStream_ServerState
        Try
            err = client.CloseStream(stream_id)
        Finally
            smphr_rcv_response.Release()
        End Try

        Return StateMapper.Map(err)
    End Function

    ''' <summary>
    ''' Unlike ReceiveFromServer, this does not take the semaphore, so a state event can reach the
    ''' receiver while a chunk is being processed.
    ''' </summary>
    Friend Sub ReceiveEvent(ByVal strid As Integer, ByVal state As IWcf_IOStream_ServerState) Implements IWcf_ServerCallback.ReceiveEvent
        VerifyStreamId(strid)
        protocol_stack_WCF.GetReceiver.Receive(StateMapper.Map(state))
    End Sub

    Friend Sub DisposeClient()
        Try
            ' When the client or its channel is Nothing, state is Nothing and each comparison
            ' yields Nothing, so Close is skipped. Closed, Closing and Faulted channels are also
            ' left alone, and faulted or aborted exceptions from Close are ignored.
            Dim state = client?.InnerChannel?.State
            If state = CommunicationState.Created _
                OrElse state = CommunicationState.Opened _
                OrElse state = CommunicationState.Opening Then
                client.Close()
            End If
        Catch ex As CommunicationObjectFaultedException
        Catch ex As CommunicationObjectAbortedException
        End Try
    End Sub

#End Region

#Region " Create Client "

    ''' <summary>
    ''' Opens the client before storing it, so if Open fails the handler's fields keep their earlier
    ''' values. The stream layer and text resolver are both given this handler.
    ''' </summary>
    Friend Sub Attach(ByVal pclient As Wcf_ServerClient, ByVal pstream_id As Integer)
        pclient.Open()

        Me.client = pclient

        Me.protocol_stack_WCF = New StreamLayer(Me, pstream_id)
        Me.text_resolver = New TextResolver(Me)
    End Sub

#End Region 'Create Client
End Class
