''' <summary>
''' Turns an array into a List, mapping Nothing to an empty list.
''' </summary>
Friend Module Serializer_List

    Friend Function GenList(Of T)(arr() As T) As List(Of T)
        If arr IsNot Nothing Then
            Return New List(Of T)(arr)
        Else
            Return New List(Of T)
        End If
    End Function
End Module
