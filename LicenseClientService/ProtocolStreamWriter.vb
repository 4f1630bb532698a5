''' <summary>
''' Wraps a ProtocolStreamAction. Process invokes the action only when the inherited bdx check
''' passes for the current index (1 after construction), then sets bdm for that index to True in
''' either case. Because the stream is passed ByRef through to the delegate, the action can replace
''' the caller's stream reference.
''' </summary>
Public NotInheritable Class ProtocolStreamWriter(Of T)
    Inherits StreamBase(Of T)

    Protected _currentIndex As Integer
    Private m_Action As ProtocolStreamAction

    Friend Sub New(ByVal name As String, ByVal streamHandler As StreamBase(Of T).kd, ByVal action As ProtocolStreamAction, ByVal firstHandler As StreamDescriptor(Of T).mt, ByVal secondHandler As StreamDescriptor(Of T).mu)
        MyBase.New(name, streamHandler, firstHandler, secondHandler, 4, 0, 2, 3)
        Me.m_Action = action
        Me._currentIndex = 1
    End Sub

    Public Sub Process(ByRef stream As TuTNet.Contracts.BaseProtocolStream)
        If bdx(Me._currentIndex, StringTable.axx(1223371217)) Then
            Me.m_Action.Invoke(stream)
        End If
        bdm(Me._currentIndex) = True
    End Sub

    Public Delegate Sub ProtocolStreamAction(ByRef stream As TuTNet.Contracts.BaseProtocolStream)
End Class
