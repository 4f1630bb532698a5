''' <summary>
''' Error type that hands its message straight to ErrorBase.
''' </summary>
Friend NotInheritable Class ExtendedError
    Inherits ErrorBase

    Friend Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
