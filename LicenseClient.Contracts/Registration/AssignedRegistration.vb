' Extends the address record with a user name, a change status and an address hash, and serializes
' it. The serializer appends the three extra fields after the thirteen base slots, so each
' serialized record uses sixteen tags.
Imports TuTNet.Contracts

Namespace Registration
	Friend Class AssignedRegistration
		Inherits Registration
		Implements IEquatable(Of AssignedRegistration)

#Region "Properties"

		Friend UserName As String
		Friend State As Status
		Friend AddressHash As String

#End Region

		Friend Enum Status As Byte
			Old = 0
			Modified = 1
			[New] = 2
		End Enum

		''' <summary>
		''' Compares only the inherited fields, so records for different users with the same address
		''' data count as equal here.
		''' </summary>
		Public Function RegistrationEquals(other As Registration) As Boolean
			If other Is Nothing Then Return False
			Return MyBase.Equals(other)
		End Function

		Public Overloads Function Equals(other As AssignedRegistration) As Boolean Implements IEquatable(Of AssignedRegistration).Equals
			If other Is Nothing Then Return False
			' And does not short-circuit, so every part is evaluated; UserName must be non-Nothing
			' on both sides or ToLower throws. AddressHash takes no part in the comparison.
			Return MyBase.Equals(other) And _
				Me.UserName.ToLower = other.UserName.ToLower And _
				Me.State = other.State
		End Function

		Public Overloads Overrides Function Equals(obj As Object) As Boolean
			If obj Is Nothing Then
				Return False
			End If
			Dim e As AssignedRegistration = TryCast(obj, AssignedRegistration)

			If e Is Nothing Then
				Return False
			Else
				Return Equals(e)
			End If
		End Function

		Public Overloads Overrides Function GetHashCode() As Integer
			' Hashes the same parts Equals compares, with the user name lowered just as Equals
			' lowers it, so equal records hash alike.
			Return _
				MyBase.GetHashCode Xor _
				Me.UserName.ToLower.GetHashCode Xor _
				Me.State.GetHashCode
		End Function


		Friend Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		''' State stays Old (the default 0) and AddressHash stays Nothing. AddressContacts takes the
		''' same List instance as reg, so later edits to either record's list show in both.
		''' </summary>
		Friend Sub New(reg As Registration, UserName As String)
			MyBase.New()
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

	Friend Class AssignedRegistrationSerializer
		Inherits RegistrationSerializer_Base(Of AssignedRegistration)

		Protected Overrides Function CreateInstance() As AssignedRegistration
			Return New AssignedRegistration
		End Function

		Protected Overrides Sub _FromTagArray(registration As AssignedRegistration, tags() As TagBase)
			' With TagCount 13 the extra fields sit in tags 13, 14 and 15, right after the base
			' slots.
			registration.UserName = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, TagCount + 0))
			registration.State = TagEditor.GetEnum(Of AssignedRegistration.Status)(TagEditor.CastTag(Of TagSimple)(tags, TagCount + 1))
			registration.AddressHash = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, TagCount + 2))
		End Sub

		Protected Overrides Sub _FillTagArray(item As AssignedRegistration, tags() As TagBase)

			tags(TagCount + 0) = TagEditor.Generate(item.UserName)
			' Stored as its Byte value; GetEnum turns it back into the Status when reading.
			tags(TagCount + 1) = TagEditor.Generate(CType(item.State, Byte))
			tags(TagCount + 2) = TagEditor.Generate(item.AddressHash)
		End Sub

		Friend Sub New()
			MyBase.New(3)
		End Sub
	End Class
End Namespace 'LicenseClient.Contracts.Registration
