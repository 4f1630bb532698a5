' Runs a subclass's Compute on a thread-pool task, limited by GlobalTimeout, and fills the
' caller's result object before invoking the callback. Each report sets one outcome (a value, a
' failure or a timeout) and clears the other two fields.
Imports System.Threading

Friend MustInherit Class AsyncWorkItem(Of T0, T1, T2 As WorkResult(Of T1))
    Inherits WorkItem

    Protected Input As T0
    Protected Output As T2
    Protected Callback As Action(Of T2)

    ''' <summary>
    ''' Starts as None and is replaced in Execute before Compute runs, so Compute can poll it.
    ''' Cancelling only stops work that checks this token.
    ''' </summary>
    Protected Cancellation As CancellationToken = CancellationToken.None

    Protected MustOverride Function Compute(ByVal _input As T0) As T1

    Friend Sub New(ByVal _input As T0, ByVal _output As T2, ByVal _callback As Action(Of T2), ByVal queue As AsyncWorkQueue, ByVal queueId As Integer)
        MyBase.New(queue, queueId)
        Input = _input
        Output = _output
        Callback = _callback
    End Sub

    Friend Overrides Sub Execute()
        Dim workTask As Task(Of T1)
        Dim cancelTokenSource As New CancellationTokenSource()
        Cancellation = cancelTokenSource.Token

        workTask = Task.Run(Of T1)(Function() Compute(Input), Cancellation)
        Try
            If workTask.Wait(GlobalTimeout) Then
                Output.Result = workTask.Result
                Output.Failure = Nothing
                Output.TimedOut = False
                Callback.Invoke(Output)
            Else
                ' Cancels, then waits up to another GlobalTimeout. If the task faults in that
                ' time, Wait throws and the catch below reports the fault instead of a timeout.
                cancelTokenSource.Cancel()
                ' Waiting again on the same task until it finishes
                ' or the exception gets caught
                workTask.Wait(GlobalTimeout)

                Output.Result = Nothing
                Output.Failure = Nothing
                Output.TimedOut = True
                Callback.Invoke(Output)
            End If
        Catch aggregateError As AggregateException
            Dim ex As Exception
            ' Each inner exception is reported separately, so the callback can run more than once
            ' on the same Output object. A cancellation is reported as a timeout.
            For Each ex In aggregateError.InnerExceptions
                If TypeOf ex Is OperationCanceledException Then
                    Output.Result = Nothing
                    Output.Failure = Nothing
                    Output.TimedOut = True
                    Callback.Invoke(Output)
                Else
                    Output.Result = Nothing
                    Output.Failure = ex
                    Output.TimedOut = False
                    Callback.Invoke(Output)
                End If
            Next
        End Try

    End Sub

End Class
