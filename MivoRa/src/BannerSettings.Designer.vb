<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BannerSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BannerSettings))
        Me.TextFileImportSettingsButton = New System.Windows.Forms.Button()
        Me.LogRTF = New System.Windows.Forms.RichTextBox()
        Me.FaceImportSettingsButton = New System.Windows.Forms.Button()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.ServiceWorkNowButton = New System.Windows.Forms.Button()
        Me.ServiceRunningStatusLabel = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ServiceStopButton = New System.Windows.Forms.Button()
        Me.ServiceStartButton = New System.Windows.Forms.Button()
        Me.ServiceTimer = New System.Windows.Forms.Timer(Me.components)
        Me.ManageLicensesLink = New System.Windows.Forms.LinkLabel()
        Me.SiteLink = New System.Windows.Forms.LinkLabel()
        Me.svc = New System.ServiceProcess.ServiceController("GalderoBannerInterface")
        Me.ErrorEmailerSettings = New System.Windows.Forms.Button()
        Me.TextFileImportConfiguredLabel = New System.Windows.Forms.Label()
        Me.FaceImportConfiguredLabel = New System.Windows.Forms.Label()
        Me.ErrorEmailerConfiguredLabel = New System.Windows.Forms.Label()
        Me.Panel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'TextFileImportSettingsButton
        '
        Me.TextFileImportSettingsButton.Location = New System.Drawing.Point(16, 16)
        Me.TextFileImportSettingsButton.Name = "TextFileImportSettingsButton"
        Me.TextFileImportSettingsButton.Size = New System.Drawing.Size(136, 23)
        Me.TextFileImportSettingsButton.TabIndex = 0
        Me.TextFileImportSettingsButton.Text = "Text File Import Settings"
        Me.TextFileImportSettingsButton.UseVisualStyleBackColor = True
        '
        'LogRTF
        '
        Me.LogRTF.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LogRTF.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.LogRTF.Location = New System.Drawing.Point(8, 128)
        Me.LogRTF.Name = "LogRTF"
        Me.LogRTF.Size = New System.Drawing.Size(683, 240)
        Me.LogRTF.TabIndex = 5
        Me.LogRTF.Text = ""
        '
        'FaceImportSettingsButton
        '
        Me.FaceImportSettingsButton.Location = New System.Drawing.Point(16, 48)
        Me.FaceImportSettingsButton.Name = "FaceImportSettingsButton"
        Me.FaceImportSettingsButton.Size = New System.Drawing.Size(135, 23)
        Me.FaceImportSettingsButton.TabIndex = 1
        Me.FaceImportSettingsButton.Text = "Face Import Settings"
        Me.FaceImportSettingsButton.UseVisualStyleBackColor = True
        Me.FaceImportSettingsButton.Visible = False
        '
        'Panel3
        '
        Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel3.Controls.Add(Me.ServiceWorkNowButton)
        Me.Panel3.Controls.Add(Me.ServiceRunningStatusLabel)
        Me.Panel3.Controls.Add(Me.Label1)
        Me.Panel3.Controls.Add(Me.ServiceStopButton)
        Me.Panel3.Controls.Add(Me.ServiceStartButton)
        Me.Panel3.Location = New System.Drawing.Point(360, 16)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(320, 88)
        Me.Panel3.TabIndex = 3
        '
        'ServiceWorkNowButton
        '
        Me.ServiceWorkNowButton.Location = New System.Drawing.Point(184, 48)
        Me.ServiceWorkNowButton.Name = "ServiceWorkNowButton"
        Me.ServiceWorkNowButton.Size = New System.Drawing.Size(75, 23)
        Me.ServiceWorkNowButton.TabIndex = 6
        Me.ServiceWorkNowButton.Text = "Work Now"
        Me.ServiceWorkNowButton.UseVisualStyleBackColor = True
        '
        'ServiceRunningStatusLabel
        '
        Me.ServiceRunningStatusLabel.AutoSize = True
        Me.ServiceRunningStatusLabel.Location = New System.Drawing.Point(64, 8)
        Me.ServiceRunningStatusLabel.Name = "ServiceRunningStatusLabel"
        Me.ServiceRunningStatusLabel.Size = New System.Drawing.Size(16, 13)
        Me.ServiceRunningStatusLabel.TabIndex = 5
        Me.ServiceRunningStatusLabel.Text = "..."
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(8, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(50, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Service"
        '
        'ServiceStopButton
        '
        Me.ServiceStopButton.Location = New System.Drawing.Point(88, 48)
        Me.ServiceStopButton.Name = "ServiceStopButton"
        Me.ServiceStopButton.Size = New System.Drawing.Size(75, 23)
        Me.ServiceStopButton.TabIndex = 1
        Me.ServiceStopButton.Text = "Stop"
        Me.ServiceStopButton.UseVisualStyleBackColor = True
        '
        'ServiceStartButton
        '
        Me.ServiceStartButton.BackColor = System.Drawing.SystemColors.Control
        Me.ServiceStartButton.Location = New System.Drawing.Point(8, 48)
        Me.ServiceStartButton.Name = "ServiceStartButton"
        Me.ServiceStartButton.Size = New System.Drawing.Size(75, 23)
        Me.ServiceStartButton.TabIndex = 0
        Me.ServiceStartButton.Text = "Start"
        Me.ServiceStartButton.UseVisualStyleBackColor = True
        '
        'ServiceTimer
        '
        Me.ServiceTimer.Enabled = True
        Me.ServiceTimer.Interval = 1000
        '
        'ManageLicensesLink
        '
        Me.ManageLicensesLink.AutoSize = True
        Me.ManageLicensesLink.Location = New System.Drawing.Point(8, 112)
        Me.ManageLicensesLink.Name = "ManageLicensesLink"
        Me.ManageLicensesLink.Size = New System.Drawing.Size(91, 13)
        Me.ManageLicensesLink.TabIndex = 3
        Me.ManageLicensesLink.TabStop = True
        Me.ManageLicensesLink.Text = "Manage Licenses"
        '
        'SiteLink
        '
        Me.SiteLink.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SiteLink.AutoSize = True
        Me.SiteLink.Location = New System.Drawing.Point(600, 112)
        Me.SiteLink.Name = "SiteLink"
        Me.SiteLink.Size = New System.Drawing.Size(94, 13)
        Me.SiteLink.TabIndex = 4
        Me.SiteLink.TabStop = True
        Me.SiteLink.Tag = "http://productsite.example"
        Me.SiteLink.Text = "productsite.example"
        '
        'ErrorEmailerSettings
        '
        Me.ErrorEmailerSettings.Location = New System.Drawing.Point(16, 80)
        Me.ErrorEmailerSettings.Name = "ErrorEmailerSettings"
        Me.ErrorEmailerSettings.Size = New System.Drawing.Size(136, 23)
        Me.ErrorEmailerSettings.TabIndex = 2
        Me.ErrorEmailerSettings.Text = "Error Emailer Settings"
        Me.ErrorEmailerSettings.UseVisualStyleBackColor = True
        '
        'TextFileImportConfiguredLabel
        '
        Me.TextFileImportConfiguredLabel.AutoSize = True
        Me.TextFileImportConfiguredLabel.Location = New System.Drawing.Point(160, 24)
        Me.TextFileImportConfiguredLabel.Name = "TextFileImportConfiguredLabel"
        Me.TextFileImportConfiguredLabel.Size = New System.Drawing.Size(78, 13)
        Me.TextFileImportConfiguredLabel.TabIndex = 11
        Me.TextFileImportConfiguredLabel.Text = "Not Configured"
        '
        'FaceImportConfiguredLabel
        '
        Me.FaceImportConfiguredLabel.AutoSize = True
        Me.FaceImportConfiguredLabel.Location = New System.Drawing.Point(160, 56)
        Me.FaceImportConfiguredLabel.Name = "FaceImportConfiguredLabel"
        Me.FaceImportConfiguredLabel.Size = New System.Drawing.Size(78, 13)
        Me.FaceImportConfiguredLabel.TabIndex = 11
        Me.FaceImportConfiguredLabel.Text = "Not Configured"
        Me.FaceImportConfiguredLabel.Visible = False
        '
        'ErrorEmailerConfiguredLabel
        '
        Me.ErrorEmailerConfiguredLabel.AutoSize = True
        Me.ErrorEmailerConfiguredLabel.Location = New System.Drawing.Point(160, 88)
        Me.ErrorEmailerConfiguredLabel.Name = "ErrorEmailerConfiguredLabel"
        Me.ErrorEmailerConfiguredLabel.Size = New System.Drawing.Size(78, 13)
        Me.ErrorEmailerConfiguredLabel.TabIndex = 11
        Me.ErrorEmailerConfiguredLabel.Text = "Not Configured"
        '
        'BannerSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(698, 376)
        Me.Controls.Add(Me.ErrorEmailerConfiguredLabel)
        Me.Controls.Add(Me.FaceImportConfiguredLabel)
        Me.Controls.Add(Me.TextFileImportConfiguredLabel)
        Me.Controls.Add(Me.ErrorEmailerSettings)
        Me.Controls.Add(Me.FaceImportSettingsButton)
        Me.Controls.Add(Me.TextFileImportSettingsButton)
        Me.Controls.Add(Me.ManageLicensesLink)
        Me.Controls.Add(Me.LogRTF)
        Me.Controls.Add(Me.SiteLink)
        Me.Controls.Add(Me.Panel3)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "BannerSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Galdero Banner Interface Settings for AMAG Settings"
        Me.Panel3.ResumeLayout(False)
        Me.Panel3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TextFileImportSettingsButton As Button
    Friend WithEvents LogRTF As RichTextBox
    Friend WithEvents FaceImportSettingsButton As Button
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Label1 As Label
    Friend WithEvents ServiceStopButton As Button
    Friend WithEvents ServiceStartButton As Button
    Friend WithEvents ServiceTimer As Timer
    Friend WithEvents ServiceRunningStatusLabel As Label
    Friend WithEvents ManageLicensesLink As LinkLabel
    Friend WithEvents SiteLink As LinkLabel
    Friend WithEvents svc As ServiceProcess.ServiceController
    Friend WithEvents ErrorEmailerSettings As Button
    Friend WithEvents TextFileImportConfiguredLabel As Label
    Friend WithEvents FaceImportConfiguredLabel As Label
    Friend WithEvents ErrorEmailerConfiguredLabel As Label
    Friend WithEvents ServiceWorkNowButton As Button
End Class
