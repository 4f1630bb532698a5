''' <summary>
''' Adds two integer counts, FirstCount and SecondCount, to mi(Of T0, T1), with no logic of its own.
''' </summary>
Friend NotInheritable Class PairState(Of T0, T1)
    Inherits mi(Of T0, T1)

    Friend FirstCount As Integer
    Friend SecondCount As Integer

End Class
