' Defines the request, response and error message classes for the License message type. Each class
' can be built from raw flag bytes or from a LicenseMessageData.State, and that state becomes a
' one-byte flags array. The request and the response pass Nothing in the stream position, while
' the error base has no stream parameter at all.
Imports System.Net.Sockets
Imports TuTNet

Namespace LicenseClient.Frontend

#Region "LicenseRequest"

	Friend Class LicenseRequest
		Inherits Request
		Friend Sub New(ByVal data As String, ByVal flags() As Byte)
			MyBase.New(MessageType.License, flags, 1, data, Nothing)
		End Sub
		Friend Sub New(ByVal data As String, ByVal state As LicenseMessageData.State)
			MyBase.New(MessageType.License, New Byte() {state}, 1, data, Nothing)
		End Sub

	End Class

#End Region

#Region "LicenseResponse"

	Friend Class LicenseResponse
		Inherits Response
		Friend Sub New(ByVal data As String, ByVal flags() As Byte)
			MyBase.New(MessageType.License, flags, 1, data, Nothing)
		End Sub
		Friend Sub New(ByVal data As String, ByVal state As LicenseMessageData.State)
			MyBase.New(MessageType.License, New Byte() {state}, 1, data, Nothing)
		End Sub

	End Class

#End Region

#Region "LicenseError"

	Friend Class LicenseError
		Inherits ErrorResponse
		Friend Sub New(ByVal data As String, ByVal flags() As Byte)
			MyBase.New(MessageType.License, flags, 1, data)

		End Sub
		Friend Sub New(ByVal data As String, ByVal state As LicenseMessageData.State)
			MyBase.New(MessageType.License, New Byte() {state}, 1, data)
		End Sub

	End Class

#End Region

End Namespace
