''' <summary>
''' Named component group that adds no members of its own beyond the base.
''' </summary>
Friend Class ComponentGroup_StaticKeys
    Inherits ComponentGroup_Base

    Friend Sub New(name As String)
        MyBase.New(name)
    End Sub
End Class
