Namespace Contracts

    ''' <summary>
    ''' A stream over one connection of a base protocol. Reads, writes and flushes go to the inner
    ''' stream; a derived class tells whether data is waiting.
    ''' </summary>
    Public MustInherit Class BaseProtocolStream
        Inherits IO.Stream

        Private ReadOnly inner As IO.Stream

        Protected Sub New(inner As IO.Stream)
            Me.inner = inner
        End Sub

        Public MustOverride ReadOnly Property DataAvailable As Boolean

        Public Overrides Sub Close()
            OnClose()
        End Sub

        ''' <summary>
        ''' Closes the inner stream and releases this one.
        ''' </summary>
        Protected Sub OnClose()
            inner.Close()
            MyBase.Close()
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return inner.CanRead
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return inner.CanWrite
            End Get
        End Property

        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property

        Public Overrides Property Position As Long
            Get
                Throw New NotSupportedException()
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides Sub Flush()
            inner.Flush()
        End Sub

        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Return inner.Read(buffer, offset, count)
        End Function

        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            inner.Write(buffer, offset, count)
        End Sub

        Public Overrides Function Seek(offset As Long, origin As IO.SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function

        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
    End Class
End Namespace
