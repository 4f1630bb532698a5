Namespace Crypto.Core

    Friend Module MsgSplitter

        ''' <summary>Concatenates a <see cref="String">Hash</see> with a <see cref="String">Msg</see> and a transport separator</summary>
        ''' <returns><see cref="String">Hash</see>|<see cref="String"></see></returns>
        '''<param name="hash"><see cref="String">Hash</see> value to be transformed</param>
        '''<param name="msg"><see cref="String">Msg</see> value to be transformed</param>
        '''<param name="transportSeparator"><see cref="String">transportSeparator</see> to join</param>
        Friend Function CatMsg(ByVal transportSeparator As Char, ByVal hash As String, ByVal msg As String) As String
            ' Example: hash "abc", separator ¶ and msg "xyz" give "abc¶xyz". SplitMsg reverses
            ' this.
            Return String.Format("{0}{1}{2}", hash, transportSeparator, msg)
        End Function

        ''' <summary>Splits up a <see cref="String">msg</see> into <see cref="String">Hash</see> and <see cref="String">Msg</see></summary>
        ''' <param name="msg"><see cref="String">msg</see> value to be transformed</param>
        Friend Function SplitMsg(ByVal transportSeparator As Char, ByVal msg As String, ByRef ex As ExLogger.LoggerException_PlainText) As Tuple(Of String, String)

            ' Errors are not thrown. They come back through ex with a Nothing result. On success
            ' ex is left untouched, so callers must test the return value.
            If String.IsNullOrEmpty(msg) Then
                ex = New ExLogger.LoggerException_FalseKey("Message is empty.")
                Return Nothing
            End If

            ' Cuts at the first separator only, so the msg part may contain the separator but the
            ' hash part must not.
            Dim transportSeparatorPos As Integer = msg.IndexOf(transportSeparator)

            If transportSeparatorPos = -1 Then
                ex = New ExLogger.LoggerException_FalseKey(String.Format("Message does not contain the separator {0}.", transportSeparator))
                Return Nothing
            ElseIf transportSeparatorPos = 0 Then
                ex = New ExLogger.LoggerException_FalseKey("First value not found while splitting message.")
                Return Nothing
            End If

            Dim first As String = msg.Substring(0, transportSeparatorPos)
            ' Example: "abc¶x¶y" gives first "abc" and second "x¶y".
            Dim second As String = msg.Substring(transportSeparatorPos + 1, msg.Length - transportSeparatorPos - 1)
            If String.IsNullOrEmpty(second) Then
                ex = New ExLogger.LoggerException_FalseKey("Second value not found while splitting message. Only Hash was found.")
                Return Nothing
            End If

            Return New Tuple(Of String, String)(first, second)

        End Function

    End Module

End Namespace
