' Byte reader that refuses to read when the stream reports no data waiting, and otherwise reads
' exactly as the base class does.
Imports TuTNet.Contracts

''' <summary>
''' Reads only while data is available on the stream
''' </summary>
Friend NotInheritable Class AvailableByteReader
    Inherits ByteReaderBase

    Public Sub New(stream As BaseProtocolStream)
        MyBase.New(stream)
    End Sub

    Protected Overrides Function ReadBasic(stream As BaseProtocolStream, length As Integer) As Byte()
        Dim ret As Byte()
        ' Checked once before reading; the base loop does not check it again between bytes.
        If stream.DataAvailable Then
            ret = MyBase.ReadBasic(stream, length)
        Else
            Throw New ByteReaderException("No data available to read")
        End If
        Return ret
    End Function

End Class
