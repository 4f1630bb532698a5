''' <summary>
''' Serialization failure that carries the raw text of the tag being read, alongside the message and
''' an optional inner exception, so callers can log what failed.
''' </summary>
Friend Class SerializerException
    Inherits Runtime.Serialization.SerializationException

    Private _RawData As String
    Friend ReadOnly Property RawData As String
        Get
            Return _RawData
        End Get
    End Property

    Friend Sub New(message As String, rawData As String)
        MyBase.new(message)
        _RawData = rawData
    End Sub
    Friend Sub New(message As String, rawData As String, innerException As Exception)
        MyBase.New(message, innerException)
        _RawData = rawData
    End Sub
End Class
