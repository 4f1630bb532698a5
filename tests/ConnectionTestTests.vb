Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports LicenseAdapter.Installer
Imports TCPCommunicator
Imports TuTNet

' The connection test program (ConnectionTest). A CommunicatorServer on a free port of 127.0.0.1
' plays the licence client service's side of the test-connection request.
Public Class ConnectionTestTests

    Private Class Answer
        Inherits Response
        Public Sub New(flag As Byte)
            MyBase.New(64, {flag}, 1, "alive", Nothing)
        End Sub
    End Class

    Private Class Refusal
        Inherits ErrorResponse
        Public Sub New(flag As Byte)
            MyBase.New(64, {flag}, 1, "refused")
        End Sub
    End Class

    ' Answers outer type 64 with flag 22 (test connection); refuses any other flag, or all.
    Private Class ServiceHandler
        Inherits MessageHandlerSpecific
        Public Caller As String
        Private ReadOnly refuseAll As Boolean

        Public Sub New(refuseAll As Boolean)
            MyBase.New(64, 1, 1, 1, 5000, Nothing)
            Me.refuseAll = refuseAll
        End Sub

        Protected Overrides Function HandleRequest(flags As Byte(), data As String, ByRef stream As Contracts.BaseProtocolStream, ByRef err As Exception) As ResponseBase
            Caller = data
            If refuseAll OrElse flags(0) <> 22 Then Return New Refusal(flags(0))
            Return New Answer(flags(0))
        End Function

        Protected Overrides Function HandleResponse(flags As Byte(), data As String, ByRef stream As Contracts.BaseProtocolStream, ByRef err As Exception) As ResponseBase
            Return Nothing
        End Function

        Protected Overrides Function HandleError(flags As Byte(), data As String, ByRef err As Exception) As ResponseBase
            Return Nothing
        End Function

        Protected Overrides Function CreateErrorResponse(message As String, ex As Exception) As ErrorResponse
            Return New Refusal(0)
        End Function
    End Class

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Private Shared Function StartService(port As Integer, handler As ServiceHandler) As CommunicatorServer
        Dim server As New CommunicatorServer(New TCPProtocolServer(IPAddress.Loopback, port, 5000),
                                             Sub(msg As String)
                                             End Sub,
                                             Sub(ex As Exception)
                                             End Sub)
        server.AddMsgHandler(handler)
        Task.Run(AddressOf server.RunServerAsync).Wait()
        Return server
    End Function

    ' Through Main against an answering service (silent exit 0). "{tmp}" is the temp folder.
    ' Empty values and arguments without "=" keep the defaults, short and unknown ones are
    ' ignored, the first two characters choose the switch, text after a second "=" is dropped.
    <Theory>
    <InlineData("-p={tmp}", "SyraLio", "LicenseAdapter")>
    <InlineData("-c=Acme|-n= Probe |-p={tmp}", "Acme", "Probe")>
    <InlineData("-c=|-n|x||-q=1|-cX=a=b|-p={tmp}", "a", "LicenseAdapter")>
    Public Sub MainParsesSwitchesAndExitsSilentlyWhenTheServiceAnswers(args As String, first As String, second As String)
        Dim tmp As String = Path.GetTempPath()
        Dim port As Integer = FreePort()
        Dim handler As New ServiceHandler(False)
        Global.My.MySettings.Default("ServicePort") = port
        Using server As CommunicatorServer = StartService(port, handler)
            Assert.Equal(0, Startup.Main(args.Replace("{tmp}", tmp).Split("|"c)))
        End Using
        Assert.Equal(first, RuntimeOptions.GetCaller())
        Assert.Equal(second, RuntimeOptions.GetAdapterName())
        Assert.Equal(tmp, RuntimeOptions.GetDirectoryPath())
        Assert.Equal(first, handler.Caller)
    End Sub

    ' What ParseArgs sets before any test runs.
    Private Shared Sub SetOptions()
        RuntimeOptions.SetCaller("SyraLio")
        RuntimeOptions.SetAdapterName("ConnectionTestTests")
        RuntimeOptions.SetDirectoryPath(Path.GetTempPath())
    End Sub

    ' An answer succeeds; a refusal is a failure with the service's error.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub TestConnectionSucceedsOnlyWhenTheServiceAnswers(refuse As Boolean)
        SetOptions()
        Dim port As Integer = FreePort()
        Dim adapter As New InstallerAdapter()
        adapter.Config.Port = port
        Dim result As Results(Of String)
        Using server As CommunicatorServer = StartService(port, New ServiceHandler(refuse))
            result = adapter.TestConnection()
        End Using
        Assert.Equal(Not refuse, result.Success)
        Assert.Equal(If(refuse, 1, 0), result.Exceptions.Count)
        Assert.Contains(port.ToString(), result.AdditionalInfo)
    End Sub

    <Fact>
    Public Sub TestConnectionWithoutListenerReportsTheConnectionError()
        SetOptions()
        Dim adapter As New InstallerAdapter()
        adapter.Config.Port = FreePort()
        Dim result As Results(Of String) = adapter.TestConnection()
        Assert.False(result.Success)
        Assert.IsType(Of SocketException)(Assert.Single(result.Exceptions).GetBaseException())
        Assert.Equal(2, result.Log.Count)
    End Sub

    ' "Test again" asks for another run, "Close" ends; the errors tab lists the inner errors.
    <Theory>
    <InlineData("btnContinue", ResultsForm.FormResult.Retry)>
    <InlineData("btnCancel", ResultsForm.FormResult.Tries)>
    Public Sub ResultsFormReportsTheButtonPressed(button As String, expected As ResultsForm.FormResult)
        Dim errors As New List(Of Exception) From {New Exception("outer", New SocketException(10061))}
        ' Late bound: the tests reference no Windows Forms.
        Dim form As Object = New ResultsForm("failed", New List(Of String) From {"line"}, errors)
        Dim listed As Integer = -1
        form.GetType().GetEvent("Shown").AddEventHandler(form, New EventHandler(
            Sub()
                listed = form.Controls.Find("listBoxErrors", True)(0).Items.Count
                form.Controls.Find(button, True)(0).PerformClick()
            End Sub))
        form.ShowDialog()
        Assert.Equal(expected, DirectCast(form.GetResult(), ResultsForm.FormResult))
        Assert.Equal(2, listed)
    End Sub

End Class
