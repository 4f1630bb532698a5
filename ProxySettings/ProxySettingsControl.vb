Imports LicenseClient.Proxy
Imports System.Configuration

''' <summary>
''' Windows Forms control that shows the proxy section of the application's exe configuration and
''' writes edits back, raising ProxyChanged after a successful save.
''' </summary>
Public NotInheritable Class ProxySettingsControl

#Region "Member Variables"

    ''' <summary>
    ''' Maps enum states to display strings and back; loading and saving must use the same mapping.
    ''' </summary>
    Private _enumLocalizer As ProxyStateNames = New ProxyStateNames()

#End Region

#Region "Public"

    Public Sub LoadSettings()
        ' Reads the section from the exe's own configuration file; if it is absent the user only
        ' sees an error box.
        Dim proxySection As AuthProxyConfig = DirectCast(ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).Sections(ConstProductAuthenticationConfiguration), AuthProxyConfig)
        If proxySection IsNot Nothing Then
            LoadProxy(proxySection)
        Else
            MessageBox.Show(ConstErrorLocalFileCorrupt, ConstTitleError, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

#End Region

#Region "Private"

    Private Function LoadProxy(ByVal proxySection As AuthProxyConfig) As AuthProxyConfig
        ' populate combo list with the proxy-association settings
        For Each state As AuthProxyConfig.UseProxyStates In [Enum].GetValues(GetType(AuthProxyConfig.UseProxyStates))
            ' Each combo list gets one entry per enum value and selects the one matching the
            ' stored setting; saving parses the selected text back through the same localizer.
            Dim presentationStr As String = Me._enumLocalizer.GetProxyStateName(state)
            Me.UseProxyComboBox.Items.Add(presentationStr)
            If state = proxySection.UseProxy Then
                Me.UseProxyComboBox.SelectedItem = presentationStr
            End If
        Next

        For Each state As AuthProxyConfig.UseCredentialsStates In
               [Enum].GetValues(GetType(AuthProxyConfig.UseCredentialsStates))
            Dim presentationStr As String = Me._enumLocalizer.GetCredentialsStateName(state)
            Me.UseCredentialsComboBox.Items.Add(presentationStr)
            If state = proxySection.UseCredentials Then
                Me.UseCredentialsComboBox.SelectedItem = presentationStr
            End If
        Next

        Me.ProxyUrlTextBox.Text = proxySection.ProxyURI.ToString()
        Me.UserNameTextBox.Text = proxySection.UserName
        ' A stored password is decrypted for display, and ProxyCipher throws if it can't be
        ' decrypted.
        If proxySection.Password IsNot Nothing Then
            Me.PasswordTextBox.Text = ProxyCipher.Decrypt(proxySection.Password)
        Else
            Me.PasswordTextBox.Text = String.Empty
        End If
        ' Always returns Nothing, and LoadSettings ignores the result.
        Return Nothing
    End Function

    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SaveButton.Click
        ' The configuration is opened afresh so that Save writes this object's section.
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Dim proxySection As AuthProxyConfig = DirectCast(config.Sections(ConstProductAuthenticationConfiguration), AuthProxyConfig)
        If proxySection Is Nothing Then
            MessageBox.Show(ConstErrorLocalFileCorrupt, ConstTitleError, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' update proxy section
        proxySection.UseProxy = Me._enumLocalizer.ParseProxyState(CStr( _
          Me.UseProxyComboBox.SelectedItem))
        proxySection.UseCredentials = Me._enumLocalizer.ParseCredentialsState(CStr( _
          Me.UseCredentialsComboBox.SelectedItem))
        Dim proxyUri As Uri = Nothing
        ' An address must be absolute; an empty one stays allowed, as for no proxy.
        If Uri.TryCreate(Me.ProxyUrlTextBox.Text, If(Me.ProxyUrlTextBox.Text.Length = 0, UriKind.Relative, UriKind.Absolute), proxyUri) Then
            proxySection.ProxyURI = proxyUri
        Else
            ' Returning here writes nothing to disk because Save has not run, though the combo
            ' values were already set on proxySection in memory.
            MessageBox.Show(ConstErrorNotWellFormedURI, ConstTitleError, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        proxySection.UserName = Me.UserNameTextBox.Text
        ' The password is stored only in encrypted form; an empty box is stored as an empty
        ' string.
        proxySection.Password = ProxyCipher.Encrypt(Me.PasswordTextBox.Text)

        ' save new settings
        config.Save(ConfigurationSaveMode.Modified)

        ' and propagate
        RaiseEvent ProxyChanged(Me, New EventArgs())
    End Sub

#End Region

#Region "Events"

    Public Delegate Sub SettingsSavedHandler(ByVal sender As Object, ByVal e As EventArgs)

    Public Event ProxyChanged As SettingsSavedHandler

    ''' <summary>
    ''' Subscribers run only after the modified section has been saved, never after a failed check.
    ''' </summary>
    Public Sub AddSavedHandler(handler As SettingsSavedHandler)
        AddHandler ProxyChanged, handler
    End Sub

    Public Sub RemoveSavedHandler(handler As SettingsSavedHandler)
        RemoveHandler ProxyChanged, handler
    End Sub

#End Region

End Class
