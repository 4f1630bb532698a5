''' <summary>
''' Exception that carries only a message, without an inner exception.
''' </summary>
Friend NotInheritable Class LicenseError
    Inherits Exception

    Friend Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
