''' <summary>
''' Raised when a named fingerprint group or a requested component index cannot be found.
''' </summary>
Friend Class FingerprintException
    Inherits Exception
    Friend Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
