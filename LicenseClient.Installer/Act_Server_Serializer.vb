Friend Class Act_Server_Serializer
  Inherits Serializer(Of Act_Server)

#Region "Reading: From Tags"

  '//=== Führt Umwandlung einer TagList einer *.Act-Datei in ein Aktivierungs-Objekt durch.
  '//=== Transformations-Methode: TagList() -> Aktivierung
  Protected Overrides Function FromTagArray(tags() As TagBase) As Act_Server
    ' Offsets must mirror FillTagArray: sales at 0-1, private header at 2-13, permissions at 15.
    Dim s = Act_Serializer_Helper.FromTagArray_Sales(0, tags)
    Dim c = Act_Serializer_Helper.FromTagArray_Header_Private(2, tags)
    Dim p = Act_Serializer_Helper.FromTagArray_Permissions(15, tags)
    Return New Act_Server(c, s, p)
  End Function

#End Region

#Region "Writing: To Tags"

  '//=== Führt Umwandlung eines Aktivierungs-Objekts in die TagList einer *.Act-Datei durch.
  '//=== Transformations-Methode: Aktivierung -> TagList()
  '//=== (zur Umkehr-Funktion)
  Protected Overrides Sub FillTagArray(item As Act_Server, ByRef tags() As TagBase)
    Act_Serializer_Helper.FillTagArray_Sales(0, item.Sales, tags)
    Act_Serializer_Helper.FillTagArray_Header_Private(2, item.Header, tags)
    Act_Serializer_Helper.FillTagArray_Permission(15, item.Permissions, tags)
  End Sub

#End Region

  Friend Sub New()
    ' 16 tags, so the permission array at index 15 fits.
    MyBase.New(16)
  End Sub

End Class
