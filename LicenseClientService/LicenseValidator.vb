' Checks a license request against a remote WCF service and, on success, returns the licensee
' identifier. TryValidate gets a duplex session from MakeRequest and connects it. It then signs
' the request payload, encrypts the signature together with the session id, sends it, decrypts the
' reply and parses the licensee id from the clear text. Failures along the way are logged to the
' mail target and give a False result instead of an exception. A CertificateAuthenticator does the
' crypto work for one call and reports each failure through a LicenseException variable that is
' checked after every step.
Imports System.Net
Imports System.ServiceModel
Imports TuTLogger
Imports LicenseClient.Core.ServiceReference1

Friend NotInheritable Class LicenseValidator
    Private log As Logger
    Private Shared knownErrorResponses As List(Of String) = New List(Of String) From {StringTable.GetString(1223377320), StringTable.GetString(1223377337), StringTable.GetString(1223377295), StringTable.GetString(1223377309), StringTable.GetString(1223377299), StringTable.GetString(1223377023)}

    Friend Sub New(logger As Logger)
        Me.log = logger.CreateSubLogger(StringTable.GetString(1223376975), 0)
    End Sub

    ''' <summary>
    ''' Returns True only when every step succeeds. Only that path assigns strLicenseeId, so on
    ''' False the caller's value is left as it was.
    ''' </summary>
    Friend Function TryValidate(ByRef strLicenseeId As String, lscn As LicenseRequest) As Boolean
        Try
            Dim cp As CertificateAuthenticator
            Dim cryptoError As LicenseException
            Dim ws As ServiceSession
            Dim strRawCrypted As String
            Dim strClearText As String
            Dim handler As ServerCallbackHandler
            Dim logFile As String
            Dim msgResponse As String
            Dim strRequest As String
            Dim reqInfo As String
            Dim licenseeId As String
            Try
                ' A missing endpoint is logged with its collected messages, and any other failure
                ' is logged with the exception. Both return before any connection or crypto work.
                ws = MakeRequest()
            Catch wsEx As EndpointNotFoundException
                log.Log(Level.Error, Target.Mail, 2, Nothing, String.Format(StringTable.GetString(1223376976), StringTable.GetString(1223376899), ExceptionHelper.CollectAllMessages(wsEx)), String.Empty, String.Empty, String.Empty)
                Return False
            Catch exVendor As Exception
                log.Log(Level.Error, Target.Mail, 2, exVendor, StringTable.GetString(1223376916), String.Empty, String.Empty, String.Empty)
                Return False
            End Try
            logFile = IO.Path.Combine(My.Application.Info.DirectoryPath, StringTable.GetString(1223379580), StringTable.GetString(1223379523))
            ' Builds the authenticator from a log file path under the application directory, a
            ' configuration setting and the session's server certificate. Its callback sends
            ' messages to the console target at Info level.
            cp = New CertificateAuthenticator(logFile, ConfigProvider.GetSetting(StringTable.GetString(1223379497)), ws.GetServerCertificate(), Sub(message As String)
                                                                                                                                                   log.Log(Level.Info, Target.Console, 0, Nothing, message, String.Empty, String.Empty, String.Empty)
                                                                                                                                               End Sub)
            If Not ws.Connect() Then
                log.Log(Level.Error, Target.Mail, 2, Nothing, StringTable.GetString(1223377149), String.Empty, String.Empty, String.Empty)
                ws.Disconnect()
                Return False
            End If

            ' Cleared before the first crypto call, because the code treats a non-Nothing value
            ' after any call as that call's failure.
            cryptoError = Nothing
            msgResponse = cp.Sign(lscn.GetPayload(), cryptoError)
            If cryptoError IsNot Nothing Then
                log.Log(Level.Error, Target.Mail, 2, cp.ToException(cryptoError), StringTable.GetString(1223377093), String.Empty, String.Empty, String.Empty)
                Return False
            End If
            strRequest = cp.Encrypt(String.Format(StringTable.GetString(1223377060), ws.GetSessionId(), msgResponse), cryptoError)
            If cryptoError IsNot Nothing Then
                log.Log(Level.Error, Target.Mail, 2, cp.ToException(cryptoError), StringTable.GetString(1223377082), String.Empty, String.Empty, String.Empty)
                Return False
            End If

            strRawCrypted = String.Empty
            ' This cast depends on MakeRequest returning a ServerCallbackHandler as the
            ' ServiceSession.
            handler = DirectCast(ws, ServerCallbackHandler)
            ' Taken before sending so that the error log can show the session id and client state
            ' both before and after a failure.
            reqInfo = String.Format(StringTable.GetString(1223377050), handler.GetSessionId(), handler.GetClient().State.ToString())
            Try
                strRawCrypted = ws.SendRequest(strRequest)
                ' Once a request has been sent, the session is disconnected on both the success
                ' path and the exception path.
                ws.Disconnect()
            Catch ex As Exception
                Dim errInfo As String = String.Format(StringTable.GetString(1223377783), reqInfo, handler.GetSessionId(), handler.GetClient().State.ToString())
                log.Log(Level.Error, Target.Mail, 2, ex, StringTable.GetString(1223377710), errInfo, ExceptionFormatter.FormatException(ex), String.Empty)
                ws.Disconnect()
                Return False
            End Try

            strClearText = cp.Decrypt(strRawCrypted, cryptoError)
            If cryptoError IsNot Nothing Then
                ' Only a reply shorter than 16 characters that exactly matches a list entry is
                ' logged with its raw text. A longer reply skips the lookup and gets the generic
                ' message.
                If strRawCrypted.Length < 16 AndAlso knownErrorResponses.Contains(strRawCrypted) Then
                    log.Log(Level.Error, Target.Mail, 2, cp.ToException(cryptoError), String.Format(StringTable.GetString(1223377675), strRawCrypted), String.Empty, String.Empty, String.Empty)
                    Return False
                End If
                log.Log(Level.Error, Target.Mail, 2, cp.ToException(cryptoError), StringTable.GetString(1223377901), String.Empty, String.Empty, String.Empty)
                Return False
            End If

            ' Even a reply that decrypts counts as a refusal when it equals one of these three
            ' clear-text values.
            If strClearText = StringTable.GetString(1223377868) _
              Or strClearText = StringTable.GetString(1223377862) _
              Or strClearText = StringTable.GetString(1223377023) Then
                log.Log(Level.Error, Target.Mail, 2, Nothing, String.Format(StringTable.GetString(1223377880), strClearText), String.Empty, String.Empty, String.Empty)
                Return False
            End If

            licenseeId = cp.ParseLicenseeId(strClearText, cryptoError)

            If cryptoError IsNot Nothing Then
                log.Log(Level.Error, Target.Mail, 2, cp.ToException(cryptoError), StringTable.GetString(1223377826), String.Empty, String.Empty, String.Empty)
                Return False
            End If

            strLicenseeId = licenseeId
            Return True

        Catch sEx As LoadException
            ' A LoadException is logged with its exception object, while other unexpected
            ' exceptions are logged with the message only.
            log.Log(Level.Error, Target.Mail, 2, sEx, StringTable.GetString(1223377794), String.Empty, String.Empty, String.Empty)
            Return False
        Catch ex As Exception
            log.Log(Level.Error, Target.Mail, 2, Nothing, StringTable.GetString(1223377521), String.Empty, String.Empty, String.Empty)
            Return False
        End Try
    End Function

    Private Function MakeRequest() As ServiceSession
        ' Sets TLS 1.2 process-wide before the client is built, which also affects other
        ' ServicePointManager connections in the process.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim cbf As ServerCallbackHandler = New ServerCallbackHandler()
        ' Wraps the handler in an InstanceContext so the duplex client can deliver server
        ' callbacks to it.
        Dim ccallback As InstanceContext = New InstanceContext(cbf)
        Dim client As Wcf_ServerClient = New Wcf_ServerClient(ccallback)
        cbf.Attach(client, 30000)
        Return cbf
    End Function
End Class
