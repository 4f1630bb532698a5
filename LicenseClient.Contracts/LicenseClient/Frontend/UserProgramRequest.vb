' Defines the request, response and error message classes for the UserProgram message type. Only
' the request carries a stream to its base. The response passes Nothing there, and the error takes
' no stream. Each class can be built from raw flag bytes or from a UserProgramMessageData.State,
' which becomes a one-byte flags array.
Imports System.IO
Imports System.Net.Sockets
Imports TuTNet

Namespace LicenseClient.Frontend

#Region "UserProgramRequest"

	Friend Class UserProgramRequest
		Inherits Request
		Friend Sub New(ByVal data As String, ByVal flags() As Byte, ByVal stream As Stream)
			MyBase.New(MessageType.UserProgram, flags, 1, data, stream)
		End Sub
		''' <summary>
		''' The state becomes the single flag byte, and the stream goes to the base Request
		''' unchanged.
		''' </summary>
		Friend Sub New(ByVal data As String, ByVal state As UserProgramMessageData.State, ByVal stream As Stream)
			MyBase.New(MessageType.UserProgram, New Byte() {state}, 1, data, stream)
		End Sub

	End Class

#End Region

#Region "UserProgramResponse"

	Friend Class UserProgramResponse
		Inherits Response
		Friend Sub New(ByVal data As String, ByVal flags() As Byte)
			MyBase.New(MessageType.UserProgram, flags, 1, data, Nothing)
		End Sub
		Friend Sub New(ByVal data As String, ByVal state As UserProgramMessageData.State)
			MyBase.New(MessageType.UserProgram, New Byte() {state}, 1, data, Nothing)
		End Sub

	End Class

#End Region

#Region "UserProgramError"

	Friend Class UserProgramError
		Inherits ErrorResponse
		Friend Sub New(ByVal data As String, ByVal flags() As Byte)
			MyBase.New(MessageType.UserProgram, flags, 1, data)
		End Sub
		Friend Sub New(ByVal data As String, ByVal state As UserProgramMessageData.State)
			MyBase.New(MessageType.UserProgram, New Byte() {state}, 1, data)
		End Sub

	End Class

#End Region

End Namespace
