' Modal dialog that shows the outcome of a failed connection test: a message, the exceptions and
' the log lines, plus a link to the installer adapter's log file. The constructor only stores
' these values and the Load handler renders them. Each button records a FormResult and closes the
' form, and the caller reads that choice through GetResult after ShowDialog returns.
Partial Public NotInheritable Class ResultsForm

    Private defaultMessage As String, errors As IList(Of Exception), logLines As IList(Of String)
    Private buttonState As FormResult

    Public Sub New(ByVal message As String, ByVal logLines As IList(Of String), ByVal errors As IList(Of Exception))
        Me.InitializeComponent()
        Me.defaultMessage = message
        Me.logLines = logLines
        Me.errors = errors
        ' Starting as Tries means closing the window without either button also reads as Tries,
        ' which Startup treats as a request to stop testing.
        Me.buttonState = FormResult.Tries
        Me.SetButtonText()
    End Sub

    ''' <summary>What the user chose: Tries ends the program, Retry runs the test again.</summary>
    Public Enum FormResult
        Tries
        Retry
    End Enum

    Public Function GetResult() As FormResult
        Return Me.buttonState
    End Function

    Private Sub SetButtonText()
        Me.btnContinue.Text = "Test again"
        ' This is only called from the constructor, after the state has just been set to Tries, so
        ' the cancel button shows "Close".
        Me.btnCancel.Text = If(Me.buttonState = FormResult.Tries, "Close", "Cancel")
    End Sub

    ''' <summary>Fills the message, the errors tab (each exception with its inner ones) and the log tab.</summary>
    Private Sub ResultsForm_Load(ByVal sender As Object, ByVal e As EventArgs)
        Me.lblMessage.Text = Me.defaultMessage
        Me.lnkLogFilePath.Text = LicenseAdapter.Installer.InstallerAdapter.LogFilePath()
        ' A Nothing list counts as zero errors and leaves the errors list empty.
        Dim errorCount As Integer = If(Me.errors Is Nothing, 0, Me.errors.Count)
        Me.lblErrors.Text = String.Format("{0} error(s) occurred.", errorCount)
        If Me.errors IsNot Nothing Then
            For Each ex As Exception In Me.errors
                Dim level As String = String.Empty
                While ex IsNot Nothing
                    Me.listBoxErrors.Items.Add(New ListViewItem(New String() {level & ex.GetType().Name, ex.Message}))
                    ' Each nested inner exception is indented two more spaces, so an exception
                    ' wrapping one inner exception yields two rows, the second prefixed with two
                    ' spaces.
                    level &= "  "
                    ex = ex.InnerException
                End While
            Next
        End If
        If Me.logLines IsNot Nothing Then
            For Each line As String In Me.logLines
                Me.listViewLog.Items.Add(line)
            Next
        End If
    End Sub

    Private Sub btnContinue_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.buttonState = FormResult.Retry
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        Me.buttonState = FormResult.Tries
        Me.Close()
    End Sub

    Private Sub lnkLogFilePath_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs)
        Process.Start(Me.lnkLogFilePath.Text)
    End Sub

End Class
