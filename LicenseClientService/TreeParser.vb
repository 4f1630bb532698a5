' Parses a bracketed text format into a tree of FieldNode cells. ParseText stores the string as
' UTF-16 in memory, and ParseStream reads it one character at a time with a three-state machine.
' Open and finished cells sit on one stack and pending characters on another. A '[' opens a node,
' a ']' closes the innermost open node through CloseNode, and a '/' escapes the next special
' character.
Partial Friend Module TreeParser

    Friend Function ParseText(ByVal input As String) As FieldNode
        Using buffer As New IO.MemoryStream()
            ' The writer emits a UTF-16 byte order mark. The reader below uses the same encoding
            ' and skips that mark, so the parser sees only the input characters.
            Using writer As New IO.StreamWriter(buffer, System.Text.Encoding.Unicode)
                writer.Write(input)
                writer.Flush()
                buffer.Position = 0
                Return ParseStream(buffer)
            End Using
        End Using
    End Function

    Private Function ParseStream(ByVal input As IO.Stream) As FieldNode
        Dim current As Char
        Dim state As Integer
        Dim nodes As New Stack(Of Cell)()
        Dim chars As New Stack(Of Char)()
        Dim code As Integer
        Dim top As Cell

        Using reader As New IO.StreamReader(input, System.Text.Encoding.Unicode)
            state = 0
            code = reader.Read()
            While code > -1
                Try
                    current = ControlChars.NullChar
                    Try
                        current = Convert.ToChar(code)
                    Catch overflow As OverflowException
                        Throw New SerializationWrapperException(String.Format(StringTable.GetText(1223374243), code.ToString()), overflow)
                    End Try

                    Select Case state
                        ' The first character must open the root node; anything else, including
                        ' whitespace, is rejected.
                        Case 0
                            If current = "["c Then
                                nodes.Push(New FieldNode())
                                state = 1
                            Else
                                Throw New SerializationWrapperException(String.Format(StringTable.GetText(1223374229), "["c, current))
                            End If
                        Case 1
                            Select Case current
                                Case "/"c
                                    state = 2
                                Case "¶"c
                                    PushText(nodes, chars)
                                Case "["c
                                    nodes.Push(New FieldNode())
                                Case "]"c
                                    CloseNode(nodes)
                                Case Else
                                    chars.Push(current)
                            End Select
                        ' After a '/', a special character or a second slash is taken literally:
                        ' '/]' adds ']' and '//' adds '/'. Any other character keeps the slash, so
                        ' 'a/b' collects a, /, b.
                        Case 2
                            Select Case current
                                Case "/"c
                                    chars.Push(current)
                                    state = 1
                                Case "["c, "]"c, "¶"c
                                    chars.Push(current)
                                    state = 1
                                Case Else
                                    chars.Push("/"c)
                                    chars.Push(current)
                                    state = 1
                            End Select
                        Case Else
                            Throw New SerializationWrapperException(String.Format(StringTable.GetText(1223373903), state.ToString()))
                    End Select

                    code = reader.Read()
                Catch ioError As IO.IOException
                    Throw New SerializationWrapperException(StringTable.GetText(1223373879), ioError)
                End Try
            End While

            ' The one remaining cell must be exactly a FieldNode, not a subclass. More than one
            ' remaining cell is rejected. Empty input pushes nothing and yields an empty
            ' FieldNode.
            If nodes.Count = 1 Then
                top = nodes.Pop()
                If top.GetType().Equals(GetType(FieldNode)) Then
                    Return DirectCast(top, FieldNode)
                End If
                Throw New SerializationWrapperException(String.Format(StringTable.GetText(1223374079), GetType(FieldNode).ToString(), top.GetType().ToString()))
            End If
            If nodes.Count > 1 Then
                Throw New SerializationWrapperException(StringTable.GetText(1223373954))
            End If
            Return New FieldNode()
        End Using
    End Function

    ''' <summary>
    ''' Pops cells until it reaches a FieldNode still marked IsEnabled, the open one; closed nodes
    ''' and other cells popped on the way become its children. Pushing them onto a second stack
    ''' restores input order: with N, A, B on the stack (B on top), B then A are pushed, and ToArray
    ''' yields A, B. The node is then marked closed and pushed back, so a later ']' can nest it in
    ''' its parent. Running out of cells means a ']' had no matching '['.
    ''' </summary>
    Private Sub CloseNode(ByRef nodes As Stack(Of Cell))
        Dim collected As New Stack(Of Cell)()
        Dim searching As Boolean = True
        While searching
            Dim current As Cell = Nothing
            Try
                current = nodes.Pop()
            Catch emptyError As InvalidOperationException
                Throw New SerializationWrapperException(StringTable.GetText(1223374696))
            End Try

            If Not current.GetType().Equals(GetType(FieldNode)) Then
                collected.Push(current)
            ElseIf Not DirectCast(current, FieldNode).IsEnabled Then
                collected.Push(current)
            ElseIf collected.Count > 0 Then
                DirectCast(current, FieldNode).Children = collected.ToArray()
                DirectCast(current, FieldNode).IsEnabled = False
                nodes.Push(current)
                searching = False
            Else
                DirectCast(current, FieldNode).IsEnabled = False
                nodes.Push(current)
                searching = False
            End If
        End While
    End Sub

    ''' <summary>
    ''' A Stack's ToArray lists the top first, so reversing restores push order: pushing a, b, c
    ''' yields a, b, c.
    ''' </summary>
    Private Function ToOrderedArray(Of T)(ByVal items As Stack(Of T)) As T()
        Dim result As T() = items.ToArray()
        Array.Reverse(result)
        Return result
    End Function

End Module
