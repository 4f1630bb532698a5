Imports System.IO
Imports System.Net
Imports TCPCommunicator
Imports TuTNet

Namespace LicenseAdapter.Installer

    ''' <summary>
    ''' The installer's way to the licence client service: its request port is named by the
    ''' program's settings, the caller and the log file by RuntimeOptions.
    ''' </summary>
    Public Class InstallerAdapter

        ''' <summary>The outer message type the service's ProtocolMessageHandler serves.</summary>
        Private Const ServiceMessageType As Byte = 64

        ''' <summary>
        ''' Built once by New and never replaced, so every TestConnection call on one instance uses
        ''' the same address, port and timeouts.
        ''' </summary>
        Private ReadOnly mConfig As IConfigData

        Public Sub New()
            ' IPAddress.Parse throws when the setting is not an IP literal, so a bad address makes
            ' construction fail rather than the test.
            mConfig = New ServiceConfig With {
                .IP = IPAddress.Parse(Settings.ServiceAddress),
                .Port = Settings.ServicePort,
                .TCPTimeout = Settings.TCPTimeout,
                .CallTimeout = Settings.CallTimeout}
        End Sub

        ''' <summary>Address and timeouts used by the next test, read from the settings by New.</summary>
        Public ReadOnly Property Config As IConfigData
            Get
                Return mConfig
            End Get
        End Property

        ''' <summary>The adapter's log: the adapter name in the folder of RuntimeOptions.</summary>
        Friend Shared Function LogFilePath() As String
            ' For example, a directory "C:\logs" and adapter name "Inst" give "C:\logs\Inst.log";
            ' the file is appended to on every test, never truncated.
            Return Path.Combine(RuntimeOptions.GetDirectoryPath(), RuntimeOptions.GetAdapterName() & ".log")
        End Function

        ''' <summary>
        ''' Sends the test-connection request in the caller's name. Success only when
        ''' the service answers it with a response; every failure lands in Exceptions and Log.
        ''' </summary>
        Public Function TestConnection() As Results(Of String)
            ' Both lists are created up front so AddLog and every Exceptions.Add below can run
            ' without checks for Nothing.
            Dim result As New Results(Of String) With {.Log = New List(Of String), .Exceptions = New List(Of Exception)}
            Dim target As String = String.Format("{0}:{1}", mConfig.IP, mConfig.Port)
            AddLog(result, String.Format("{0} ({1}) tests the connection to the licence client service at {2}.",
                                         RuntimeOptions.GetCaller(), RuntimeOptions.GetAdapterName(), target))
            ' Created before the Try so its fields can still be read after a failed send.
            Dim answer As New AnswerHandler(mConfig.CallTimeout)
            Try
                Dim client As New CommunicatorClient(New TCPProtocolClient(mConfig.IP, mConfig.Port, mConfig.TCPTimeout))
                ' The handler is registered before the request goes out, so an answer to outer
                ' type 64 reaches it; if nothing has reached it by the time SendRequest returns,
                ' Answered stays False and the test fails.
                client.AddMsgHandler(answer)
                client.SendRequest(New TestConnectionRequest(RuntimeOptions.GetCaller()), Nothing)
            Catch ex As Exception
                result.Exceptions.Add(ex)
                ' GetBaseException returns the innermost exception, or the exception itself when
                ' there is no inner one, so the two messages can be identical.
                AddLog(result, String.Format("The request failed: {0} ({1})", ex.Message, ex.GetBaseException().Message))
            End Try

            ' HandleError also sets Answered, so the error case is tested first; otherwise an
            ' error reply would be logged as a normal answer.
            If answer.ErrorText IsNot Nothing Then
                result.Exceptions.Add(New Exception(String.Format("The service refused the test (code {0}): {1}", answer.Flag, answer.ErrorText)))
                AddLog(result, "The service answered with an error.")
            ElseIf answer.Answered Then
                AddLog(result, "The service answered: " & answer.Data)
            End If

            ' All three must hold: for example, a response that arrived while an exception was
            ' also caught still counts as failure.
            result.Success = answer.Answered AndAlso answer.ErrorText Is Nothing AndAlso result.Exceptions.Count = 0
            result.AdditionalInfo = If(result.Success,
                                       String.Format("The licence client service at {0} answered the connection test.", target),
                                       String.Format("The connection test with the licence client service at {0} failed.", target))
            ' Success and AdditionalInfo are already fixed here, so a failed write adds an
            ' exception and a log line but leaves Success unchanged; that last line exists only in
            ' the returned Log, not in the file.
            Try
                File.AppendAllLines(LogFilePath(), result.Log)
            Catch ex As Exception
                result.Exceptions.Add(ex)
                result.Log.Add("The log file could not be written: " & ex.Message)
            End Try
            Return result
        End Function

        Private Shared Sub AddLog(result As Results(Of String), line As String)
            ' Prefixes local time, for example "2024-01-31 14:05:09 text", formatted with the
            ' current culture.
            result.Log.Add(String.Format("{0:yyyy-MM-dd HH:mm:ss} {1}", DateTime.Now, line))
        End Sub

        Private Class ServiceConfig
            Implements IConfigData
            Public Property IP As IPAddress Implements IConfigData.IP
            Public Property Port As Integer Implements IConfigData.Port
            Public Property TCPTimeout As Integer Implements IConfigData.TCPTimeout
            Public Property CallTimeout As Integer Implements IConfigData.CallTimeout
        End Class

        ''' <summary>Outer type 64, inner type 0, one flag byte TestConnection, the caller as data.</summary>
        Private Class TestConnectionRequest
            Inherits Request
            Public Sub New(caller As String)
                ' The caller name from RuntimeOptions travels as the request's data, so the
                ' service sees who is testing.
                MyBase.New(ServiceMessageType, New Byte() {ActivationMessageCodes.State.TestConnection}, 1, caller, Nothing)
            End Sub
        End Class

        ''' <summary>Takes the service's answer to type 64: a response or an error, one flag byte each.</summary>
        Private Class AnswerHandler
            Inherits MessageHandlerSpecific
            Public Answered As Boolean
            Public Flag As Byte
            Public Data As String
            Public ErrorText As String

            Public Sub New(callTimeout As Integer)
                ' Only callTimeout comes from the configuration; the other values are passed
                ' unchanged on every construction.
                MyBase.New(ServiceMessageType, 1, 1, 1, callTimeout, Nothing)
            End Sub

            Protected Overrides Function HandleRequest(flags As Byte(), data As String, ByRef stream As TuTNet.Contracts.BaseProtocolStream, ByRef err As Exception) As ResponseBase
                ' This adapter only collects answers, so incoming requests produce no reply.
                Return Nothing
            End Function

            Protected Overrides Function HandleResponse(flags As Byte(), data As String, ByRef stream As TuTNet.Contracts.BaseProtocolStream, ByRef err As Exception) As ResponseBase
                Answered = True
                ' Only the first flag byte is kept; the answer is expected to carry at least one.
                Flag = flags(0)
                Me.Data = data
                Return Nothing
            End Function

            Protected Overrides Function HandleError(flags As Byte(), data As String, ByRef err As Exception) As ResponseBase
                Answered = True
                Flag = flags(0)
                ' ErrorText, not Data, receives the text here, which is what TestConnection uses
                ' to tell a refusal from a plain answer.
                ErrorText = data
                Return Nothing
            End Function

            Protected Overrides Function CreateErrorResponse(message As String, ex As Exception) As ErrorResponse
                ' Wraps the text built by the base class's ConvertErrorResponseToString in a
                ' TuTNet_ClientErrorResponse.
                Return New TuTNet_ClientErrorResponse(ConvertErrorResponseToString(message, ex))
            End Function
        End Class

    End Class

End Namespace
