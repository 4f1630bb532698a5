' Hosts the settings control. The constructor loads the settings and subscribes to the saved
' notification. A save then shows a confirmation and closes the form, and the closing step
' unsubscribes the handler.
Partial Public NotInheritable Class MainForm

    Public Sub New()
        MyBase.New()

        InitializeComponent()
        MainControl.LoadSettings()
        MainControl.AddSavedHandler(New ProxySettingsControl.SettingsSavedHandler(AddressOf OnSettingsSaved))
    End Sub

    Private Sub OnSettingsSaved(ByVal sender As Object, ByVal e As EventArgs)
        MessageBox.Show(String.Format(StringResolver.dj(427204357), StringResolver.dj(427202961)), String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        ' Close raises Closing, so MainForm_Closing runs and removes this handler.
        Close()
    End Sub

    Private Sub MainForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        MainControl.RemoveSavedHandler(New ProxySettingsControl.SettingsSavedHandler(AddressOf OnSettingsSaved))
    End Sub
End Class
