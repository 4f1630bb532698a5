''' <summary>
''' License exception whose source is a fixed string-table entry, with an optional inner exception.
''' </summary>
Friend NotInheritable Class SessionException
    Inherits LicenseException

    Friend Sub New(ByVal message As String)
        MyBase.New(StringTable.Get(1223388187), message)
    End Sub

    Friend Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(StringTable.Get(1223388187), message, inner)
    End Sub
End Class
