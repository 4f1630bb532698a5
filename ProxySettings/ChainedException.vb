''' <summary>
''' Defines an exception that keeps a detail string separate from its message and renders chains of
''' nested instances as text. Each constructor passes either a resolved default message or the
''' caller's message to the base, and some also take a detail or an inner exception; the two Build
''' methods then follow InnerException recursively.
''' </summary>
Friend Class ChainedException
    Inherits Exception

    ''' <summary>
    ''' Kept when a constructor gets no detail, as with the inner-exception-only overload.
    ''' </summary>
    Private detail As String = StringResolver.dj(427203007)

    Friend Sub New(ByVal ex As Exception)
        MyBase.New(StringResolver.dj(427202909), ex)
    End Sub

    Friend Sub New(ByVal detail As String)
        MyBase.New(StringResolver.dj(427202909))
        Me.detail = detail
    End Sub

    Friend Sub New(ByVal detail As String, ex As Exception)
        MyBase.New(StringResolver.dj(427202909), ex)
        Me.detail = detail
    End Sub

    Friend Sub New(ByVal message As String, detail As String)
        MyBase.New(message)
        Me.detail = detail
    End Sub

    Friend Sub New(ByVal message As String, detail As String, ex As Exception)
        MyBase.New(message, ex)
        Me.detail = detail
    End Sub

    ''' <summary>Returns exception message stack.</summary>
    Friend Function BuildMessageChain() As String
        Dim sb As New Text.StringBuilder

        sb.Append(Me.detail)
        sb.Append(StringResolver.dj(427202961))

        ' A null inner exception makes the ?. check Nothing, so the If is skipped. GetType.Equals
        ' matches only this exact class, so a ChainedFailure inner exception ends the chain.
        If Me.InnerException?.GetType.Equals(GetType(ChainedException)) = True Then
            sb.Append(StringResolver.dj(427202968))
            sb.Append(DirectCast(Me.InnerException, ChainedException).BuildMessageChain)
        End If
        Return sb.ToString
    End Function

    ''' <summary>Returns captioned exception message with stacktrace.</summary>
    Friend Function BuildTraceChain() As String
        Dim sb As New Text.StringBuilder

        ' Uses the base Exception.ToString, with type name and stack trace, not the Message-only
        ' override below.
        sb.Append(MyBase.ToString)
        sb.Append(StringResolver.dj(427202961))

        If Me.InnerException?.GetType.Equals(GetType(ChainedException)) = True Then
            sb.Append(StringResolver.dj(427203059))
            sb.Append(DirectCast(Me.InnerException, ChainedException).BuildTraceChain)
        End If
        Return sb.ToString

    End Function
    Public Overrides Function ToString() As String
        Return Me.Message
    End Function
End Class
