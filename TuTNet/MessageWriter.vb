' Serializes a message into one byte array and writes it to a stream in a single Write followed by
' Flush, wrapping failures in MessageHandlerException.
Imports TuTNet.Contracts

Public Class MessageWriter
    Inherits MessageIOBase

    Friend Sub New()

    End Sub

    ''' <summary>
    ''' Conversion runs before the stream checks; an error from Write or Flush is rethrown as
    ''' MessageHandlerException with the original as its inner exception.
    ''' </summary>
    Friend Sub Write(ByVal message As MessageObject, ByVal stream As IO.Stream)
        Dim b As Byte() = ConvertMessageToBytes(message)
        If stream IsNot Nothing Then
            If stream.CanWrite Then
                Try
                    stream.Write(b, 0, b.Count)
                    stream.Flush()
                Catch ex As Exception
                    Throw New MessageHandlerException(My.Resources.Exception_During_DataWrite, ex)
                End Try
            Else
                Throw New MessageHandlerException(My.Resources.Stream_Not_WriteAble)
            End If
        Else
            Throw New MessageHandlerException(My.Resources.MessageWriter_Stream_Not_Set)
        End If
    End Sub

    ''' <summary>
    ''' Layout: outer type, inner type, flag bytes, a four-byte payload length from BitConverter in
    ''' machine byte order, then the UTF-16 payload. Example: data Hi with one flag byte gives 2 + 1
    ''' + 4 + 4 = 11 bytes, with the length field holding 4.
    ''' </summary>
    Private Function ConvertMessageToBytes(ByVal message As MessageObject) As Byte()
        Dim data As String = message.Data
        Dim nrOfFlagBytes As Integer = 0
        Dim bytesPayLoad As Byte() = Encoding.GetBytes(data)
        Dim bytesSize As Byte() = BitConverter.GetBytes(bytesPayLoad.Count)

        Dim totalMsg As Byte()
        If Not message.Flags Is Nothing Then
            nrOfFlagBytes = message.Flags.Count
            ' Visual Basic array bounds are upper indices, hence the -1.
            totalMsg = New Byte(2 + nrOfFlagBytes + bytesSize.Count + bytesPayLoad.Count - 1) {}
            Array.Copy(message.Flags, 0, totalMsg, 2, nrOfFlagBytes)
        Else
            totalMsg = New Byte(2 + bytesSize.Count + bytesPayLoad.Count - 1) {}
        End If
        totalMsg(0) = message.OuterType
        totalMsg(1) = message.InnerType
        Array.Copy(bytesSize, 0, totalMsg, 2 + nrOfFlagBytes, bytesSize.Count)
        Array.Copy(bytesPayLoad, 0, totalMsg, 2 + nrOfFlagBytes + bytesSize.Count, bytesPayLoad.Count)

        Return totalMsg
    End Function
End Class
