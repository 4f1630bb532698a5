Imports System.Text

Friend Class TagSimple
	Inherits TagBase

	Friend _Value As String

	''' <summary>Is set upon creation and prevents recalculation of string</summary>
	Friend _StringValue As String

	''' <summary>Create a Tag of Type Simple</summary>
	Friend Sub New()
		MyBase.New()
	End Sub

	Friend Overrides Function toString() As String
		Return _StringValue
	End Function

	''' <summary>
	''' Each value is followed by ¶, the mark TagParser reads as the end of a simple tag. A
	''' Nothing value prints as the mark alone and parses back as an empty string.
	''' </summary>
	Friend Overrides Sub [Print](ByRef sb As StringBuilder, indent As String)
		If _Value IsNot Nothing Then
			sb.AppendLine(String.Format("{0}{1}{2}", indent, _Value, "¶"c))
		Else
			sb.AppendLine(String.Format("{0}{1}", indent, "¶"c))
		End If
	End Sub

End Class
