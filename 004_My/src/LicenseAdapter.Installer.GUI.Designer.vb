<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public NotInheritable Class ResultsForm
    Inherits System.Windows.Forms.Form

    Private disposing As System.ComponentModel.IContainer

    Private label1 As Label, lblTitle As Label, lblMessage As Label, lblDetailsAndLogInfo As Label
    Private lnkLogFilePath As LinkLabel, lblErrors As Label
    Private tabControl1 As TabControl, tabPageDetailedError As TabPage
    Private listBoxErrors As ListView, tabPageLog As TabPage
    Private listViewLog As ListView, btnContinue As Button, btnCancel As Button

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not (Me.disposing Is Nothing) Then
                Me.disposing.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
