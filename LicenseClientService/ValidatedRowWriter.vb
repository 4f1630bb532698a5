''' <summary>
''' Writes a StackContext into six fixed cells, but first throws when context.bsw() is False, so no
''' cell is filled for such a context. Cells 1, 2 and 4 come from the context's own members, and the
''' rest go through CellConverter.amf.
''' </summary>
Friend NotInheritable Class ValidatedRowWriter
    Inherits RecordWriterBase(Of StackContext)

    Friend Sub New()
        MyBase.New(6)
    End Sub

    Protected Overrides Sub WriteFields(ByVal context As StackContext, ByRef cells As Cell())
        If Not context.bsw() Then
            Throw New Exception(StringTable.axx(1223374833))
        End If
        cells(0) = CellConverter.amf(context.cey())
        cells(1) = context.xd().cfi()
        cells(2) = context.xe().cfi()
        cells(3) = CellConverter.amf(context.GetSource())
        cells(4) = context.GetFrames().ccd()
        cells(5) = CellConverter.amf(context.GetLabel())
    End Sub
End Class
