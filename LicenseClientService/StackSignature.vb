''' <summary>
''' Reduces a stack trace to an array of frame strings, which FormatFrame builds from each frame's
''' file name, method, native offset and own text. Equals requires identical sequences.
''' CompareFrames walks the shorter array against the longer and returns mismatches, leading matches
''' and trailing matches. Frames are compared top-aligned until the first failure, then
''' bottom-aligned, and the frame at the switch counts only if it fails both ways. For example,
''' longer A,B,X,C,D against shorter A,B,C,D gives 0 mismatches, 2 leading and 1 trailing.
''' </summary>
Friend NotInheritable Class StackSignature
    Implements IEquatable(Of StackSignature)

    Private m_frameNames As String()

    Friend Sub New(ByVal frames As StackFrame())
        Me.m_frameNames = Me.BuildFrameNames(frames)
    End Sub

    Friend Function GetFrameNames() As String()
        Return Me.m_frameNames
    End Function

    Friend Overloads Function Equals(ByVal other As StackSignature) As Boolean Implements IEquatable(Of StackSignature).Equals
        Return other IsNot Nothing AndAlso Me.m_frameNames.SequenceEqual(other.m_frameNames)
    End Function

    Private Function BuildFrameNames(ByVal frames As StackFrame()) As String()
        Return hr.apk(frames, New hr.hs(Of StackFrame)(AddressOf Me.FormatFrame))
    End Function

    Private Function FormatFrame(ByVal frame As StackFrame) As String
        Return String.Format(StringTable.axx(1223373257), frame.GetFileName(), frame.GetMethod().ToString(), frame.GetNativeOffset().ToString(), frame.ToString())
    End Function

    Friend Function ToSignature() As FieldNode
        Return CellConverter.amf(Me.GetFrameNames())
    End Function

    Friend Function CompareFrames(ByVal other As StackSignature) As Tuple(Of Integer, Integer, Integer)
        If Me.m_frameNames.Length > other.m_frameNames.Length Then
            Return Me.CountMatches(Me.m_frameNames, other.m_frameNames)
        Else
            Return Me.CountMatches(other.m_frameNames, Me.m_frameNames)
        End If
    End Function

    'Returns the mismatches, the leading matches and the trailing matches
    Private Function CountMatches(ByVal longer As String(), ByVal shorter As String()) As Tuple(Of Integer, Integer, Integer)
        Dim mismatches As Integer = 0
        Dim leadingMatches As Integer = 0
        Dim trailingMatches As Integer = 0
        Dim isLeading As Boolean = True
        Dim lengthDifference As Integer = longer.Length - shorter.Length

        For index As Integer = 0 To shorter.Length - 1
            Dim longerIndex As Integer
            If isLeading Then
                longerIndex = index
            Else
                longerIndex = index + lengthDifference
            End If

            If Not Me.IsSameFrame(longer, longerIndex, shorter, index) Then
                isLeading = False
                If Not Me.IsSameFrame(longer, index + lengthDifference, shorter, index) Then
                    mismatches += 1
                End If
            ElseIf isLeading Then
                leadingMatches += 1
            Else
                trailingMatches += 1
            End If
        Next

        Return New Tuple(Of Integer, Integer, Integer)(mismatches, leadingMatches, trailingMatches)
    End Function

    Private Function IsSameFrame(ByVal firstNames As String(), ByVal firstIndex As Integer, ByVal secondNames As String(), ByVal secondIndex As Integer) As Boolean
        Return String.Equals(firstNames(firstIndex), secondNames(secondIndex))
    End Function

End Class
