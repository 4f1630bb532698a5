' Carries an activation ID and a result state on top of the common targeted message fields, and
' encodes them as six tags. A message can be built from decoded tags, as the serializer does when
' reading, or from plain values when composing one. The serializer fixes the tag order:
' acknowledge, sender, target, message, activation ID, result.
Imports TuTNet

Friend Class TargetedCryMsg_ActivationID
	Inherits TargetedCryMsg_Base

	Friend Property ActivationID As Integer
	Friend Property Result As TargetedCryMsg_ActivationID.State


	''' <summary>
	''' Base fields are passed on as tags for the base to decode; only the two added fields are
	''' decoded here.
	''' </summary>
	Friend Sub New(ByVal Acknowledge As TagSimple, ByVal Sender As TagSimple, ByVal Target As TagSimple, ByVal Message As TagSimple, ByVal ActivationID As TagSimple, ByVal Result As TagSimple)
		MyBase.New(Acknowledge, Sender, Target, Message)
		_ActivationID = TagEditor.GetInteger(ActivationID)
		_Result = TagEditor.GetEnum(Of TargetedCryMsg_ActivationID.State)(Result)
	End Sub
	Friend Sub New(ByVal Acknowledge As String, ByVal Sender As ID, ByVal Target As ID, ByVal Message As String, ByVal ActivationID As Integer, ByVal Result As TargetedCryMsg_ActivationID.State)
		MyBase.New(Acknowledge, Sender, Target, Message)
		_ActivationID = ActivationID
		_Result = Result
	End Sub

	''' <summary>
	''' These byte values are what tag 5 carries, so renumbering a member changes what already
	''' encoded messages decode to.
	''' </summary>
	Friend Enum State As Byte
		OK = 0

		NoFittingActivation = 4
		NoFittingActivation_UnknownActID = 5
		NoFittingActivation_FalseProgramm = 6
		NoFittingActivation_Expired = 7

		NotEnoughUserCount = 17

		RegistrationRequired = 32

		LicenseClientError = 255
	End Enum


End Class

Friend Class TargetedCryMsg_ActivationID_Serializer
	Inherits Serializer(Of TargetedCryMsg_ActivationID)

	Protected Overrides Function FromTagArray(ByVal tags() As TuTNet.TagBase) As TargetedCryMsg_ActivationID
		' Argument order must match both the constructor's parameter order and the indexes written
		' by FillTagArray.
		Return New TargetedCryMsg_ActivationID(
			TagEditor.CastTag(Of TagSimple)(tags, 0),
			TagEditor.CastTag(Of TagSimple)(tags, 1),
			TagEditor.CastTag(Of TagSimple)(tags, 2),
			TagEditor.CastTag(Of TagSimple)(tags, 3),
			TagEditor.CastTag(Of TagSimple)(tags, 4),
			TagEditor.CastTag(Of TagSimple)(tags, 5)
			)
	End Function

	Protected Overrides Sub FillTagArray(ByVal item As TargetedCryMsg_ActivationID, ByRef tags() As TuTNet.TagBase)
		' An item whose IsValid is false is refused before any tag is written.
		If Not item.IsValid Then
			Throw New Exception("Msg_Common is not valid.")
		End If

		tags(0) = TagEditor.Generate(item.Acknowledge)
		' Sender and Target produce their own tags rather than going through TagEditor.
		tags(1) = item.Sender.ToTag
		tags(2) = item.Target.ToTag
		tags(3) = TagEditor.Generate(item.Message)
		tags(4) = TagEditor.Generate(item.ActivationID)
		tags(5) = TagEditor.Generate(item.Result)
	End Sub

	Friend Sub New()
		MyBase.New(6)
	End Sub


End Class
