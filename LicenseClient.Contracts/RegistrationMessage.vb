' Extends the registration data with a user name, and serializes it with one extra tag placed
' after the fields that the registration serializer base handles.
Imports TuTNet

Friend Class RegistrationMessage
	Inherits Registration.Registration

	Friend Property UserName As String

	Friend Sub New()
	End Sub

	''' <summary>
	''' Copies each registration field listed here plus the given user name. reg must not be
	''' Nothing, because Role is read directly before any of the null-conditional reads.
	''' </summary>
	Friend Sub New(ByVal reg As Registration.Registration, ByVal UserName As String)
		Me.Role = reg.Role
		Me.Company = reg?.Company
		Me.Street = reg?.Street
		Me.HouseNumber = reg?.HouseNumber
		Me.CountryShort = reg?.CountryShort
		Me.PostCode = reg?.PostCode
		Me.City = reg?.City
		Me.Salutation = reg?.Salutation
		Me.Titel = reg?.Titel
		Me.FirstName = reg?.FirstName
		Me.FamilyName = reg?.FamilyName
		Me.Industry = reg?.Industry
		Me.AddressContacts = reg?.AddressContacts
		Me.UserName = UserName
	End Sub

End Class

Friend Class RegistrationMessageSerializer
	Inherits Registration.RegistrationSerializer_Base(Of RegistrationMessage)
	Protected Overrides Function CreateInstance() As RegistrationMessage
		Return New RegistrationMessage
	End Function
	Protected Overrides Sub _FromTagArray(ByVal registration As RegistrationMessage, ByVal tags() As TagBase)
		' UserName takes the first index past the base fields, which matches the one extra slot
		' the constructor requests.
		registration.UserName = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, TagCount))
	End Sub
	Protected Overrides Sub _FillTagArray(ByVal item As RegistrationMessage, ByVal tags() As TagBase)
		tags(TagCount) = TagEditor.Generate(item.UserName)
	End Sub
	Friend Sub New()
		MyBase.New(1)
	End Sub
End Class
