Partial Public NotInheritable Class ResultsForm

    Private defaultMessage As String, errors As IList(Of Exception), logLines As IList(Of String)
    Private buttonState As FormResult

    Public Sub New(ByVal message As String, ByVal logLines As IList(Of String), ByVal errors As IList(Of Exception))
        Me.InitializeComponent()
        Me.defaultMessage = message
        Me.logLines = logLines
        Me.errors = errors
        ' The state is set to FormResult.Tries before SetButtonText runs, so the button text
        ' matches it.
        Me.buttonState = FormResult.Tries
        Me.SetButtonText()
    End Sub

End Class
