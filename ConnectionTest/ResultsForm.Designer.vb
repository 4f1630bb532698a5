<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public NotInheritable Class ResultsForm
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Private label1 As Label, lblTitle As Label, lblMessage As Label, lblDetailsAndLogInfo As Label
    Private lnkLogFilePath As LinkLabel, lblErrors As Label
    Private tabControl1 As TabControl, tabPageDetailedError As TabPage
    Private listBoxErrors As ListView, tabPageLog As TabPage
    Private listViewLog As ListView, btnContinue As Button, btnCancel As Button

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not (Me.components Is Nothing) Then
                Me.components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.label1 = New Label()
        Me.lblTitle = New Label()
        Me.lblMessage = New Label()
        Me.lblErrors = New Label()
        Me.lblDetailsAndLogInfo = New Label()
        Me.lnkLogFilePath = New LinkLabel()
        Me.tabControl1 = New TabControl()
        Me.tabPageDetailedError = New TabPage()
        Me.listBoxErrors = New ListView()
        Me.tabPageLog = New TabPage()
        Me.listViewLog = New ListView()
        Me.btnContinue = New Button()
        Me.btnCancel = New Button()
        Me.tabControl1.SuspendLayout()
        Me.tabPageDetailedError.SuspendLayout()
        Me.tabPageLog.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.Font = New Font(Me.Font, FontStyle.Bold)
        Me.lblTitle.Location = New Point(12, 9)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New Size(560, 20)
        Me.lblTitle.Text = "Connection to the licence client service"
        '
        'label1
        '
        Me.label1.BorderStyle = BorderStyle.Fixed3D
        Me.label1.Location = New Point(12, 32)
        Me.label1.Name = "label1"
        Me.label1.Size = New Size(560, 2)
        '
        'lblMessage
        '
        Me.lblMessage.Location = New Point(12, 42)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New Size(560, 40)
        '
        'lblErrors
        '
        Me.lblErrors.Location = New Point(12, 86)
        Me.lblErrors.Name = "lblErrors"
        Me.lblErrors.Size = New Size(560, 20)
        '
        'lblDetailsAndLogInfo
        '
        Me.lblDetailsAndLogInfo.Location = New Point(12, 110)
        Me.lblDetailsAndLogInfo.Name = "lblDetailsAndLogInfo"
        Me.lblDetailsAndLogInfo.Size = New Size(560, 20)
        Me.lblDetailsAndLogInfo.Text = "Details below; the log is also written to this file:"
        '
        'lnkLogFilePath
        '
        Me.lnkLogFilePath.Location = New Point(12, 132)
        Me.lnkLogFilePath.Name = "lnkLogFilePath"
        Me.lnkLogFilePath.Size = New Size(560, 20)
        '
        'listBoxErrors
        '
        Me.listBoxErrors.Columns.Add("Error", 160)
        Me.listBoxErrors.Columns.Add("Message", 380)
        Me.listBoxErrors.Dock = DockStyle.Fill
        Me.listBoxErrors.FullRowSelect = True
        Me.listBoxErrors.Name = "listBoxErrors"
        Me.listBoxErrors.View = View.Details
        '
        'listViewLog
        '
        Me.listViewLog.Columns.Add("Log", 540)
        Me.listViewLog.Dock = DockStyle.Fill
        Me.listViewLog.FullRowSelect = True
        Me.listViewLog.Name = "listViewLog"
        Me.listViewLog.View = View.Details
        '
        'tabPageDetailedError
        '
        Me.tabPageDetailedError.Controls.Add(Me.listBoxErrors)
        Me.tabPageDetailedError.Name = "tabPageDetailedError"
        Me.tabPageDetailedError.Text = "Errors"
        '
        'tabPageLog
        '
        Me.tabPageLog.Controls.Add(Me.listViewLog)
        Me.tabPageLog.Name = "tabPageLog"
        Me.tabPageLog.Text = "Log"
        '
        'tabControl1
        '
        Me.tabControl1.Controls.Add(Me.tabPageDetailedError)
        Me.tabControl1.Controls.Add(Me.tabPageLog)
        Me.tabControl1.Location = New Point(12, 158)
        Me.tabControl1.Name = "tabControl1"
        Me.tabControl1.SelectedIndex = 0
        Me.tabControl1.Size = New Size(560, 240)
        '
        'btnContinue
        '
        Me.btnContinue.Location = New Point(356, 410)
        Me.btnContinue.Name = "btnContinue"
        Me.btnContinue.Size = New Size(105, 26)
        AddHandler Me.btnContinue.Click, AddressOf Me.btnContinue_Click
        '
        'btnCancel
        '
        Me.btnCancel.Location = New Point(467, 410)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New Size(105, 26)
        AddHandler Me.btnCancel.Click, AddressOf Me.btnCancel_Click
        '
        'ResultsForm
        '
        Me.AcceptButton = Me.btnContinue
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New Size(584, 448)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.lblErrors)
        Me.Controls.Add(Me.lblDetailsAndLogInfo)
        Me.Controls.Add(Me.lnkLogFilePath)
        Me.Controls.Add(Me.tabControl1)
        Me.Controls.Add(Me.btnContinue)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ResultsForm"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Text = "Test Connection Results"
        AddHandler Me.Load, AddressOf Me.ResultsForm_Load
        AddHandler Me.lnkLogFilePath.LinkClicked, AddressOf Me.lnkLogFilePath_LinkClicked
        Me.tabPageLog.ResumeLayout(False)
        Me.tabPageDetailedError.ResumeLayout(False)
        Me.tabControl1.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub

End Class
