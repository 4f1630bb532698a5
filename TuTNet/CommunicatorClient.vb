' Sends one request per connection and reads its response. Each call opens a connection from the
' client, writes the request, optionally lets a callback use the stream, and then reads the
' response. The connection is always closed at the end. Failures after the connection opens are
' wrapped in CommunicatorAggregateException, together with the exception the message handler
' builds for that stream.
Imports TuTNet.Contracts

Public Class CommunicatorClient
    Inherits CommunicatorBase
    Private mClient As IBaseProtocolClient

    Public Sub New(client As IBaseProtocolClient)
        ' Inner types 1 and 255 are passed to the message handler as the handled types; 255 is the
        ' error response type.
        MyBase.New(New Integer() {1, 255})
        Me.mClient = client
    End Sub

    '''<summary>
    ''' Sends request
    ''' Uses the stream with the streamcallback afterwards(optional)
    ''' Reads the response
    '''</summary>
    Public Sub SendRequest(request As Request, streamUse As StreamCallback)
        Me._SendRequest(request, streamUse)

    End Sub

    ''' <summary>
    ''' Actually sends request down the lane
    ''' </summary>
    Private Sub _SendRequest(request As Request, streamUse As StreamCallback)
        Try
            Dim stream As BaseProtocolStream = Nothing
            Try
                stream = mClient.CreateBaseConnection
            Catch ex As Exception
                Throw New CommunicatorException("Server couldn't be accessed", ex)
            End Try

            'w request
            Try
                Me.WriteMessage(request, stream)
            Catch ex As Exception
                Dim handlerEx As MessageHandlerException = Me._MessageHandlerGeneral.BuildCloseException(stream)
                Throw New CommunicatorAggregateException("Request couldn't be written", New Exception() {handlerEx, ex})
            End Try

            'w stream use
            If streamUse IsNot Nothing Then
                Try
                    ' The stream is passed ByRef, so if the callback assigns a different stream,
                    ' the response is read from that one.
                    streamUse.Invoke(stream)
                Catch ex As Exception
                    Dim handlerEx As MessageHandlerException = Me._MessageHandlerGeneral.BuildCloseException(stream)
                    Throw New CommunicatorAggregateException("Error using stream after writing request", New Exception() {handlerEx, ex})
                End Try
            End If

            'r response
            Try
                Dim ex As Exception = Nothing
                ' The returned response is not used; only the reported error decides whether the
                ' call succeeded.
                Me.ReadMessage(stream, ex)
                If ex IsNot Nothing Then
                    Dim handlerEx As MessageHandlerException = Me._MessageHandlerGeneral.BuildCloseException(stream)
                    Throw New CommunicatorAggregateException("Error reading response", New Exception() {handlerEx, ex})
                End If
            Catch ex As CommunicatorAggregateException
                ' Rethrown so that the exception built above is not wrapped a second time by the
                ' handler below.
                Throw
            Catch ex As Exception
                Dim handlerEx As MessageHandlerException = Me._MessageHandlerGeneral.BuildCloseException(stream)
                Throw New CommunicatorAggregateException("Response couldn't be read", New Exception() {handlerEx, ex})
            End Try
        Finally
            ' Runs even when opening the connection failed.
            Me.mClient.CloseBaseConnection()
        End Try
    End Sub

    Protected Overrides Function CreateErrorResponse(message As String) As ErrorResponse
        Return New TuTNet_ClientErrorResponse(message)
    End Function

End Class
