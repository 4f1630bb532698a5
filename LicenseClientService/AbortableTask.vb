''' <summary>
''' Task from TaskBase that also carries an abort mode, initially NoAbort.
''' </summary>
Friend Class AbortableTask(Of T0)
    Inherits TaskBase(Of T0)

    Friend AbortMode As AbortOption = AbortOption.NoAbort
End Class
