Namespace Contracts

    ''' <summary>
    ''' A failure of the base protocol: connecting, listening, accepting or closing.
    ''' </summary>
    <Serializable>
    Public Class BaseProtocolException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class
End Namespace
