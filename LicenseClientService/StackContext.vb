''' <summary>
''' Extends al with a label and a StackSignature. One constructor restores both from stored values,
''' with the label read through CellConverter.amg and the frames from a FieldNode. The other
''' captures the current stack with file information, so the signature records the stack at the
''' point of construction, this constructor included. CompareFrames passes straight to
''' StackSignature and returns its mismatches, leading matches and trailing matches.
''' </summary>
Friend NotInheritable Class StackContext
    Inherits al

    Private m_signature As StackSignature
    Private m_label As String

    Friend Sub New(ByVal first As TextEntry,
                   ByVal second As TextEntry,
                   ByVal third As TextEntry,
                   ByVal fourth As TextEntry,
                   ByVal frames As FieldNode,
                   ByVal label As TextEntry)
        MyBase.New(first, second, third, fourth)
        Me.m_label = CellConverter.amg(label)
        Me.m_signature = New StackSignature(frames)
    End Sub

    Friend Sub New(ByVal name As String,
                   ByVal firstHeader As Header,
                   ByVal secondHeader As Header,
                   ByVal text As String,
                   ByVal label As String)
        MyBase.New(name, firstHeader, secondHeader, text)
        Me.m_label = label
        Dim currentTrace As New StackTrace(True)
        Me.m_signature = New StackSignature(currentTrace.GetFrames())
    End Sub

    Friend Function GetFrames() As StackSignature
        Return Me.m_signature
    End Function

    Friend Function GetLabel() As String
        Return Me.m_label
    End Function

    Friend Function CompareFrames(ByVal other As StackContext) As Tuple(Of Integer, Integer, Integer)
        Return Me.m_signature.CompareFrames(other.m_signature)
    End Function

    Friend Sub SetLabel(ByVal label As String)
        Me.m_label = label
    End Sub

    Friend Function GetSource() As String
        Return Me.bys()
    End Function

    Friend Sub SetSource(ByVal source As String)
        Me.xc = source
    End Sub

End Class
