''' <summary>
''' Creates blank Item records for the base serializer, passing 0 to its constructor; both
''' per-record write hooks are empty, so cells never change an item.
''' </summary>
Friend NotInheritable Class ItemFactory
    Inherits RecordSerializer2(Of Item)

#Region " Constructors "

    Friend Sub New()

        MyBase.New(0)

    End Sub

#End Region

#Region " Private Functions "

    Protected Overrides Function CreateRecord() As Item

        Return New Item

    End Function

    Protected Overrides Sub WriteHeader(item As Item, cells As Cell())

    End Sub

    Protected Overrides Sub __n9060aab1ce121ed21acba86c(item As Item, cells As Cell())

    End Sub
#End Region

End Class
