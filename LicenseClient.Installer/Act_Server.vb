''' <summary>
''' Bundles a private header, a sales part and plain call permissions without counters. It mirrors
''' Act_License except for the permission type, and Act_Server_Serializer handles its tag form. One
''' constructor builds the parts from raw values, and the other adopts ready parts.
''' </summary>
Friend Class Act_Server

  Friend ReadOnly Property Header As ActPart_Header_Private
  Friend ReadOnly Property Sales As ActPart_Sales
  Friend ReadOnly Property Permissions As ActPart_Permissions(Of CallPermission)

  ''' <summary>
  ''' Binding comes before type here, opposite to the header constructor, and the call below swaps
  ''' them, so positional callers must use this order.
  ''' </summary>
  Friend Sub New(
    identity As Byte(),
    licenseBinding As LicenseBinding,
    licenseType As IdentityType,
    activationID As Integer,
    activationGUID As Guid,
    licenseID As String,
    templateID As Integer,
    programID As Integer,
    userCount As Integer,
    expirationTime As DateTime,
    dateCreated As DateTime,
    fileHash As String,
    name As String,
    salesData As String,
    Permissions As List(Of CallPermission)
  )
    _Header = New ActPart_Header_Private(identity, licenseType, licenseBinding, activationID, activationGUID, licenseID, templateID, programID, userCount, expirationTime, dateCreated, fileHash)
    _Sales = New ActPart_Sales(name, salesData)
    _Permissions = New ActPart_Permissions(Of CallPermission)(Permissions)
  End Sub

  Friend Sub New(
    Header As ActPart_Header_Private,
    Sales As ActPart_Sales,
    Permissions As ActPart_Permissions(Of CallPermission)
  )
    Me._Header = Header
    Me._Sales = Sales
    Me._Permissions = Permissions
  End Sub

End Class
