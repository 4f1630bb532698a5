Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Pipes
Imports System.Text

' The service runner (LicenseClientRunner) with the licence client service (Service1), run as the README
' starts it: under Mono with a file-backed event log, whose entries the runner echoes.
Public Class ServiceRunnerTests
    Implements IDisposable

    Private runner As Process
    Private ReadOnly lines As New BlockingCollection(Of String)
    Private ReadOnly logDir As String = Path.Combine(Path.GetTempPath(), "lcs-eventlog-" & Guid.NewGuid().ToString("N"))

    Private Sub StartRunner()
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LicenseClientRunner.exe") & """")
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & logDir
        runner = Process.Start(info)
        AddHandler runner.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then lines.Add(e.Data)
        runner.BeginOutputReadLine()
    End Sub

    ' The first output line holding text, Nothing when none comes within 20 seconds.
    Private Function WaitForLine(text As String) As String
        Dim line As String = Nothing
        While lines.TryTake(line, 20000)
            If line.Contains(text) Then Return line
        End While
        Return Nothing
    End Function

    ' "exit" ends the runner with code 0.
    Private Sub ExitRunner()
        runner.StandardInput.WriteLine("exit")
        Assert.True(runner.WaitForExit(20000))
        Assert.Equal(0, runner.ExitCode)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If runner IsNot Nothing AndAlso Not runner.HasExited Then runner.Kill()
        If Directory.Exists(logDir) Then Directory.Delete(logDir, True)
    End Sub

    ' Sends a command through LicClientRunnerPipe (Int32 length, UTF-16 text) and returns the
    ' answer byte; a client that does not wait for it leaves at once and gets -1.
    Private Shared Function SendThroughPipe(command As String, Optional waitForAnswer As Boolean = True) As Integer
        Using client As New NamedPipeClientStream("LicClientRunnerPipe")
            client.Connect(20000)
            Dim text As Byte() = Encoding.Unicode.GetBytes(command)
            client.Write(BitConverter.GetBytes(text.Length), 0, 4)
            client.Write(text, 0, text.Length)
            Return If(waitForAnswer, client.ReadByte(), -1)
        End Using
    End Function

    ' A command sent through the pipe runs and is answered with one byte.
    <Fact>
    Public Sub PipeCommandRunsAndIsAnsweredWithOneByte()
        StartRunner()
        Assert.Equal(0, SendThroughPipe("nc x"))
        Assert.NotNull(WaitForLine("Command x not recognized."))
        ExitRunner()
    End Sub

    ' A client gone before its answer is written: the runner goes on serving the pipe.
    <Fact>
    Public Sub PipeServesOnAfterAClientLeftEarly()
        StartRunner()
        SendThroughPipe("start a b", waitForAnswer:=False)
        Assert.NotNull(WaitForLine("Startup Failed."))
        Assert.Equal(0, SendThroughPipe("nc x"))
        ExitRunner()
    End Sub

    ' "start a b" reaches ClientBootstrapper's host check, which no build here passes; the
    ' service writes the failure and its cause to its event log and the runner echoes it.
    <Fact>
    Public Sub StartFailsAtTheHostCheck()
        StartRunner()
        runner.StandardInput.WriteLine("start a b")
        Dim line As String = WaitForLine("---  Startup Failed.")
        Assert.NotNull(line)
        Assert.EndsWith("Startup Failed. Cause: Assembly Location Check Failed.", line)
        ExitRunner()
    End Sub

End Class
