''' <summary>
''' Use AggregateException to catch errors inside message processing.
''' </summary>
Public Class MessageHandlerAggregateException
    Inherits AggregateException

    ''' <summary>
    ''' Groups several message processing failures so none of them is lost.
    ''' </summary>
    Public Sub New([message] As String, innerExceptions As IEnumerable(Of Exception))
        MyBase.New(message, innerExceptions)
    End Sub

    Public Sub New([message] As String, ParamArray innerExceptions As Exception())
        MyBase.New(message, innerExceptions)
    End Sub

End Class
