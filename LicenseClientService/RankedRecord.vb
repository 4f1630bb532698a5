''' <summary>
''' Extends mh with an integer rank. The rank is set at construction, either with a copy of an
''' existing mh's four accessor values or with explicit values, and can be changed with SetRank.
''' Ordering still uses the base CompareTo, so the rank plays no part in sorting.
''' </summary>
Friend NotInheritable Class RankedRecord
    Inherits mh
    Implements IComparable(Of RankedRecord)

    Private m_rank As Integer

    Friend Sub New(ByVal source As mh, ByVal rank As Integer)
        MyBase.New(source.bcm(), source.ccz(), source.bcn(), source.cda())
        Me.m_rank = rank
    End Sub

    Friend Sub New(ByVal owner As ba, ByVal timestamp As Date, ByVal first As Integer, ByVal second As Integer, ByVal rank As Integer)
        MyBase.New(owner, timestamp, first, second)
        Me.m_rank = rank
    End Sub

    Friend Function GetRank() As Integer
        Return Me.m_rank
    End Function

    Friend Sub SetRank(ByVal rank As Integer)
        Me.m_rank = rank
    End Sub

    Friend Overloads Function CompareTo(ByVal other As RankedRecord) As Integer Implements IComparable(Of RankedRecord).CompareTo
        Return MyBase.CompareTo(other)
    End Function

End Class
