<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public NotInheritable Class MainForm
    Inherits Form

    Friend WithEvents MainControl As ProxySettingsControl

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.MainControl = New ProxySettingsControl()
        Me.SuspendLayout()
        '
        'MainControl
        '
        Me.MainControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MainControl.Location = New System.Drawing.Point(0, 0)
        Me.MainControl.MinimumSize = New System.Drawing.Size(350, 185)
        Me.MainControl.Name = StringResolver.dj(427204291)
        Me.MainControl.Size = New System.Drawing.Size(352, 189)
        Me.MainControl.TabIndex = 0
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(352, 189)
        Me.Controls.Add(Me.MainControl)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(368, 228)
        Me.Name = StringResolver.dj(427204318)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = StringResolver.dj(427204387)
        Me.ResumeLayout(False)

    End Sub
End Class
