' Reads fixed-length chunks from a protocol stream one byte at a time. The public helpers go
' through ReadBytes, which checks the stream, calls the overridable ReadBasic and wraps any read
' failure in ByteReaderException, so derived readers change only ReadBasic. ReadAvailable instead
' drains whatever the stream reports as available.
Imports TuTNet.Contracts

''' <summary>
''' Base class for incremental message reading
''' </summary>
Public MustInherit Class ByteReaderBase
    Private _stream As BaseProtocolStream

    Protected Sub New(stream As BaseProtocolStream)
        _stream = stream
    End Sub

    Friend Function GetStream() As BaseProtocolStream
        Return _stream
    End Function

    ''' <summary>
    ''' Null and unreadable streams throw directly. Only failures inside ReadBasic are wrapped, with
    ''' the inner exception kept, and that includes a derived reader's own ByteReaderException.
    ''' </summary>
    Private Function ReadBytes(ByVal length As Integer) As Byte()
        If GetStream() IsNot Nothing Then
            If GetStream().CanRead Then
                Try
                    Return ReadBasic(GetStream(), length)
                Catch ex As Exception
                    Throw New ByteReaderException("Err-Log#5003", ex)
                End Try
            Else
                Throw New ByteReaderException("Stream can't be read")
            End If
        Else
            Throw New ByteReaderException("Stream shouldn't be null")
        End If
    End Function

    ''' <summary>
    ''' Stops early when Read returns anything other than one byte, so the result may be shorter
    ''' than length. A zero or negative length returns an empty array.
    ''' </summary>
    Protected Overridable Function ReadBasic(stream As BaseProtocolStream, length As Integer) As Byte()
        Dim ret As New List(Of Byte)
        If length > 0 Then
            Dim cnt As Integer = 0

            Do
                Dim bts(0) As Byte
                Dim lengthOut As Integer = stream.Read(bts, 0, 1)
                If lengthOut <> 1 Then
                    Exit Do
                End If

                ret.Add(bts(0))

                cnt += 1
            Loop While cnt < length
        End If
        Return ret.ToArray
    End Function

    Friend Function ReadRequired(ByVal length As Integer) As Byte()
        Dim bts As Byte() = ReadBytes(length)
        ' A short read, such as 3 of 4 bytes, throws here, while TryReadInt32 reports the same
        ' case as False.
        If length > bts.Length Then Throw New ByteReaderException($"Not enough bytes for usefull data; bytes gathered = {bts.Length}, bytes asked = {length}")
        Return bts
    End Function

    Friend Function ReadAvailable(ByVal length As Integer, ByRef lengthExpected As Boolean) As Byte()
        Try
            Dim data As List(Of Byte) = New List(Of Byte)

            If GetStream() IsNot Nothing AndAlso GetStream().CanRead Then
                ' length does not limit reading: with 12 bytes available and length 10, all 12 are
                ' read and lengthExpected becomes False. A null or unreadable stream yields an
                ' empty array.
                Do While GetStream().DataAvailable
                    Dim bts(0) As Byte
                    Dim lengthOut As Integer = GetStream().Read(bts, 0, 1)
                    If lengthOut <> 1 Then
                        Exit Do
                    End If

                    data.Add(bts(0))
                Loop
            End If

            lengthExpected = length = data.Count
            Return data.ToArray

        Catch ex As Exception
            Throw New ByteReaderException("Err-Log#5003", ex)
        End Try
    End Function

    Friend Function TryReadInt32(ByRef ret As Integer) As Boolean
        Dim bytes As Byte() = ReadBytes(4)

        If bytes.Length = 4 Then
            ' The four bytes are interpreted in the platform's byte order.
            ret = BitConverter.ToInt32(bytes, 0)
            Return True
        Else
            Return False
        End If
    End Function

    Friend Function ReadSingleByte() As Byte
        Dim b() As Byte = ReadBytes(1)

        If b.Length = 0 Then Throw New ByteReaderException("Couldn't read the one requested bytes from the given stream.")

        Return b(0)
    End Function

End Class
