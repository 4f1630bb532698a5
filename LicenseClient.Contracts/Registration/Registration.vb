' Defines the address record shared by registrations and its contact entries, with value equality
' for both. Option Compare Text makes every string = in Equals a culture-aware, case-insensitive
' comparison, and the hash functions go through TextHash so that strings equal under that rule
' hash alike. Registration.Equals compares its contacts in order through AddressContact.Equals,
' and its hash folds the contact hashes together.
Option Compare Text

Imports System.Runtime.InteropServices

Namespace Registration
	<ComVisible(False)>
	Public Class Registration
		Implements IEquatable(Of Registration)

#Region "Properties"
		Public Enum UserRole As Byte
			User = 0
			Admin = 1
		End Enum

		Public Property Role As UserRole

		Public Property Company As String
		Public Property Street As String
		Public Property HouseNumber As String
		Public Property CountryShort As String
		Public Property PostCode As String
		Public Property City As String
		Public Property Salutation As String
		Public Property Titel As String
		Public Property FirstName As String
		Public Property FamilyName As String
		Public Property Industry As String
		''' <summary>
		''' Holds the contacts in order; the order matters for Equals but not for GetHashCode.
		''' </summary>
		Public Property AddressContacts As List(Of AddressContact)
#End Region

#Region "comparison"


		Public Overloads Function Equals(other As Registration) As Boolean Implements IEquatable(Of Registration).Equals
			If other Is Nothing Then Return False
			' And is not short-circuit, so every field is compared. A Nothing string equals an
			' empty one here. SequenceEqual needs both AddressContacts lists non-Nothing and
			' compares them element by element in order, using AddressContact.Equals.
			Return _
				Role = other.Role And _
				Company = other.Company And _
				Street = other.Street And _
				HouseNumber = other.HouseNumber And _
				CountryShort = other.CountryShort And _
				PostCode = other.PostCode And _
				City = other.City And _
				Salutation = other.Salutation And _
				Titel = other.Titel And _
				FirstName = other.FirstName And _
				FamilyName = other.FamilyName And _
				Industry = other.Industry And _
				AddressContacts.SequenceEqual(other.AddressContacts)
		End Function

		Public Overloads Overrides Function Equals(obj As Object) As Boolean
			If obj Is Nothing Then
				Return False
			End If

			' TryCast yields Nothing for any other type, so comparing with a non-registration
			' returns False.
			Dim e As Registration = TryCast(obj, Registration)

			If e Is Nothing Then
				Return False
			Else
				Return Equals(e)
			End If
		End Function

		''' <summary>
		''' Hashes what Equals compares: the strings as Option Compare Text does and the contacts by
		''' content. AddressContacts must be non-Nothing here, or this throws
		''' NullReferenceException.
		''' </summary>
		Public Overloads Overrides Function GetHashCode() As Integer
			' XOR over the contacts ignores their order and cancels pairs: two identical contacts
			' contribute 0, the same as no contacts, which only makes hashes collide and never
			' splits equal records.
			Return _
				Role.GetHashCode Xor _
				TextHash(Company) Xor _
				TextHash(Street) Xor _
				TextHash(HouseNumber) Xor _
				TextHash(CountryShort) Xor _
				TextHash(PostCode) Xor _
				TextHash(City) Xor _
				TextHash(Salutation) Xor _
				TextHash(Titel) Xor _
				TextHash(FirstName) Xor _
				TextHash(FamilyName) Xor _
				TextHash(Industry) Xor _
				AddressContacts.Aggregate(0, Function(hash, contact) hash Xor contact.GetHashCode)
		End Function

		''' <summary>
		''' Equal for strings that Option Compare Text finds equal: the current culture, ignoring
		''' case, kana type and width, with Nothing as "".
		''' </summary>
		Friend Shared Function TextHash(value As String) As Integer
			Return Globalization.CultureInfo.CurrentCulture.CompareInfo.GetHashCode(If(value, String.Empty), Globalization.CompareOptions.IgnoreCase Or Globalization.CompareOptions.IgnoreKanaType Or Globalization.CompareOptions.IgnoreWidth)
		End Function

#End Region

#Region "Construct"
		Public Sub New()
			' Starts with an empty list so Equals, GetHashCode and the serializer can use
			' AddressContacts without a Nothing check.
			AddressContacts = New List(Of AddressContact)
		End Sub
#End Region
	End Class

	<ComVisible(False)>
	Public Class AddressContact
		Implements IEquatable(Of AddressContact)

#Region "Properties"
		Public Enum ContactType As Byte
			Tel = 0
			Fax = 2
			Mail = 3
			URL = 4
		End Enum

		Public Enum eCaption As Byte 'Caption is not allowed to use as Identifier
			unknown = 0
			Central = 1
			Direct = 2
			[Private] = 3
			Mobile = 4
			Invoice = 5
		End Enum

		Public Property Import As String
		Public Property Type As ContactType
		Public Property Caption As eCaption
#End Region

#Region "comparison"

		Public Overloads Function Equals(other As AddressContact) As Boolean Implements IEquatable(Of AddressContact).Equals
			If other Is Nothing Then Return False
			' Import is compared under Option Compare Text, so case differences do not matter;
			' Type and Caption must match exactly.
			Return _
				Me.Import = other.Import And _
				Me.Type = other.Type And _
				Me.Caption = other.Caption
		End Function

		Public Overloads Overrides Function Equals(obj As Object) As Boolean
			If obj Is Nothing Then
				Return False
			End If

			' TryCast yields Nothing for other types, so comparing with a non-contact returns
			' False.
			Dim e As AddressContact = TryCast(obj, AddressContact)

			If e Is Nothing Then
				Return False
			Else
				Return Equals(e)
			End If
		End Function

		''' <summary>
		''' Import is hashed as Option Compare Text compares it.
		''' </summary>
		Public Overloads Overrides Function GetHashCode() As Integer
			Return _
				Registration.TextHash(Me.Import) + _
				Me.Type.GetHashCode + _
				Me.Caption.GetHashCode
		End Function

#End Region

	End Class


End Namespace
