''' <summary>
''' Maps an Act_License to and from a flat array of 15 tags by handing each part to
''' Act_Serializer_Helper at a fixed start index. Sales take slots 0–1, the private header takes
''' 2–13, and all dynamic permissions share one complex tag at 14. Reading and writing must use the
''' same offsets, or fields would land in the wrong slots.
''' </summary>
Friend Class Act_License_Serializer
  Inherits Serializer(Of Act_License)

#Region "Reading: From Tags"

  Protected Overrides Function FromTagArray(tags() As TagBase) As Act_License
    Dim s = Act_Serializer_Helper.FromTagArray_Sales(0, tags)
    Dim c = Act_Serializer_Helper.FromTagArray_Header_Private(2, tags)
    Dim p = Act_Serializer_Helper.FromTagArray_Permissions_Dynamic(14, tags)
    Return New Act_License(c, s, p)
  End Function

#End Region

#Region "Writing: To Tags"

  '//=== Führt Umwandlung eines Aktivierungs-Objekts in die TagList einer *.Act-Datei durch.
  '//=== Transformations-Methode: Aktivierung -> TagList()
  '//=== (zur Umkehr-Funktion)
  Protected Overrides Sub FillTagArray(item As Act_License, ByRef tags() As TagBase)
    Act_Serializer_Helper.FillTagArray_Sales(0, item.Sales, tags)
    Act_Serializer_Helper.FillTagArray_Header_Private(2, item.Header, tags)
    Act_Serializer_Helper.FillTagArray_Permission_Dynamic(14, item.Permissions, tags)
  End Sub

#End Region

  Friend Sub New()
    MyBase.New(15)
  End Sub

End Class
