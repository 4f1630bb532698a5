' Entry point that reads command-line options into RuntimeOptions and then repeatedly runs the
' installer adapter's connection test. A passing test ends the loop. A failing test opens
' ResultsForm modally, and the test runs again only if the user chooses to test again. An
' exception thrown by the test itself is shown in a message box and ends the loop, while an
' exception thrown elsewhere in Main makes it return -1 instead of 0.
Imports LicenseAdapter.Installer

Module Startup

    <STAThread> _
    Public Function Main(ByVal args As String()) As Integer
        Try
            ParseArgs(args)

            ' Tracks whether any run failed, so the confirmation appears only when a retry
            ' succeeds; a success on the first run exits silently.
            Dim hadFailedTest As Boolean = False
            While True
                Dim testResults As Results(Of String) = Nothing
                Try
                    testResults = TestConnection()
                Catch ex As Exception
                    ' The full exception text is shown and the loop ends, and Main still returns
                    ' 0.
                    MessageBox.Show(ex.ToString(), "Test Connection Results", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit While
                End Try

                If testResults.Success Then
                    If hadFailedTest Then
                        MessageBox.Show("Everything looks good.", "Test Connection Results", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    Exit While
                Else
                    hadFailedTest = True

                    Dim stopTesting As Boolean = PopTestConnectionResultsWindow(testResults)

                    If stopTesting Then
                        Exit While
                    End If
                End If

            End While
            Return 0
        Catch
            Return -1
        End Try
    End Function

    Private Function PopTestConnectionResultsWindow(ByVal testResults As Results(Of String)) As Boolean
        Dim resultsWindow As New ResultsForm(testResults.AdditionalInfo, testResults.Log, testResults.Exceptions)
        resultsWindow.ShowDialog()
        Return resultsWindow.GetResult() = ResultsForm.FormResult.Tries
    End Function

    Private Function TestConnection() As Results(Of String)
        Dim adapter As New InstallerAdapter()
        Return adapter.TestConnection()
    End Function

    Private Sub ParseArgs(ByVal args As String())
        ' Default values
        RuntimeOptions.SetCaller("SyraLio")
        RuntimeOptions.SetAdapterName("LicenseAdapter")
        ' Defaults are set first so that any matching argument later in the list overrides them;
        ' the directory defaults to the executable's folder.
        RuntimeOptions.SetDirectoryPath(My.Application.Info.DirectoryPath)

        For Each arg As String In args
            ' Only the first two characters select the option, so "-c=Tool" and "-cx=Tool" both
            ' set the caller to "Tool", and unrecognised arguments are skipped.
            Dim argName As String = Left(arg, 2)
            Dim value As String
            Select Case argName
                Case "-c"
                    value = GetValue(arg)
                    If value.Length > 0 Then
                        RuntimeOptions.SetCaller(value)
                    End If
                    Continue For
                Case "-p"
                    value = GetValue(arg)
                    If value.Length > 0 Then
                        RuntimeOptions.SetDirectoryPath(value)
                    End If
                    Continue For
                Case "-n"
                    value = GetValue(arg)
                    If value.Length > 0 Then
                        RuntimeOptions.SetAdapterName(value)
                    End If
                    Continue For
            End Select
        Next
    End Sub

    Private Function GetValue(ByVal s As String) As String
        Dim parts As String() = s.Split("="c)
        ' An upper bound above zero means the string contained "=". For example, "-p=a=b" yields
        ' "a", while "-p=" and "-p" yield an empty string, which leaves the default unchanged.
        If parts.GetUpperBound(0) > 0 Then
            Return parts(1).Trim()
        Else
            Return String.Empty
        End If
    End Function

End Module
