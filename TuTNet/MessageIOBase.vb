' Shared base for reading and writing messages. It fixes the payload limit and the text encoding
' both sides use, and it provides helpers that close a stream and describe the close as a
' MessageHandlerException for the error paths.
Imports TuTNet.Contracts

Public Class MessageIOBase
    ''' <summary>
    ''' Maximum payload size in bytes, 1,048,576, compared with the announced length before the
    ''' payload is read.
    ''' </summary>
    Public Const MaxMsgLength As Integer = 1024 * 1024
    ''' <summary>
    ''' UTF-16 little-endian, so each payload character takes two bytes, or four for a surrogate
    ''' pair.
    ''' </summary>
    Private Shared _encoding As Text.Encoding = Text.Encoding.Unicode

    Friend Sub New()

    End Sub

    Public Shared ReadOnly Property Encoding As Text.Encoding
        Get
            Return _encoding
        End Get
    End Property

    Friend Function BuildCloseException(ByVal stream As IO.Stream) As MessageHandlerException
        If stream IsNot Nothing Then
            stream.Close()
            Return New MessageHandlerException(My.Resources.Take_down_connection)
        Else
            Return New MessageHandlerException(My.Resources.ProbablyAlready_disposed)
        End If
    End Function

    ''' <summary>
    ''' Discards whatever bytes are waiting, then closes the stream in the Finally block whether or
    ''' not that read succeeded; the returned exception only says whether data was pending. A null
    ''' stream yields the already-disposed message.
    ''' </summary>
    Friend Function BuildReadException(ByVal stream As BaseProtocolStream) As MessageHandlerException
        If stream IsNot Nothing Then
            Dim buffer As Byte() = Nothing
            Try
                Dim reader As New AvailableByteReader(stream)
                If stream.DataAvailable Then
                    buffer = reader.ReadAvailable(0, False)
                    Return New MessageHandlerException(My.Resources.Data_in_stream_before_closed)
                Else
                    Return New MessageHandlerException(My.Resources.No_data_in_stream_before_closed)
                End If
            Catch ex As ByteReaderException
                If buffer IsNot Nothing Then
                    Return New MessageHandlerException(My.Resources.Data_in_stream_before_closed_but_timeout, ex)
                Else
                    Return New MessageHandlerException(My.Resources.Data_in_stream_could_not_be_read, ex)
                End If
            Finally
                If stream IsNot Nothing Then
                    stream.Close()
                End If
            End Try
        End If
        Return New MessageHandlerException(My.Resources.ProbablyAlready_disposed)
    End Function
End Class
