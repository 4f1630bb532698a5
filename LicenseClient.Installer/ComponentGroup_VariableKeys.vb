''' <summary>
''' Component group that also holds a key list. The list is stored by reference, so later changes
''' made by the caller show through KeyList.
''' </summary>
Friend Class ComponentGroup_VariableKeys
    Inherits ComponentGroup_Base

    Friend ReadOnly Property KeyList As IReadOnlyList(Of String)
        Get
            Return _KeyList
        End Get
    End Property
    Private _KeyList As List(Of String)

    Friend Sub New(name As String, keys As List(Of String))
        MyBase.New(name)
        _KeyList = keys
    End Sub
End Class
