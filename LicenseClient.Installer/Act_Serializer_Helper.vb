''' <summary>
''' Converts each activation part to and from tags at a start index chosen by the caller, so the
''' same part layout can sit inside different parents. Each simple field takes one TagSimple. A
''' permission list takes one TagComplex, built by Serializer_Array with the matching element
''' serializer. Each From method reads exactly the slots its Fill counterpart writes, so offsets in
''' both regions must change together.
''' </summary>
Friend Module Act_Serializer_Helper

#Region "Construction: From Tags"

  Friend Function FromTagArray_Sales(startIndex As Integer, tags() As TagBase) As ActPart_Sales
    Dim name = GetString(CastTag(Of TagSimple)(tags, startIndex + 0))
    Dim data = GetString(CastTag(Of TagSimple)(tags, startIndex + 1))
    Return New ActPart_Sales(name, data)
  End Function

  ''' <summary>
  ''' The header spans eleven slots, startIndex to startIndex + 10, in the same order
  ''' FillTagArray_Header writes them.
  ''' </summary>
  Friend Function FromTagArray_Header(startIndex As Integer, tags() As TagBase) As ActPart_Header
    Dim tmpIdentity = GetBytes(CastTag(Of TagSimple)(tags, startIndex + 0))
    ' Enums are stored as the Integer that FillTagArray_Header produced from a Byte cast.
    Dim tmpLicenseType = GetEnum(Of IdentityType)(CastTag(Of TagSimple)(tags, startIndex + 1))
    Dim tmpLicenseBinding = GetEnum(Of LicenseBinding)(CastTag(Of TagSimple)(tags, startIndex + 2))

    Dim tmpActivationID = GetInteger(CastTag(Of TagSimple)(tags, startIndex + 3))
    ' The Guid constructor needs exactly 16 bytes, as Guid.ToByteArray produced on writing; any
    ' other length throws ArgumentException.
    Dim tmpActivationGuid = New Guid(GetBytes(CastTag(Of TagSimple)(tags, startIndex + 4)))
    Dim tmpLicenseID = GetString(CastTag(Of TagSimple)(tags, startIndex + 5))
    Dim tmpTemplateID = GetInteger(CastTag(Of TagSimple)(tags, startIndex + 6))
    Dim tmpProgramID = GetInteger(CastTag(Of TagSimple)(tags, startIndex + 7))
    Dim tmpUserCount = GetInteger(CastTag(Of TagSimple)(tags, startIndex + 8))

    ' Times are stored as the Long from DateTime.ToBinary, so FromBinary restores both the ticks
    ' and the Kind.
    Dim tmpExpirationTime = DateTime.FromBinary(GetLong(CastTag(Of TagSimple)(tags, startIndex + 9)))
    Dim tmpDateCreated = DateTime.FromBinary(GetLong(CastTag(Of TagSimple)(tags, startIndex + 10)))
    Return New ActPart_Header(tmpIdentity, tmpLicenseType, tmpLicenseBinding, tmpActivationID, tmpActivationGuid, tmpLicenseID, tmpTemplateID, tmpProgramID, tmpUserCount, tmpExpirationTime, tmpDateCreated)
  End Function

  ''' <summary>
  ''' Reads the eleven shared slots through FromTagArray_Header, then the hash at startIndex + 11,
  ''' and rebuilds a private header from both, so a private header spans twelve slots.
  ''' </summary>
  Friend Function FromTagArray_Header_Private(startIndex As Integer, tags() As TagBase) As ActPart_Header_Private
    Dim h As ActPart_Header = FromTagArray_Header(startIndex, tags)
    Dim tmpFileHash = GetString(CastTag(Of TagSimple)(tags, startIndex + 11))
    Return New ActPart_Header_Private(h.Identity, h.LicenseType, h.LicenseBinding, h.ActivationID, h.ActivationGUID, h.LicenseID, h.TemplateID, h.ProgramID, h.UserCount, h.ExpirationTime, h.DateCreated, tmpFileHash)
  End Function

  ''' <summary>
  ''' The whole list lives in one complex tag at startIndex; Serializer_Array turns it into an
  ''' array, and GenList hands that over as the List for the permissions part.
  ''' </summary>
  Friend Function FromTagArray_Permissions(startIndex As Integer, tags() As TagBase) As ActPart_Permissions(Of CallPermission)
    Dim ps = New Serializer_Array(Of CallPermission)(New CallPermission_Serializer)
    Dim cp = Serializer_List.GenList(ps.FromTag(CastTag(Of TagComplex)(tags, startIndex + 0)))
    Return New ActPart_Permissions(Of CallPermission)(cp)
  End Function

  ''' <summary>
  ''' Same as FromTagArray_Permissions, but its element serializer also reads each Counter.
  ''' </summary>
  Friend Function FromTagArray_Permissions_Dynamic(startIndex As Integer, tags() As TagBase) As ActPart_Permissions(Of CallPermission_Dynamic)
    Dim ps = New Serializer_Array(Of CallPermission_Dynamic)(New CallPermission_Dynamic_Serializer)
    Dim cp = Serializer_List.GenList(ps.FromTag(CastTag(Of TagComplex)(tags, startIndex + 0)))
    Return New ActPart_Permissions(Of CallPermission_Dynamic)(cp)
  End Function

#End Region

#Region "Writing: To Tags"

  Friend Sub FillTagArray_Sales(startIndex As Integer, item As ActPart_Sales, ByRef tags() As TagBase)
    tags(startIndex + 0) = Generate(item.Name)
    tags(startIndex + 1) = Generate(item.Data)
  End Sub

  ''' <summary>
  ''' Slots are assigned by index, not appended, so the tags array must already reach startIndex +
  ''' 10.
  ''' </summary>
  Friend Sub FillTagArray_Header(startIndex As Integer, item As ActPart_Header, ByRef tags() As TagBase)
    tags(startIndex + 0) = Generate(item.Identity)
    ' CByte throws OverflowException for enum values outside 0 to 255, so both enums must stay
    ' within byte range to be written.
    tags(startIndex + 1) = Generate(CInt(CByte(item.LicenseType)))
    tags(startIndex + 2) = Generate(CInt(CByte(item.LicenseBinding)))

    tags(startIndex + 3) = Generate(item.ActivationID)
    ' Always 16 bytes, which New Guid in FromTagArray_Header needs when reading back.
    tags(startIndex + 4) = Generate(item.ActivationGUID.ToByteArray)
    tags(startIndex + 5) = Generate(item.LicenseID)
    tags(startIndex + 6) = Generate(item.TemplateID)
    tags(startIndex + 7) = Generate(item.ProgramID)
    tags(startIndex + 8) = Generate(item.UserCount)

    ' ToBinary keeps the DateTime Kind along with the ticks, which FromBinary relies on when
    ' reading.
    tags(startIndex + 9) = Generate(item.ExpirationTime.ToBinary)
    tags(startIndex + 10) = Generate(item.DateCreated.ToBinary)
  End Sub

  ''' <summary>
  ''' Writes the shared header first so its eleven slots are in place, then the hash in the twelfth.
  ''' </summary>
  Friend Sub FillTagArray_Header_Private(startIndex As Integer, item As ActPart_Header_Private, ByRef tags() As TagBase)
    FillTagArray_Header(startIndex, item, tags)
    tags(startIndex + 11) = Generate(item.FileHash)
  End Sub

  ''' <summary>
  ''' ToArray takes a snapshot of the list, and the array serializer packs it into the single
  ''' complex tag at startIndex.
  ''' </summary>
  Friend Sub FillTagArray_Permission(startIndex As Integer, item As ActPart_Permissions(Of CallPermission), ByRef tags() As TagBase)
    Dim ps = New Serializer_Array(Of CallPermission)(New CallPermission_Serializer)
    tags(startIndex + 0) = ps.ToTag(item.Permissions.ToArray)
  End Sub

  Friend Sub FillTagArray_Permission_Dynamic(startIndex As Integer, item As ActPart_Permissions(Of CallPermission_Dynamic), ByRef tags() As TagBase)
    Dim ps = New Serializer_Array(Of CallPermission_Dynamic)(New CallPermission_Dynamic_Serializer)
    tags(startIndex + 0) = ps.ToTag(item.Permissions.ToArray)
  End Sub

#End Region

End Module
