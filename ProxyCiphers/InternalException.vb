''' <summary>
''' Sealed Exception subclass that carries nothing beyond a message string.
''' </summary>
Friend NotInheritable Class InternalException
    Inherits Exception

    Friend Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
