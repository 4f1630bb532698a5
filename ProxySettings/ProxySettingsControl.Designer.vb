<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProxySettingsControl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.UseProxyLabel = New System.Windows.Forms.Label()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.UseProxyComboBox = New System.Windows.Forms.ComboBox()
        Me.UseCredentialsComboBox = New System.Windows.Forms.ComboBox()
        Me.CredentialsLabel = New System.Windows.Forms.Label()
        Me.ProxyUrlLabel = New System.Windows.Forms.Label()
        Me.UserNameLabel = New System.Windows.Forms.Label()
        Me.PasswordLabel = New System.Windows.Forms.Label()
        Me.ProxyUrlTextBox = New System.Windows.Forms.TextBox()
        Me.UserNameTextBox = New System.Windows.Forms.TextBox()
        Me.PasswordTextBox = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'lblUseProxy
        '
        Me.UseProxyLabel.AutoSize = True
        Me.UseProxyLabel.Location = New System.Drawing.Point(15, 16)
        Me.UseProxyLabel.Name = "lblUseProxy"
        Me.UseProxyLabel.Size = New System.Drawing.Size(33, 13)
        Me.UseProxyLabel.TabIndex = 0
        Me.UseProxyLabel.Text = "Proxy"
        '
        'btnSave
        '
        Me.SaveButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SaveButton.Location = New System.Drawing.Point(261, 145)
        Me.SaveButton.Name = "btnSave"
        Me.SaveButton.Size = New System.Drawing.Size(80, 33)
        Me.SaveButton.TabIndex = 1
        Me.SaveButton.Text = "&Save"
        Me.SaveButton.UseVisualStyleBackColor = True
        '
        'cmbUseProxyStates
        '
        Me.UseProxyComboBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UseProxyComboBox.FormattingEnabled = True
        Me.UseProxyComboBox.Location = New System.Drawing.Point(92, 13)
        Me.UseProxyComboBox.Name = "cmbUseProxyStates"
        Me.UseProxyComboBox.Size = New System.Drawing.Size(249, 21)
        Me.UseProxyComboBox.TabIndex = 2
        '
        'cmbUseCredentialsStates
        '
        Me.UseCredentialsComboBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UseCredentialsComboBox.FormattingEnabled = True
        Me.UseCredentialsComboBox.Location = New System.Drawing.Point(92, 40)
        Me.UseCredentialsComboBox.Name = "cmbUseCredentialsStates"
        Me.UseCredentialsComboBox.Size = New System.Drawing.Size(249, 21)
        Me.UseCredentialsComboBox.TabIndex = 4
        '
        'lblUseCredentials
        '
        Me.CredentialsLabel.AutoSize = True
        Me.CredentialsLabel.Location = New System.Drawing.Point(15, 43)
        Me.CredentialsLabel.Name = "lblUseCredentials"
        Me.CredentialsLabel.Size = New System.Drawing.Size(60, 13)
        Me.CredentialsLabel.TabIndex = 3
        Me.CredentialsLabel.Text = "Credentials"
        '
        'lblProxyURI
        '
        Me.ProxyUrlLabel.AutoSize = True
        Me.ProxyUrlLabel.Location = New System.Drawing.Point(15, 70)
        Me.ProxyUrlLabel.Name = "lblProxyURI"
        Me.ProxyUrlLabel.Size = New System.Drawing.Size(74, 13)
        Me.ProxyUrlLabel.TabIndex = 5
        Me.ProxyUrlLabel.Text = "Proxy Address"
        '
        'lblUserName
        '
        Me.UserNameLabel.AutoSize = True
        Me.UserNameLabel.Location = New System.Drawing.Point(15, 96)
        Me.UserNameLabel.Name = "lblUserName"
        Me.UserNameLabel.Size = New System.Drawing.Size(64, 13)
        Me.UserNameLabel.TabIndex = 6
        Me.UserNameLabel.Text = "User Name"
        '
        'lblPassword
        '
        Me.PasswordLabel.AutoSize = True
        Me.PasswordLabel.Location = New System.Drawing.Point(15, 122)
        Me.PasswordLabel.Name = "lblPassword"
        Me.PasswordLabel.Size = New System.Drawing.Size(50, 13)
        Me.PasswordLabel.TabIndex = 7
        Me.PasswordLabel.Text = "Password"
        '
        'txtProxyURI
        '
        Me.ProxyUrlTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProxyUrlTextBox.Location = New System.Drawing.Point(92, 67)
        Me.ProxyUrlTextBox.Name = "txtProxyURI"
        Me.ProxyUrlTextBox.Size = New System.Drawing.Size(249, 20)
        Me.ProxyUrlTextBox.TabIndex = 8
        '
        'txtUserName
        '
        Me.UserNameTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.UserNameTextBox.Location = New System.Drawing.Point(92, 93)
        Me.UserNameTextBox.Name = "txtUserName"
        Me.UserNameTextBox.Size = New System.Drawing.Size(249, 20)
        Me.UserNameTextBox.TabIndex = 9
        '
        'txtPassword
        '
        Me.PasswordTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PasswordTextBox.Location = New System.Drawing.Point(92, 119)
        Me.PasswordTextBox.Name = "txtPassword"
        Me.PasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PasswordTextBox.Size = New System.Drawing.Size(249, 20)
        Me.PasswordTextBox.TabIndex = 10
        '
        'Proxy
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.PasswordTextBox)
        Me.Controls.Add(Me.UserNameTextBox)
        Me.Controls.Add(Me.ProxyUrlTextBox)
        Me.Controls.Add(Me.PasswordLabel)
        Me.Controls.Add(Me.UserNameLabel)
        Me.Controls.Add(Me.ProxyUrlLabel)
        Me.Controls.Add(Me.CredentialsLabel)
        Me.Controls.Add(Me.UseCredentialsComboBox)
        Me.Controls.Add(Me.UseProxyComboBox)
        Me.Controls.Add(Me.SaveButton)
        Me.Controls.Add(Me.UseProxyLabel)
        Me.MinimumSize = New System.Drawing.Size(350, 185)
        Me.Name = "Proxy"
        Me.Size = New System.Drawing.Size(350, 185)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents UseProxyLabel As System.Windows.Forms.Label
    Friend WithEvents SaveButton As System.Windows.Forms.Button
    Friend WithEvents UseProxyComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents UseCredentialsComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents CredentialsLabel As System.Windows.Forms.Label
    Friend WithEvents ProxyUrlLabel As System.Windows.Forms.Label
    Friend WithEvents UserNameLabel As System.Windows.Forms.Label
    Friend WithEvents PasswordLabel As System.Windows.Forms.Label
    Friend WithEvents ProxyUrlTextBox As System.Windows.Forms.TextBox
    Friend WithEvents UserNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PasswordTextBox As System.Windows.Forms.TextBox

End Class
