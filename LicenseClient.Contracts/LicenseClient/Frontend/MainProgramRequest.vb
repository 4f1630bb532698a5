' Defines the request, response and error message classes for the MainProgram message type. Only
' the request accepts a stream and hands it to its base. The response passes Nothing instead, and
' the error has no stream argument. Each class can be built from raw flag bytes or from a
' MainProgramMessageData.State, which becomes a one-byte flags array.
Imports System.IO
Imports System.Net.Sockets
Imports TuTNet

Namespace LicenseClient.Frontend

#Region "MainProgramRequest"

	Friend Class MainProgramRequest
		Inherits Request
		Friend Sub New(ByVal data As String, ByVal flags() As Byte, ByVal stream As Stream)
			MyBase.New(MessageType.MainProgram, flags, 1, data, stream)
		End Sub
		''' <summary>
		''' The state is wrapped as the single flag byte, and the stream is passed through as given.
		''' </summary>
		Friend Sub New(ByVal data As String, ByVal state As MainProgramMessageData.State, ByVal stream As Stream)
			MyBase.New(MessageType.MainProgram, New Byte() {state}, 1, data, stream)
		End Sub

	End Class

#End Region

#Region "MainProgramResponse"

	Friend Class MainProgramResponse
		Inherits Response
		Friend Sub New(ByVal data As String, ByVal flags() As Byte)
			MyBase.New(MessageType.MainProgram, flags, 1, data, Nothing)
		End Sub
		Friend Sub New(ByVal data As String, ByVal state As MainProgramMessageData.State)
			MyBase.New(MessageType.MainProgram, New Byte() {state}, 1, data, Nothing)
		End Sub

	End Class

#End Region

#Region "MainProgramError"

	Friend Class MainProgramError
		Inherits ErrorResponse
		Friend Sub New(ByVal data As String, ByVal flags() As Byte)
			MyBase.New(MessageType.MainProgram, flags, 1, data)
		End Sub
		Friend Sub New(ByVal data As String, ByVal state As MainProgramMessageData.State)
			MyBase.New(MessageType.MainProgram, New Byte() {state}, 1, data)
		End Sub

	End Class

#End Region


End Namespace
