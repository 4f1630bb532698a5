''' <summary>
''' Plain holder of a code, size, label and description, with no behavior.
''' </summary>
Friend NotInheritable Class DongleRecord

    Friend Code As Integer
    Friend Size As Integer
    Friend Label As String
    Friend Description As String

End Class
