' Runs an accept loop that serves one request per accepted connection: it reads the message
' through the handler, writes the returned response back and disposes the stream. RunServerAsync
' starts the server and runs the loop on a worker task until the shared cancellation source is
' cancelled, then stops the server. StopServer cancels that source and polls _IsActive until the
' run clears it or a timeout passes. Errors during a connection go to the exception callback, and
' the loop continues.
Imports System.Threading
Imports TuTNet.Contracts

Public Class CommunicatorServer
    Inherits CommunicatorBase
    Implements IDisposable

    Private _Cancel As CancellationTokenSource
    Private _IsActive As Boolean = False
    ''' <summary>
    ''' Milliseconds that StopServer waits, checking every 100 ms, before giving up on a clean stop.
    ''' </summary>
    Private _StopTimeoutMS As Integer = 2000
    Private mServer As IBaseProtocolServer
    Private mHandleLog As Communicator_HandleLog
    Private mHandleException As Communicator_HandleException
    Private _Disposed As Boolean

    Public Delegate Sub Communicator_HandleLog(msg As String)
    Public Delegate Sub Communicator_HandleException(ex As Exception)

    ''' <summary>
    ''' Contains the common functionality of the server.
    ''' </summary>
    ''' <remarks>
    ''' -the received request is passed on to the handler, thus CommunicatorServer knows nothing about the type of requests, only about the fact that everything must be handled by a handler(list), 
    ''' </remarks>
    Public Sub New(server As IBaseProtocolServer, HandleLog As Communicator_HandleLog, HandleException As Communicator_HandleException)
        ' A single handled inner type of 0 is passed to the message handler.
        MyBase.New(New Integer(0) {})
        Me.mHandleLog = HandleLog
        Me.mHandleException = HandleException
        Me.mServer = server
        ' Replaced by each run, so a run after StopServer does not start out cancelled.
        _Cancel = New CancellationTokenSource
    End Sub

    Private Sub _HandleLog(ByVal msg As String)
        mHandleLog.Invoke(msg)
    End Sub

    Private Sub _HandleException(ByVal ex As Exception)
        mHandleException.Invoke(ex)
    End Sub

    Public Async Sub RunServerAsync()
        If Not _IsActive Then 'only if not started
            Try
                _Cancel = New CancellationTokenSource
                ' Set before Start, so a second call while running throws instead of starting
                ' another loop.
                _IsActive = True
                Me.mServer.Start()

                _HandleLog("communicator_start")
                ' Returns only once the loop has seen the cancellation.
                Await Task.Run(AddressOf Me.StartInnerLoop)
                ' Nothing when StopServer timed out and dropped the server meanwhile.
                If Me.mServer IsNot Nothing Then Me.mServer.Stop()
                _HandleLog("communicator_stop")
                _IsActive = False
            Catch ex As Exception
                _IsActive = False
                ' After a fault the server is stopped and dropped. A failure while stopping is
                ' reported together with the original fault.
                Try
                    If Me.mServer IsNot Nothing Then Me.mServer.Stop()
                    Me.mServer = Nothing
                Catch ex2 As Exception
                    Throw New CommunicatorAggregateException("Server refused to stop properly after fault, the actual fault and the fault on stopping server.", {ex2, ex})
                End Try
                Throw New CommunicatorException("Server logic stops because of an error.", ex)
            End Try
        Else
            Throw New CommunicatorException("Server couldn't be started, as it was called to start more than once called in a row without calling stop in meantime.")
        End If
    End Sub

    Public Sub StopServer()
        _HandleLog("communicator_stopRequest")
        If _IsActive Then  'only if started
            _HandleLog("communicator_stopRequest_Doing")
            ' Cancelling makes the loop's wait on the accept task throw
            ' OperationCanceledException, which ends the loop.
            _Cancel.Cancel(True)
            ' WaitForStop returns True only on timeout. Normally RunServerAsync clears _IsActive
            ' after it has stopped the server.
            If WaitForStop(Me._StopTimeoutMS, 100, _IsActive) Then
                _HandleLog($"Server shutdown timed out after {Me._StopTimeoutMS}ms.")
                Me.mServer = Nothing
                _IsActive = False
            End If
        Else
            _HandleLog("communicator_stopRequest_frucstrated")
        End If
    End Sub

    ''' <summary>
    ''' Unique logic while server is active and running
    ''' </summary>
    Private Sub StartInnerLoop()
        Dim notCanceled As Boolean = True

        While notCanceled
            ' Accepting runs on its own task so that the wait below can be abandoned on
            ' cancellation.
            Dim accept As Task(Of BaseProtocolStream) = Task.Run(Function() As BaseProtocolStream
                                                                     Return mServer.AcceptClient
                                                                 End Function)

            Try
                ' A cancelled token throws OperationCanceledException. An accept that throws
                ' surfaces here as an exception caught by the general handler, so the loop keeps
                ' running.
                accept.Wait(_Cancel.Token)
                ' Each accepted stream is disposed after its single request and response.
                Using stream As BaseProtocolStream = accept.Result
                    If accept.IsCompleted Then
                        If stream IsNot Nothing Then
                            '1.manage input
                            Dim ex As Exception = Nothing
                            ' Even when an error is reported, the returned response is still
                            ' written back below.
                            Dim response As ResponseBase = Me.ReadMessage(stream, ex)
                            If ex IsNot Nothing Then
                                _HandleException(ex) 'info
                            End If

                            '2.answer back response
                            Try
                                WriteMessage(response, stream)
                            Catch ex2 As Exception
                                'service answer couln't be sent
                                _HandleException(ex2)
                            End Try
                        Else
                            _HandleException(New CommunicatorException("CommunicatorServer.StartInnerLoop: stream is nothing"))
                        End If
                    ElseIf accept.IsCanceled Then
                        notCanceled = False
                    ElseIf accept.IsFaulted Then
                        _HandleException(New CommunicatorException("CommunicatorServer.StartInnerLoop: Task.Run(server.AcceptClient) -> returned not with Canceled or RanToCompletion", accept.Exception))
                    Else
                        _HandleException(New NotImplementedException("CommunicatorServer.StartInnerLoop.accept.wait() result unprocessed."))
                    End If
                End Using
            Catch ex As OperationCanceledException
                notCanceled = False
            Catch ex As Exception
                _HandleException(New Exception("CommunicatorServer.StartInnerLoop: Task.Run(server.AcceptClient) -> returned with unkown exception", ex))
            End Try
        End While
    End Sub

    Protected Overrides Function CreateErrorResponse(message As String) As ErrorResponse
        Return New TuTNet_ServerErrorResponse(message)
    End Function

    ''' <summary>
    ''' Polls stopFlag every checkIntervall ms and returns True once limit is reached. With limit
    ''' 2000 and an interval of 100, that is at most 20 sleeps; if the flag clears after 5 sleeps,
    ''' cnt is 500 and the result is False. The field is passed ByRef, so a change by the finishing
    ''' run is seen here.
    ''' </summary>
    Private Function WaitForStop(limit As Integer, checkIntervall As Integer, ByRef stopFlag As Boolean) As Boolean
        Dim cnt As Integer = 0
        While cnt < limit And stopFlag
            cnt += checkIntervall
            Thread.Sleep(checkIntervall)
        End While

        Return cnt >= limit
    End Function

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me._Disposed Then
            If disposing Then
                ' Stops a running server before releasing the cancellation source it cancels.
                StopServer()
                _Cancel.Dispose()
            End If
        End If
        ' Set even when disposing is False, so later calls do nothing.
        Me._Disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

End Class
