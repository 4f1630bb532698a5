''' <summary>
''' Carries a Host string and a Port number as plain Friend fields.
''' </summary>
Friend NotInheritable Class ProtocolInfo
    Friend Port As Integer
    Friend Host As String
End Class
