''' <summary>
''' Bundles a private header, a sales part and a list of counted (dynamic) call permissions into one
''' record, whose tag form Act_License_Serializer writes and reads. One constructor builds the three
''' parts from raw values, and the other adopts ready parts as given.
''' </summary>
Friend Class Act_License

  Friend ReadOnly Property Header As ActPart_Header_Private
  Friend ReadOnly Property Sales As ActPart_Sales
  Friend ReadOnly Property Permissions As ActPart_Permissions(Of CallPermission_Dynamic)

  ''' <summary>
  ''' Binding comes before type here, the reverse of the header constructor, and the call below
  ''' swaps them back, so positional callers must keep this order.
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
    Permissions As List(Of CallPermission_Dynamic)
  )
    _Header = New ActPart_Header_Private(identity, licenseType, licenseBinding, activationID, activationGUID, licenseID, templateID, programID, userCount, expirationTime, dateCreated, fileHash)
    _Sales = New ActPart_Sales(name, salesData)
    _Permissions = New ActPart_Permissions(Of CallPermission_Dynamic)(Permissions)
  End Sub

  Friend Sub New(
    Header As ActPart_Header_Private,
    Sales As ActPart_Sales,
    Permissions As ActPart_Permissions(Of CallPermission_Dynamic)
  )
    Me._Header = Header
    Me._Sales = Sales
    Me._Permissions = Permissions
  End Sub

End Class
