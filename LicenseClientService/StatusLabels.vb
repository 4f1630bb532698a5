''' <summary>
''' Returns two fixed strings, each looked up in StringTable by its own constant key.
''' </summary>
Friend Module StatusLabels

#Region " Private Functions "

    Friend Function PrimaryLabel() As String

        Return StringTable.axx(1223380328)

    End Function

    Friend Function SecondaryLabel() As String

        Return StringTable.axx(1223380323)

    End Function

#End Region

End Module
