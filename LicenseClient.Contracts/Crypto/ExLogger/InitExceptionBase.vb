Imports LicenseClient.Contracts.Crypto.ExLogger

Namespace Crypto.ExLogger

	''' <summary>
	''' Base for InitExceptions.
	''' </summary>
	''' <remarks></remarks>
	Friend MustInherit Class InitExceptionBase
		Inherits Exception

		''' <summary>
		''' name and exMessage are joined without a space, and any further message follows after one
		''' space, so "A", ": bad", "x" gives "A: bad x".
		''' </summary>
		Friend Sub New(ByVal name As String, ByVal exMessage As String)
			MyBase.New($"{name}{exMessage}")
		End Sub

		Friend Sub New(ByVal name As String, ByVal exMessage As String, ByVal message As String)
			MyBase.New($"{name}{exMessage} {message}")
		End Sub

		Friend Sub New(ByVal name As String, ByVal exMessage As String, ByVal message As String, ByVal innerException As Exception)
			MyBase.New($"{name}{exMessage} {message}", innerException)
		End Sub
	End Class

	''' <summary>
	''' Passes the message through unchanged, unlike the formatting done by InitExceptionBase.
	''' </summary>
	Friend Class LoggerException
		Inherits Exception

		Friend Sub New(message As String)
			MyBase.New(message)
		End Sub
	End Class
End Namespace
