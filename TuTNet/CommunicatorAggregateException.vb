''' <summary>
''' Use AggregateException to catch errors inside communication processes.
''' </summary>
''' <remarks>
''' This is mainly for library's internal exceptions, to give as much as possible error info to developer.
''' </remarks>
Public Class CommunicatorAggregateException
    Inherits AggregateException

    ''' <summary>
    ''' Callers pass the actual failure together with the close exception, so both stay visible in
    ''' InnerExceptions.
    ''' </summary>
    Public Sub New(message As String, innerExceptions As IEnumerable(Of Exception))
        MyBase.New(message, innerExceptions)
    End Sub

End Class
