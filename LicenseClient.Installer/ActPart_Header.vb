''' <summary>
''' Holds the fixed header fields of a license activation as read-only properties, each set once by
''' the constructor, which copies every argument straight into its backing field.
''' ActPart_Header_Private adds a FileHash string and passes the other eleven values up unchanged.
''' The Identity array is kept by reference, so later changes to the caller's array show through
''' Identity. Act_Serializer_Helper writes and reads these fields at tag offsets 0 to 10, with
''' FileHash at 11.
''' </summary>
Friend Class ActPart_Header

  Friend ReadOnly Property Identity As Byte()

  Friend ReadOnly Property LicenseType As IdentityType
  Friend ReadOnly Property LicenseBinding As LicenseBinding

  Friend ReadOnly Property ActivationID As Integer
  Friend ReadOnly Property ActivationGUID As Guid
  Friend ReadOnly Property LicenseID As String
  Friend ReadOnly Property TemplateID As Integer
  Friend ReadOnly Property ProgramID As Integer
  Friend ReadOnly Property UserCount As Integer

  Friend ReadOnly Property ExpirationTime As DateTime
  Friend ReadOnly Property DateCreated As DateTime

  Friend Sub New(
    identity As Byte(),
    licenseType As IdentityType,
    licenseBinding As LicenseBinding,
    activationID As Integer,
    activationGUID As Guid,
    licenseID As String,
    templateID As Integer,
    programID As Integer,
    userCount As Integer,
    expirationTime As DateTime,
    dateCreated As DateTime
  )
    Me._Identity = identity
    Me._LicenseType = licenseType
    Me._LicenseBinding = licenseBinding
    Me._ActivationID = activationID
    Me._ActivationGUID = activationGUID
    Me._LicenseID = licenseID
    Me._TemplateID = templateID
    Me._ProgramID = programID
    Me._UserCount = userCount
    Me._ExpirationTime = expirationTime
    Me._DateCreated = dateCreated
  End Sub

End Class

Friend Class ActPart_Header_Private
  Inherits ActPart_Header

  Friend ReadOnly Property FileHash As String

  Friend Sub New(
    identity As Byte(),
    licenseType As IdentityType,
    licenseBinding As LicenseBinding,
    activationID As Integer,
    activationGUID As Guid,
    licenseID As String,
    templateID As Integer,
    programID As Integer,
    userCount As Integer,
    expirationTime As DateTime,
    dateCreated As DateTime,
    fileHash As String
  )
    ' The base constructor fills all shared fields first, so only FileHash is left to set here.
    MyBase.New(identity, licenseType, licenseBinding, activationID, activationGUID, licenseID, templateID, programID, userCount, expirationTime, dateCreated)
    Me._FileHash = fileHash
  End Sub

End Class
