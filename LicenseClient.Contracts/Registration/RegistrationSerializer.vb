' Converts registrations and their contacts to and from flat tag arrays.
' RegistrationSerializer_Base writes the thirteen shared fields to fixed slots and then hands the
' same array to a subclass hook that uses the slots from TagCount on; each concrete serializer
' supplies a blank instance and its extra field count. Contacts are nested as one complex tag
' built by an array serializer over AddressContactSerializer.
Imports System.Text

Namespace Registration
	Friend Class AddressContactSerializer
		Inherits Serializer(Of AddressContact)

		Protected Overrides Function FromTagArray(tags() As TagBase) As AddressContact
			Dim import As String = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 0))
			' Enums are written as their Byte values and turned back by GetEnum; the slot order 0
			' Import, 1 Type, 2 Caption must match FillTagArray.
			Dim type As AddressContact.ContactType = TagEditor.GetEnum(Of AddressContact.ContactType)(TagEditor.CastTag(Of TagSimple)(tags, 1))
			Dim caption As AddressContact.eCaption = TagEditor.GetEnum(Of AddressContact.eCaption)(TagEditor.CastTag(Of TagSimple)(tags, 2))

			Return New AddressContact() With {.Import = import, .Type = type, .Caption = caption}
		End Function

		Protected Overrides Sub FillTagArray(item As AddressContact, ByRef tags() As TagBase)
			tags(0) = TagEditor.Generate(item.Import)
			tags(1) = TagEditor.Generate(CType(item.Type, Byte))
			tags(2) = TagEditor.Generate(CType(item.Caption, Byte))
		End Sub

		Friend Sub New()
			MyBase.New(3)
		End Sub
	End Class


	Friend Class RegistrationSerializer
		Inherits RegistrationSerializer_Base(Of Registration)

		Protected Overrides Function CreateInstance() As Registration
			Return New Registration
		End Function

		''' <summary>
		''' Plain registrations have no extra fields, so both hooks do nothing and the array holds
		''' only the base slots.
		''' </summary>
		Protected Overrides Sub _FromTagArray(registration As Registration, tags() As TagBase)

		End Sub

		Protected Overrides Sub _FillTagArray(item As Registration, tags() As TagBase)

		End Sub

		Friend Sub New()
			MyBase.New(0)
		End Sub
	End Class

	Friend MustInherit Class RegistrationSerializer_Base(Of R As Registration)
		Inherits Serializer(Of R)

		''' <summary>
		''' One array serializer per instance, used to nest the whole contact list as a single
		''' complex tag in slot 12.
		''' </summary>
		Private _AddressContactSerializer As New Serializer_Array(Of AddressContact)(New AddressContactSerializer)

		Protected MustOverride Function CreateInstance() As R
		Protected MustOverride Sub _FromTagArray(registration As R, ByVal tags() As TagBase)
		Protected MustOverride Sub _FillTagArray(item As R, ByVal tags() As TagBase)

		''' <summary>
		''' First slot free for subclass fields, since the base fills slots 0 to 12; subclasses
		''' index their fields as TagCount + n.
		''' </summary>
		Protected Shared TagCount As Int32 = 13

		Protected Overrides Function FromTagArray(tags() As TagBase) As R

			' The instance comes from the subclass so the result has the concrete type; the base
			' fields are set first, then _FromTagArray reads the extra slots from the same array.
			Dim o As R = CreateInstance()
			o.Company = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 0))
			o.Street = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 1))
			o.HouseNumber = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 2))
			o.CountryShort = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 3))
			o.PostCode = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 4))
			o.City = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 5))
			o.Salutation = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 6))
			o.Titel = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 7))
			o.FirstName = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 8))
			o.FamilyName = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 9))
			o.Industry = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 10))
			o.Role = TagEditor.GetEnum(Of Registration.UserRole)(TagEditor.CastTag(Of TagSimple)(tags, 11))
			o.AddressContacts = Serializer_List.GenList(Of AddressContact)(_AddressContactSerializer.FromTag(TagEditor.CastTag(Of TagComplex)(tags, 12)))

			_FromTagArray(o, tags)
			Return o
		End Function


		Protected Overrides Sub FillTagArray(item As R, ByRef tags() As TagBase)
			tags(0) = TagEditor.Generate(item.Company)
			tags(1) = TagEditor.Generate(item.Street)
			tags(2) = TagEditor.Generate(item.HouseNumber)
			tags(3) = TagEditor.Generate(item.CountryShort)
			tags(4) = TagEditor.Generate(item.PostCode)
			tags(5) = TagEditor.Generate(item.City)
			tags(6) = TagEditor.Generate(item.Salutation)
			tags(7) = TagEditor.Generate(item.Titel)
			tags(8) = TagEditor.Generate(item.FirstName)
			tags(9) = TagEditor.Generate(item.FamilyName)
			tags(10) = TagEditor.Generate(item.Industry)
			tags(11) = TagEditor.Generate(CType(item.Role, Byte))
			' ToArray needs AddressContacts non-Nothing; the Registration constructor sets an
			' empty list.
			tags(12) = _AddressContactSerializer.ToTag(item.AddressContacts.ToArray)

			_FillTagArray(item, tags)
		End Sub


		Protected Sub New(additionalFieldCount As Integer)
			' Array size is the base slots plus the extras, for example 13 + 3 = 16 tags for
			' AssignedRegistration.
			MyBase.New(TagCount + additionalFieldCount)
		End Sub

	End Class

End Namespace
