Imports System.IO.Pipes
Imports System.Text
Imports System.ServiceProcess
Imports System.Threading
Imports LicenseClient.Core

Public Module ServiceConsoleHost

    Private ServiceName As String = "LicenseClientService"

    Private Service1 As Service1

    Dim ServiceEventLog As EventLog

    Private PipeServerThread As Thread

    Private pipeServer As NamedPipeServerStream
    Private Running As Boolean = False

    <STAThread()>
    Sub Main()
        Call StartServiceAndCommandLoop()

    End Sub

    '***************************************************************************************************
    '*                                   S    E    R    V    I    C    E                                *
    '***************************************************************************************************

    Private Sub StartServiceAndCommandLoop()
        Try
            Console.WriteLine("Starting Service From Console Executable Runner:")

            Service1 = New Service1
            ServiceEventLog = Service1.EventLog
            ServiceEventLog.EnableRaisingEvents = True
            AddHandler ServiceEventLog.EntryWritten, AddressOf ServiceEventLog_EntryWritten

            PipeServerThread = New Thread(AddressOf ServePipe)
            If CreatePipeServer() Then PipeServerThread.Start()
            Running = True

            Console.WriteLine("Enter any valid command to begin (eg. help)" & vbCrLf & "Enter the command 'exit' to exit.")

            Call ShowHelp()

            Do

                ' Read the next command entered at the console:
                Dim words As String() = Console.ReadLine().Split(" "c)

                ' Parse the command to relevant Onstart/Onstop/etc. calls
                If words.Length > 0 Then
                    ExecuteCommand(words)
                Else
                    Console.WriteLine("Please enter a command.")
                End If

                Console.WriteLine()

            Loop While Running
            ServiceEventLog.Dispose()
        Catch ex As Exception
            ' Show exception
            Console.WriteLine("Unexpected Error:")
            Console.WriteLine(String.Format("Message: {0}{1}", ex.Message, vbCrLf))
            Console.WriteLine("Please press any key to exit.")
            Console.ReadLine()
        End Try
    End Sub

    Private Sub ExecuteCommand(ByVal parameters As String())
        Dim commands As String() = Nothing
        Select Case parameters(0).ToLower()
            Case "help"
                Call ShowHelp()
            Case "start"
                ' Check if any paramter were sent
                If parameters.Length > 1 Then
                    ' Alocate new array so subitems are passed to service
                    ' with no problems.
                    ReDim commands(0 To parameters.Length - 2)
                    Array.ConstrainedCopy(parameters, 1, commands, 0, commands.Length)
                    Service1.Pub_OnStart(commands)
                Else
                    Service1.Pub_OnStart(Nothing)
                End If
            Case "stop"
                Service1.Pub_OnStop()
            Case "nc"
                If parameters.Length > 1 Then
                    Dim id As Integer
                    If Integer.TryParse(parameters(1), id) Then
                        Service1.Pub_OnCustomCommand(id)
                    Else
                        Console.WriteLine(String.Format("Command {0} not recognized.", parameters(1)))
                    End If
                Else
                    Console.WriteLine("We expect at least a second argument")
                End If
            Case "exit"
                Running = False
                Call StopService()
            Case Else
                Console.WriteLine("Command not recognized.")
        End Select
    End Sub

    Private Sub ServiceEventLog_EntryWritten(ByVal sender As Object, ByVal e As EntryWrittenEventArgs)
        If e.Entry.Source = ServiceName Then
            Console.WriteLine(String.Format("{0}   --   EventCenter   ---  {1}  ---  {2}", e.Entry.TimeWritten.ToString("dd-MM-yyyy hh:mm:ss"), e.Entry.Category, e.Entry.Message))
        End If
    End Sub

    '******************************************************************************************
    '                PIPE SERVER CLASS
    '******************************************************************************************
    Private Sub ShowHelp()
        Console.WriteLine(Service1.GetCommands())
    End Sub

    Private Sub StopService()
        Try
            Dim server As NamedPipeServerStream = pipeServer
            pipeServer = Nothing
            Dim tempClientPipe As NamedPipeClientStream = New NamedPipeClientStream("LicClientRunnerPipe")
            Using tempClientPipe
                ' Nobody accepts when "exit" came through the pipe itself: give up after a second.
                tempClientPipe.Connect(1000)
            End Using
            server.Dispose()
        Catch ex As Exception
            Console.WriteLine(String.Format("Utimate Catch Ex {0}", ex.Message))
        End Try
        PipeServerThread.Abort()
    End Sub

    Private Sub ServePipe()

        Do
            ' If pipe server disposed correctly by the abort process, I should then connect and receive a negative result
            Try
                pipeServer.WaitForConnection()
            Catch ex As Exception When pipeServer Is Nothing
                Exit Sub
            End Try

            If pipeServer Is Nothing Then
                Exit Sub
            End If

            Try
                While pipeServer.CanRead And pipeServer.IsConnected
                    Dim lengthBytes As Byte() = ReadPipeBytes(4)
                    If lengthBytes Is Nothing Then
                        Exit While
                    End If

                    Dim messageLength As Integer = BitConverter.ToInt32(lengthBytes, 0)
                    If messageLength < 0 Then
                        Exit While
                    End If

                    ' Read the message as it arrives instead of allocating the announced size up front
                    Dim messageBytes As Byte() = ReadPipeBytes(messageLength)
                    If messageBytes Is Nothing Then
                        Exit While
                    End If

                    Dim unicode As UnicodeEncoding = New UnicodeEncoding()
                    Dim command As String = unicode.GetString(messageBytes)

                    If command.Length > 0 Then
                        Console.WriteLine(String.Format("Pipe Command: {0}", command))
                        ExecuteCommand(command.Split())
                        pipeServer.Write(New Byte(0) {}, 0, 1)
                    End If
                End While

                pipeServer.Disconnect()

            Catch ex As ThreadAbortException ' "exit" sent through the pipe: StopService ends this thread
            Catch ex As Exception
                Console.WriteLine(String.Format("Listening Ex controlled: {0}", ex.ToString()))
                pipeServer?.Disconnect()
            End Try
        Loop
    End Sub

    Private Function ReadPipeBytes(ByVal count As Integer) As Byte()
        Dim buffer(Math.Min(count, 4096) - 1) As Byte
        Using received As New Global.System.IO.MemoryStream()
            While received.Length < count
                Dim read As Integer = pipeServer.Read(buffer, 0, CInt(Math.Min(buffer.Length, count - received.Length)))
                If read <= 0 Then
                    Return Nothing
                End If
                received.Write(buffer, 0, read)
            End While
            Return received.ToArray()
        End Using
    End Function

    Private Function CreatePipeServer() As Boolean
        Try
            pipeServer = New NamedPipeServerStream("LicClientRunnerPipe")
            Return True
        Catch ex As Exception
            Console.WriteLine(String.Format("Error Initialising Pipe Server: {0}", ex.Message))
        End Try

        Return False
    End Function

    Private Sub AbortServerThread()
        Try
            PipeServerThread.Abort()
        Catch ex As ThreadAbortException
            pipeServer.Disconnect()
            pipeServer.Close()
            pipeServer.Dispose()
            pipeServer = Nothing
            PipeServerThread = New Thread(AddressOf ServePipe)
            PipeServerThread.Start()
        End Try
    End Sub

End Module
