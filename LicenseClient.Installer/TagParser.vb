''' <summary>
''' Turns the bracketed text written by TagEditor.ConvertToString back into a tag tree using a
''' three-state character loop. Plain characters collect on CharacterStack until a separator turns
''' them into a TagSimple on TagStack. A '[' pushes an open TagComplex, and a ']' folds everything
''' above the nearest open group into its children. After the last character, the result is valid
''' only if exactly one closed group remains with nothing pending.
''' </summary>
Friend Module TagParser
    Private Const stStart As Integer = 0
    Private Const stTag As Integer = 1
    Private Const stEscape As Integer = 2

#Region "Parse String to TagEntry"
    Friend Function ParseString(msg As String) As TagComplex
        Using ms As New IO.MemoryStream
            ' The text is written to a UTF-16 stream so that _ParseString can read it back
            ' character by character with the same encoding.
            Using s As New IO.StreamWriter(ms, Text.Encoding.Unicode)
                s.Write(msg)
                s.Flush()
                ms.Position = 0
                Return _ParseString(ms)
            End Using
        End Using
    End Function
    Private Function _ParseString(stream As IO.Stream) As TagComplex
        Dim TagStack As New Stack(Of TagBase)
        Dim CharacterStack As New Stack(Of Char)

        Using sr As New IO.StreamReader(stream, Text.Encoding.Unicode)
            Dim state As Integer = stStart
            Dim rawData As Integer = sr.Read
            Do While rawData > -1
                Try
                    Dim intchar As Char = Nothing
                    Try
                        intchar = Convert.ToChar(rawData)
                    Catch ex As OverflowException
                        Throw New TagParserException(String.Format("Could not cast integer {0} to char.", rawData.ToString), ex)
                    End Try

                    Select Case state
                        Case stStart
                            ' The message must start with '['; leading whitespace or any other
                            ' character is rejected.
                            If intchar = TagEditor.LevelSeparatorOpen Then
                                TagStack.Push(New TagComplex())
                                state = stTag
                            Else
                                Throw New TagParserException(String.Format("First Char expected {0}, found {1}.", TagEditor.LevelSeparatorOpen, intchar))
                            End If
                        Case stTag
                            Select Case intchar
                                Case TagEditor.EscapeChar : state = stEscape
                                ' An empty run, as with two separators in a row, still yields a
                                ' TagSimple with an empty value.
                                Case TagEditor.Separator : GenTagSimple(TagStack, CharacterStack)
                                Case TagEditor.LevelSeparatorOpen : TagStack.Push(New TagComplex())
                                ' Leaf text must end with a separator. Characters still pending at
                                ' ']' are not flushed here, so they join the next leaf's text or
                                ' make the final check fail.
                                Case TagEditor.LevelSeparatorClose : GenTagComplex(TagStack)
                                Case Else : CharacterStack.Push(intchar)
                            End Select
                        Case stEscape
                            Select Case intchar
                                Case TagEditor.EscapeChar : CharacterStack.Push(intchar) : state = stTag
                                ' An escaped special character is kept literally, so /[ yields [
                                ' in the value rather than opening a group.
                                Case TagEditor.LevelSeparatorOpen, TagEditor.LevelSeparatorClose, TagEditor.Separator : CharacterStack.Push(intchar) : state = stTag
                                ' An escape before any other character keeps both characters, so
                                ' /x yields /x.
                                Case Else : CharacterStack.Push(TagEditor.EscapeChar) : CharacterStack.Push(intchar) : state = stTag
                            End Select
                        Case Else
                            Throw New TagParserException(String.Format("Unexpected State {0} while parsing String to Tag.", state.ToString))
                    End Select
                    rawData = sr.Read
                Catch ex As IO.IOException
                    Throw New TagParserException("Unexpected exception while parsing String to Tag.", ex)
                End Try
            Loop
            ' Exactly one element means the outermost "[" was closed. More than one means an
            ' unclosed "[" or a second top-level group. One still open, or text or an escape left
            ' after it, is a truncated message.
            If TagStack.Count = 1 AndAlso (CType(TagStack.Peek, TagComplex).isOpen Or CharacterStack.Count > 0 Or state = stEscape) Then
                Throw New TagParserException("Open Tags left.")
            ElseIf TagStack.Count = 1 Then
                'Everything is OK
                Dim CompleteList As TagBase = TagStack.Pop
                If CompleteList.GetType.Equals(GetType(TagComplex)) Then
                    Return CType(CompleteList, TagComplex)
                Else
                    Throw New TagParserException(String.Format("Unexpected Exception. Expected Type of last Element in TagStack: {0} found Type: {1}", GetType(TagComplex).ToString, CompleteList.GetType.ToString))
                End If
            ElseIf TagStack.Count > 1 Then
                Throw New TagParserException("Open Tags left.")
            Else
                ' Empty input, with not even an opening bracket, yields an empty TagComplex.
                Return New TagComplex
            End If
        End Using
    End Function
    Private Sub GenTagSimple(ByRef TagStack As Stack(Of TagBase), ByRef CharacterStack As Stack(Of Char))
        If CharacterStack.Count > 0 Then
            'Add Element to list
            TagStack.Push(TagEditor.Generate(New String(ToArray(CharacterStack))))
        Else
            TagStack.Push(TagEditor.Generate(String.Empty))
        End If
        CharacterStack.Clear()
    End Sub

    Private Sub GenTagComplex(ByRef TagStack As Stack(Of TagBase))
        'Generate TagComplex on a Temp Stack
        Dim tempStack As New Stack(Of TagBase)
        ' Popping moves items onto tempStack in reverse, and tempStack.ToArray reverses them
        ' again, so children keep their reading order. For an open group followed by s1 and s2, s2
        ' is popped first, yet _Value ends as s1, s2.
        Dim searchForOpenTagComplex As Boolean = True
        While searchForOpenTagComplex
            Dim tag As TagBase = Nothing
            Try
                tag = TagStack.Pop
            Catch ex As InvalidOperationException
                ' Reached when a ']' has no matching open group, as in a message with one ']' too
                ' many.
                Throw New TagParserException("Could Not generate TagComplex. TagStack does Not contain open TagComplex. Not enough opening Brackets found.")
            End Try
            If tag.GetType.Equals(GetType(TagComplex)) = False Then
                tempStack.Push(tag)
            Else
                Dim t As TagComplex = CType(tag, TagComplex)
                If t.isOpen = False Then 'If the Tag is already closed, push back to temp Stack and keep searching for Open TagComplex
                    tempStack.Push(tag)
                ElseIf tempStack.Count > 0 Then
                    'close and use tag
                    t._Value = tempStack.ToArray
                    t.isOpen = False
                    TagStack.Push(tag)
                    searchForOpenTagComplex = False
                Else
                    'close and use tag
                    t.isOpen = False
                    ' An empty group such as [] keeps _Value as Nothing rather than an empty
                    ' array, which the serializers read as a Nothing item.
                    TagStack.Push(tag)
                    searchForOpenTagComplex = False
                End If
            End If
        End While
    End Sub

#End Region

    Private Function ToArray(Of T)(stack As Stack(Of T)) As T()
        Dim result As T() = stack.ToArray
        Array.Reverse(result)
        Return result
    End Function
End Module
