Namespace Crypto.Core

    Friend Module MsgSplitter

        ''' <summary>
        ''' Joins hash and message as "hash¶msg", using the separator the hasher supplies. SplitMsg
        ''' reverses this by cutting at the first separator.
        ''' </summary>
        Friend Function CatMsg(transportSeparator As Char, hash As String, msg As String) As String

            Return $"{hash}{transportSeparator}{msg}"

        End Function

        ''' <summary>
        ''' Splits at the first separator only, so the message part may itself contain separators:
        ''' "AB¶x¶y" gives ("AB", "x¶y"). On failure it returns Nothing and sets ex to a
        ''' LoggerException_FalseKey. On success ex is left untouched.
        ''' </summary>
        Friend Function SplitMsg(transportSeparator As Char, msg As String, ByRef ex As ExLogger.LoggerException_PlainText) As Tuple(Of String, String)

            If String.IsNullOrEmpty(msg) Then
                ex = New ExLogger.LoggerException_FalseKey("Message is empty.")
                Return Nothing

            ElseIf msg.IndexOf(transportSeparator) = -1 Then
                ex = New ExLogger.LoggerException_FalseKey($"Message does not contain the separator {transportSeparator}.")
                Return Nothing
            ElseIf msg.IndexOf(transportSeparator) = 0 Then
                ex = New ExLogger.LoggerException_FalseKey("First value not found while splitting message.")
                Return Nothing
            Else
                Dim seperatorPos As Integer = msg.IndexOf(transportSeparator)
                Dim hash As String = msg.Substring(0, seperatorPos)
                Dim data As String = msg.Substring(seperatorPos + 1, msg.Length - seperatorPos - 1)


                ' A trailing separator such as "AB¶" leaves an empty data part, which is rejected
                ' here.
                If String.IsNullOrEmpty(data) Then
                    ex = New ExLogger.LoggerException_FalseKey("Second value not found while splitting message. Only Hash was found.")
                    Return Nothing
                Else
                    Return New Tuple(Of String, String)(hash, data)
                End If
            End If

        End Function

    End Module

End Namespace
