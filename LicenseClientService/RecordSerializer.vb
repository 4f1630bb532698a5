''' <summary>
''' Writes DetailPackets through the base class with a DetailRecordWriter and converts StackContext
''' values to and from text. ParseBlob deserializes after TransformBlob, and FormatBlob transforms
''' after serializing. In both, a LicenseException goes through ErrorMapper.Map, and any other
''' exception is first wrapped in a LicenseException, so every failure leaves through the mapper.
''' </summary>
Friend NotInheritable Class RecordSerializer
    Inherits PacketWriterBase(Of DetailRecordWriter, DetailPacket)

    Private _rowWriter As ValidatedRowWriter

    Friend Sub New(name As String, key As Byte(), stream As IO.Stream, report As Action(Of String))
        MyBase.New(New DetailRecordWriter(), name, key, stream, report)
        _rowWriter = New ValidatedRowWriter()
    End Sub

    Friend Function ParseBlob(text As String) As StackContext
        Try
            Return _rowWriter.Deserialize(TransformBlob(text))
        Catch licenseError As LicenseException
            Throw ErrorMapper.Map(licenseError)
        Catch ex As Exception
            Throw ErrorMapper.Map(New LicenseException(StringTable.GetString(1223371917), ex))
        End Try
    End Function

    Friend Function FormatBlob(context As StackContext) As String
        Try
            Return TransformBlob(_rowWriter.Serialize(context))
        Catch licenseError As LicenseException
            Throw ErrorMapper.Map(licenseError)
        Catch ex As Exception
            Throw ErrorMapper.Map(New LicenseException(StringTable.GetString(1223372660), ex))
        End Try
    End Function

End Class
