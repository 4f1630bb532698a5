''' <summary>
''' Writes each ErrorBase as two cells: cell 0 from CellConverter.amf of item.anc(), cell 1 from
''' item.cay() encoded as an array of string dictionaries. The constructor nests a
''' DictionaryAdapter, which uses one StringKeyConverter for both of its arguments, inside a
''' ValueEncoder.
''' </summary>
Friend NotInheritable Class SettingsLoader
    Inherits RecordWriterBase(Of ErrorBase)

    Private m_listConverter As Converter3(Of Dictionary(Of String, String)())
    Private m_dictionaryConverter As Converter3(Of Dictionary(Of String, String))

    Friend Sub New()
        MyBase.New(2)
        Dim keyConverter As New StringKeyConverter()
        Me.m_dictionaryConverter = New DictionaryAdapter(Of String, TextEntry, String, TextEntry)(keyConverter, keyConverter)
        Me.m_listConverter = New ValueEncoder(Of Dictionary(Of String, String))(Me.m_dictionaryConverter)
    End Sub

    Protected Overrides Sub WriteFields(ByVal item As ErrorBase, ByRef cells As Cell())
        cells(0) = CellConverter.amf(item.anc())
        cells(1) = Me.m_listConverter.Encode(item.cay().ToArray())
    End Sub

End Class
