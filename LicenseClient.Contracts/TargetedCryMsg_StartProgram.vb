' Adds UserName, UserToken and RDPClientName to the start message base, and encodes the result as
' seven tags: acknowledge, three session IDs, then the three strings. Decoding passes the first
' four tags straight to the base constructor. It decodes the strings beforehand, because the
' tag-based constructor takes them as plain strings. Encoding refuses an item whose IsValid is
' false.
Imports TuTNet

Friend Class TargetedCryMsg_StartProgram
	Inherits TargetedCryMsg_StartBase

	''' <summary>
	''' Read-only properties, set only by the constructors, so a message cannot be changed through
	''' them after it is built.
	''' </summary>
	Friend ReadOnly Property UserName As String

	Friend ReadOnly Property UserToken As String

	Friend ReadOnly Property RDPClientName As String

	''' <summary>
	''' The base fields arrive as tags, but the three added values arrive already decoded.
	''' </summary>
	Friend Sub New(ByVal Acknowledge As TagSimple, ByVal PublicSessionID As TagSimple, ByVal PrivateSessionID As TagSimple, ByVal TargetSessionID As TagSimple, ByVal UserName As String, ByVal UserToken As String, ByVal RDPClientName As String)
		MyBase.New(Acknowledge, PublicSessionID, PrivateSessionID, TargetSessionID)

		Me.UserName = UserName
		Me.UserToken = UserToken
		Me.RDPClientName = RDPClientName
	End Sub

	Friend Sub New(ByVal Acknowledge As String, ByVal PublicSessionID As ID, ByVal PrivateSessionID As ID, ByVal TargetSessionID As ID, ByVal UserName As String, ByVal UserToken As String, ByVal RDPClientName As String)
		MyBase.New(Acknowledge, PublicSessionID, PrivateSessionID, TargetSessionID)

		Me.UserName = UserName
		Me.UserToken = UserToken
		Me.RDPClientName = RDPClientName
	End Sub

End Class

Friend Class TargetedCryMsg_StartProgram_Serializer
	Inherits Serializer(Of TargetedCryMsg_StartProgram)

	Protected Overrides Function FromTagArray(ByVal tags() As TuTNet.TagBase) As TargetedCryMsg_StartProgram
		' Argument order must match the constructor's parameter order and the indexes used by
		' FillTagArray.
		Return New TargetedCryMsg_StartProgram(
		TagEditor.CastTag(Of TagSimple)(tags, 0),
		TagEditor.CastTag(Of TagSimple)(tags, 1),
		TagEditor.CastTag(Of TagSimple)(tags, 2),
		TagEditor.CastTag(Of TagSimple)(tags, 3),
		TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 4)),
		TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 5)),
		TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 6))
		)
	End Function

	Protected Overrides Sub FillTagArray(ByVal item As TargetedCryMsg_StartProgram, ByRef tags() As TuTNet.TagBase)
		If Not item.IsValid Then
			Throw New Exception("Msg_Start is not valid.")
		End If

		tags(0) = TagEditor.Generate(item.Acknowledge)
		tags(1) = item.PublicSessionID.ToTag
		tags(2) = item.PrivateSessionID.ToTag
		tags(3) = item.TargetSessionID.ToTag
		tags(4) = TagEditor.Generate(item.UserName)
		tags(5) = TagEditor.Generate(item.UserToken)
		tags(6) = TagEditor.Generate(item.RDPClientName)
	End Sub

	Friend Sub New()
		' Seven slots: the four base fields at indexes 0 to 3 and the three strings at 4 to 6.
		MyBase.New(7)
	End Sub

End Class
