' Defines the request, response and error message classes for the Identity message type. Each
' class has two constructors: one takes raw flag bytes, and the other takes an
' IdentityMessageData.State that becomes the only byte of the flags array. The request and the
' response pass Nothing where a stream would go, and the error base takes no stream argument.
Imports System.Net.Sockets
Imports TuTNet

Namespace LicenseClient.Frontend

#Region "IdentityRequest"

	Friend Class IdentityRequest
		Inherits Request
		Friend Sub New(ByVal data As String, ByVal flags() As Byte)
			MyBase.New(MessageType.Identity, flags, 1, data, Nothing)
		End Sub
		Friend Sub New(ByVal data As String, ByVal state As IdentityMessageData.State)
			MyBase.New(MessageType.Identity, New Byte() {state}, 1, data, Nothing)
		End Sub

	End Class

#End Region

#Region "IdentityResponse"

	Friend Class IdentityResponse
		Inherits Response
		Friend Sub New(ByVal data As String, ByVal flags() As Byte)
			MyBase.New(MessageType.Identity, flags, 1, data, Nothing)
		End Sub
		Friend Sub New(ByVal data As String, ByVal state As IdentityMessageData.State)
			MyBase.New(MessageType.Identity, New Byte() {state}, 1, data, Nothing)
		End Sub

	End Class

#End Region

#Region "IdentityError"

	Friend Class IdentityError
		Inherits ErrorResponse
		Friend Sub New(ByVal data As String, ByVal flags() As Byte)
			MyBase.New(MessageType.Identity, flags, 1, data)
		End Sub
		Friend Sub New(ByVal data As String, ByVal state As IdentityMessageData.State)
			MyBase.New(MessageType.Identity, New Byte() {state}, 1, data)
		End Sub

	End Class

#End Region

End Namespace
