''' <summary>
''' Maps an mh record to FourPartSerializer.GetPartCount() + 3 cells, the count handed to the base.
''' FourPartSerializer writes bcm() into the array, and the three cells just past the part count
''' hold cda(), ccz().ToBinary() and bcn(), each through CellConverter.amf. Serialize and
''' Deserialize only forward to WriteFields and ReadFields.
''' </summary>
Friend NotInheritable Class KeyRecordSerializer
    Inherits RecordWriterBase(Of mh)

    Private _parts As FourPartSerializer
    Private Shared _cellCount As Integer = FourPartSerializer.GetPartCount() + 3

    Friend Sub New()
        MyBase.New(GetCellCount())
        _parts = New FourPartSerializer()
    End Sub

    Friend Shared Function GetCellCount() As Integer
        Return _cellCount
    End Function

    Friend Function Deserialize(ByVal args As Cell()) As mh
        Return ReadFields(args)
    End Function

    Friend Sub Serialize(ByVal args As mh, ByRef retvals As Cell())
        WriteFields(args, retvals)
    End Sub

    Protected Overrides Sub WriteFields(ByVal args As mh, ByRef retvals As Cell())
        _parts.Serialize(args.bcm(), retvals)
        retvals(FourPartSerializer.GetPartCount() + 0) = CellConverter.amf(args.cda())
        retvals(FourPartSerializer.GetPartCount() + 1) = CellConverter.amf(args.ccz().ToBinary())
        retvals(FourPartSerializer.GetPartCount() + 2) = CellConverter.amf(args.bcn())
    End Sub
End Class
