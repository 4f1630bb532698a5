''' <summary>
''' Holds ThreadValue, an integer value object with several interfaces. Its constructor keeps the
''' starting value and the ID of the thread that created it.
''' </summary>
Friend Module ThreadBound

    Friend NotInheritable Class ThreadValue
        Inherits ThreadLocalBase(Of Integer)
        Implements IAuthSource, IThreadLocal(Of Integer), IRefreshable, IAuthResult

        Private initialValue As Integer
        Private lockOwnerLineNumber As Integer
        Private lockOwnerThreadId As Integer
        Private lockOwnerFrameId As Integer

        Public _result As Integer

        <System.Diagnostics.DebuggerHidden>
        Public Sub New(ByVal value As Integer)
            Me.initialValue = value
            ' Records the constructing thread, which may differ from any thread that reads the
            ' value later.
            Me.lockOwnerThreadId = Threading.Thread.CurrentThread.ManagedThreadId
        End Sub

    End Class

End Module
