''' <summary>
''' An exception that carries only a message, with no inner exception.
''' </summary>
Friend NotInheritable Class LoadException
    Inherits Exception

    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
