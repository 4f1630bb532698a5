''' <summary>
''' Lets a caller run any function as an asynchronous work item without writing a subclass. Compute
''' forwards the input to the stored delegate, or yields Nothing (the default of T1, for example 0
''' for Integer) when no delegate was given.
''' </summary>
Friend NotInheritable Class DelegatingWorkItem(Of T0, T1, T2 As WorkResult(Of T1))
    Inherits AsyncWorkItem(Of T0, T1, T2)

    Protected Computer As Func(Of T0, T1)

    Friend Sub New(ByVal _computer As Func(Of T0, T1), ByVal _input As T0, ByVal _output As T2, ByVal _callback As Action(Of T2), ByVal queue As AsyncWorkQueue, ByVal queueId As Integer)
        MyBase.New(_input, _output, _callback, queue, queueId)
        Computer = _computer
    End Sub

    Protected Overrides Function Compute(ByVal _input As T0) As T1
        Dim result As T1
        If Computer IsNot Nothing Then
            result = Computer.Invoke(_input)
        Else
            result = Nothing
        End If
        Return result
    End Function

End Class
