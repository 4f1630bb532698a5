Imports System.IO
Imports System.Text

''' <summary>
''' Format: [ opens a complex tag, ] closes it, ¶ ends a simple value, and / escapes a following
''' [, ], ¶ or /. A / before any other character is kept as text.
''' </summary>
Friend Module TagParser
	''' <summary>
	''' Reads a string and generates a TagBase representation.
	''' </summary>
	''' <param name="msg">String to parse</param>
	''' <returns>Recusive Tag representation of String</returns>
	''' <remarks></remarks>
	Friend Function ParseString(msg As String) As TagComplex
		' The text is written and read back as UTF-16. The reader detects and skips the byte
		' order mark the writer puts first.
		Using stream As New MemoryStream
			Using writer As New StreamWriter(stream, Encoding.Unicode)
				writer.Write(msg)
				writer.Flush()
				stream.Position = 0
				Return _ParseString(stream)
			End Using
		End Using
	End Function

	''' <summary>
	''' Generates a Tag representation of a string stored in a MemoryStream.
	''' </summary>
	''' <param name="stream">Stream of the containing the String</param>
	''' <returns>Recusive Tag representation of String</returns>
	''' <remarks></remarks>
	Private Function _ParseString(stream As Stream) As TagComplex

		Dim TagStack As New Stack(Of TagBase) 'to store Tags haveing an identifying open and closing identify
		Dim CharacterStack As New Stack(Of Char) 'to store Charactors found in the string

		Using reader As New StreamReader(stream, Encoding.Unicode)
			' State 0 waits for the opening [, state 1 reads normally, and state 2 follows a
			' /.
			Dim state As Integer = 0
			Dim current As Integer = reader.Read
			While current > -1
				Try
					Dim c As Char = Nothing
					Try
						c = Convert.ToChar(current)
					Catch ex As OverflowException
						Throw New TagParserException(String.Format("Could not cast integer {0} to char.", current.ToString), ex)
					End Try
					Select Case state
						' Only the very first character is checked here. Anything other than [
						' rejects the input.
						Case 0 'First Char should be the Complex Tag opening Tag
							If c.Equals("["c) Then
								TagStack.Push(New TagComplex)
								state = 1
								Exit Select
							Else
								Throw New TagParserException(String.Format("First Char expected {0}, found {1}.", "["c, c))
							End If

						Case 1 'Afterwards any char but / and [] are added to the chararctor stack.
							If c.Equals("/"c) Then
								state = 2
							ElseIf c.Equals("¶"c) Then
								' ¶ turns the collected characters into a simple tag, even
								' when none were collected.
								GenTagSimple(TagStack, CharacterStack) : Exit Select
							ElseIf c.Equals("["c) Then
								TagStack.Push(New TagComplex) : Exit Select
							ElseIf c.Equals("]"c) Then
								' Closes the innermost open complex tag with everything pushed
								' since it opened.
								GenTagComplex(TagStack) : Exit Select
							Else
								CharacterStack.Push(c) : Exit Select
							End If

						Case 2 'A / is a usable Charactor and is pushed if the next char is do
							'a [  with  ] pushing may be ok. It is not the end of the Tag itself
							'but a tag containing those chararcters
							If c.Equals("/"c) Then
								CharacterStack.Push(c)
								state = 1
								Exit Select
							ElseIf c.Equals("["c) OrElse c.Equals("]"c) OrElse c.Equals("¶"c) Then
								CharacterStack.Push(c)
								state = 1
								Exit Select
							Else
								' An unknown escape keeps both characters, so "/a" stays "/a".
								CharacterStack.Push("/"c)
								CharacterStack.Push(c)
								state = 1
								Exit Select
							End If

						Case Else
							Throw New TagParserException(String.Format("Unexpected State {0} while parsing String to Tag.", state.ToString))

					End Select
					current = reader.Read
				Catch ex As IOException
					Throw New TagParserException("Unexpected exception while parsing String to Tag.", ex)
				End Try
			End While

			' Exactly the root tag must remain, closed, with no text or escape after it. Empty
			' input never pushes a tag and ends with a new empty TagComplex.
			If TagStack.Count = 1 AndAlso (DirectCast(TagStack.Peek, TagComplex).isOpen Or CharacterStack.Count > 0 Or state = 2) Then
				Throw New TagParserException("Open Tags left.")
			ElseIf TagStack.Count = 1 Then
				Dim tag As TagBase = TagStack.Pop
				If tag.GetType.Equals(GetType(TagComplex)) Then
					Return DirectCast(tag, TagComplex)
				Else
					Throw New TagParserException(String.Format("Unexpected Exception. Expected Type of last Element in TagStack: {0} found Type: {1}", GetType(TagComplex).ToString, tag.GetType.ToString))
				End If
			ElseIf TagStack.Count > 1 Then
				'single Tags are closed on default. No open Tag should be left on the TagStack.
				Throw New TagParserException("Open Tags left.")
			End If
		End Using

		'Enmpty Tag
		Return New TagComplex
	End Function


#Region "Generation Assit"
	''' <summary>
	''' The character stack is last-in-first-out, so ToArray is used to restore reading order.
	''' </summary>
	Private Sub GenTagSimple(ByRef TagStack As Stack(Of TagBase), ByRef CharacterStack As Stack(Of Char))
		If CharacterStack.Count > 0 Then
			TagStack.Push(TagEditor.Generate(New String(TagParser.ToArray(CharacterStack))))
		Else
			TagStack.Push(TagEditor.Generate(String.Empty))
		End If
		CharacterStack.Clear()
	End Sub

	''' <summary>
	''' Pops until the nearest open complex tag. Finished complex and simple tags popped on the
	''' way become its children. Pushing them onto Sequence and calling ToArray returns them in
	''' reading order, e.g. "[a¶b¶]" gives children a, b.
	''' </summary>
	Private Sub GenTagComplex(ByRef TagStack As Stack(Of TagBase))
		Dim closure As Boolean = True
		Dim Sequence As New Stack(Of TagBase)
		While closure
			Dim tag As TagBase = Nothing
			Try
				tag = TagStack.Pop
			Catch ex As InvalidOperationException
				' A ] without a matching open [ ends up here.
				Throw New TagParserException("Could Not generate TagComplex. TagStack does Not contain open TagComplex. Not enough opening Brackets found.")
			End Try
			' Exact type test, so only a TagComplex itself can be the open parent.
			If tag.GetType.Equals(GetType(TagComplex)) Then
				Dim tComplex As TagComplex = DirectCast(tag, TagComplex)
				If tComplex.isOpen Then
					' For "[]" nothing is assigned to _Value; the tag is only marked closed.
					If Sequence.Count > 0 Then 'its filled
						tComplex._Value = Sequence.ToArray
						tComplex.isOpen = False
						TagStack.Push(tComplex)
						closure = False
					Else
						tComplex.isOpen = False
						TagStack.Push(tComplex)
						closure = False
					End If
				Else
					Sequence.Push(tComplex)
				End If
			Else
				Sequence.Push(tag)
			End If
		End While

	End Sub

	Private Function ToArray(Of T)(stack As Stack(Of T)) As T()
		' Stack.ToArray lists the newest item first. Reversing gives insertion order, e.g.
		' pushes a, b give b, a, reversed to a, b.
		Dim ar As T() = stack.ToArray
		Array.Reverse(ar)
		Return ar
	End Function

#End Region

End Module
