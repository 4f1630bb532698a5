' Runs a one-shot, line-based handshake over a stream, then unseals messages with the keys it set
' up. Open replaces any old handler and reads one line, which it parses with xu. It checks the
' server name, makes fresh secret and session headers, lets the subclass Initialize, derives
' Session through xt and writes one reply line from xv, marking the session handshaked. Unseal
' works only after that and uses the same headers to verify each message before xx renders it.
Imports System.IO
Imports TuTLogger
Imports TuTNet.Contracts

Friend MustInherit Class ProtocolSessionBase(Of T0 As PacketWriterBase(Of T1, T2),
                                              T1 As RecordWriterBase(Of T2),
                                              T2 As KeyHolderBase,
                                              T3)
    Implements IDisposable

    Protected Handler As T0
    Protected Handshaked As Boolean
    Private _ServerName As String
    Protected Log As Logger
    Protected Session As Header
    Protected PrimaryKey As Header
    Protected SecretKey As Header
    Protected SessionKey As Header
    Private _Disposed As Boolean

    Protected MustOverride Function _
        CreateHandler(ByRef reader As BaseProtocolStream) _
            As T0

    Protected MustOverride Sub _
        Initialize(ByVal handler As T0,
                   ByVal arguments As T2,
                   ByVal args As T3)

    Protected Sub New(ByVal servername As String, ByVal logger As Logger)
        _ServerName = servername
        Log = logger
    End Sub

    Friend Function GetPrimaryKey() As Header
        Return PrimaryKey
    End Function

    Protected Overridable Sub OnAuthSucceeded()
    End Sub

    Friend Function Open(ByVal servername As String,
                         ByVal args As T3,
                         ByRef networkstream As BaseProtocolStream) _
                             As String

        ' Once an Open has succeeded, further calls throw instead of redoing the handshake.
        If Handshaked Then
            Throw New fx(StringTable.axx(1223365883))
        End If

        Dim arg As T2

        Try
            Try
                ' A failed earlier Open left its handler here.
                If Handler IsNot Nothing Then Handler.Dispose()
                ' networkstream is passed ByRef, so CreateHandler may replace the stream that the
                ' reader and writer below use.
                Handler = CreateHandler(networkstream)
            Catch ex As Exception
                Log.Log(Level.Error, Target.File, 0, Nothing, StringTable.axx(1223371321), String.Empty, String.Empty, String.Empty)
                Throw New Exception(StringTable.axx(1223371321), ex)
            End Try

            ' leaveOpen is True, so disposing the reader does not close the stream the reply is
            ' written to.
            Using reader As New StreamReader(networkstream, ConfigProvider.yf(), False, 128, True)
                Dim data = reader.ReadLine()
                arg = Handler.xu(data)
            End Using

            If Not servername.Equals(_ServerName) Then
                Throw New Exception(StringTable.axx(1223371494))
            End If

            SecretKey = Handler.BuildHeader()
            SessionKey = Handler.BuildHeader()

            Initialize(Handler, arg, args)
            ' PrimaryKey is read only after Initialize, so any value the subclass assigns there is
            ' the one xt receives.
            Session = Handler.xt(arg, PrimaryKey, SecretKey, SessionKey)

            Using writer As New StreamWriter(networkstream, ConfigProvider.yf(), 128, True)
                Dim toSend = Handler.xv(arg)
                LogServer(toSend)
                writer.WriteLine(toSend)
                writer.Flush()
            End Using

            ' Set only after the reply is sent; an earlier failure leaves it False, so Open can be
            ' retried, and the leftover handler is disposed on that retry.
            Handshaked = True
            Return StringTable.axx(1223371472)
        Catch ex As Exception
            ' Every failure, including the handler creation error already logged, is rewrapped
            ' under one outer message with the cause kept as the inner exception.
            Throw New Exception(StringTable.axx(1223371401), ex)
        End Try
    End Function

    Private Sub LogServer(ByVal data As String)
        Try
            ' Only the length and the first and last ten characters are logged, so a 50-character
            ' reply logs 50 plus characters 0 to 9 and 40 to 49. A reply shorter than ten
            ' characters makes Substring throw, and the Catch turns that into a separate debug
            ' entry.
            Log.Log(Level.Debug, Target.File, 0, Nothing, String.Format(StringTable.axx(1223370094), data.Length, data.Substring(0, 10), data.Substring(data.Length - 10)), String.Empty, String.Empty, String.Empty)
        Catch x As Exception
            Log.Log(Level.Debug, Target.File, 0, x, StringTable.axx(1223370048), String.Empty, String.Empty, String.Empty)
        End Try

    End Sub

    Friend Function Unseal(ByVal msg As String) As String
        ' This check sits outside the Try, so the ft exception reaches the caller unwrapped.
        If Not Handshaked Then
            Throw New ft(StringTable.axx(1223365883))
        End If

        Try
            Dim bm = Handler.xw(msg)
            If Not bm.amo().Equals(StringTable.axx(1223370025)) Then
                Throw New Exception(StringTable.axx(1223370037))
            End If

            ' The secret and session headers made in Open are checked here, with Handler.xs as the
            ' callback; a False result rejects the message.
            If Not bm.xd(SecretKey, SessionKey, New sd.se(AddressOf Handler.xs)) Then
                Throw New Exception(StringTable.axx(1223370037))
            End If

            OnAuthSucceeded()

            bm.amo(StringTable.axx(1223370214))
            Return Handler.xx(bm)
        Catch
            ' The bare Catch turns every failure, including both rejections above, into one
            ' message and drops the cause.
            Throw New Exception(StringTable.axx(1223370176))
        End Try
    End Function

    Protected Overridable Sub DisposeCore(ByVal disposing As Boolean)
        If Not _Disposed Then
            If disposing Then
                If Handler IsNot Nothing Then
                    Handler.Dispose()
                End If
            End If
        End If

        _Disposed = True
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        DisposeCore(True)
    End Sub
End Class
