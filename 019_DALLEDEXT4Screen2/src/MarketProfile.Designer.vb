Partial Class MarketProfile
    Inherits DALLEDEX.T4Screen2.ctlCoreBase

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ChartControl.Dispose()

            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ToggleSingleViewButton = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.ToggleBlocksButton = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.ScaleOutButton = New DALLEDEX.APIPlus.BetterButton2()
        Me.ScaleInButton = New DALLEDEX.APIPlus.BetterButton2()
        Me.ToggleInfoButton = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.ToggleVAvoButton = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.ToggleVAButton = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.ToggleORButton = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.ToggleVolumeButton = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.ToggleIBButton = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.ToggleSplitButton = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.FormPanel = New System.Windows.Forms.Panel()
        Me.ChartPanel = New System.Windows.Forms.Panel()
        Me.ChartControl = New DALLEDEX.T4Chart.MarketProfile.ProfileChart()
        Me.ToolPanel = New System.Windows.Forms.Panel()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.FormPanel.SuspendLayout()
        Me.ChartPanel.SuspendLayout()
        Me.ToolPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToggleSingleViewButton
        '
        Me.ToggleSingleViewButton.Appearance = System.Windows.Forms.Appearance.Button
        Me.ToggleSingleViewButton.BackColorDynamic = System.Drawing.Color.Empty
        Me.ToggleSingleViewButton.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleSingleViewButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ToggleSingleViewButton.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.ToggleSingleViewButton.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.ToggleSingleViewButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.ToggleSingleViewButton.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleSingleViewButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleSingleViewButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleSingleViewButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ToggleSingleViewButton.Location = New System.Drawing.Point(2, 2)
        Me.ToggleSingleViewButton.Margin = New System.Windows.Forms.Padding(2)
        Me.ToggleSingleViewButton.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleSingleViewButton.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleSingleViewButton.Name = "ToggleSingleViewButton"
        Me.ToggleSingleViewButton.Size = New System.Drawing.Size(24, 24)
        Me.ToggleSingleViewButton.TabIndex = 10
        Me.ToggleSingleViewButton.TabStop = False
        Me.ToggleSingleViewButton.TargetReplaceColor = False
        Me.ToggleSingleViewButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToggleSingleViewButton.TextChecked = Nothing
        Me.ToggleSingleViewButton.UseVisualStyleBackColor = True
        '
        'ToggleBlocksButton
        '
        Me.ToggleBlocksButton.Appearance = System.Windows.Forms.Appearance.Button
        Me.ToggleBlocksButton.BackColorDynamic = System.Drawing.Color.Empty
        Me.ToggleBlocksButton.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleBlocksButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ToggleBlocksButton.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.ToggleBlocksButton.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.ToggleBlocksButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.ToggleBlocksButton.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleBlocksButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleBlocksButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleBlocksButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ToggleBlocksButton.Location = New System.Drawing.Point(113, 2)
        Me.ToggleBlocksButton.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleBlocksButton.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleBlocksButton.Name = "ToggleBlocksButton"
        Me.ToggleBlocksButton.Size = New System.Drawing.Size(24, 24)
        Me.ToggleBlocksButton.TabIndex = 9
        Me.ToggleBlocksButton.TabStop = False
        Me.ToggleBlocksButton.TargetReplaceColor = False
        Me.ToggleBlocksButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToggleBlocksButton.TextChecked = Nothing
        Me.ToggleBlocksButton.UseVisualStyleBackColor = True
        '
        'ScaleOutButton
        '
        Me.ScaleOutButton.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ScaleOutButton.BackColorDynamic = System.Drawing.Color.Empty
        Me.ScaleOutButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ScaleOutButton.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.ScaleOutButton.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.ScaleOutButton.CheckedForeColor = System.Drawing.Color.Black
        Me.ScaleOutButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.ScaleOutButton.FlatAppearance.BorderSize = 0
        Me.ScaleOutButton.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ScaleOutButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ScaleOutButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ScaleOutButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ScaleOutButton.ImageIndex = 0
        Me.ScaleOutButton.Location = New System.Drawing.Point(368, 2)
        Me.ScaleOutButton.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ScaleOutButton.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ScaleOutButton.Name = "ScaleOutButton"
        Me.ScaleOutButton.Size = New System.Drawing.Size(24, 24)
        Me.ScaleOutButton.TabIndex = 8
        Me.ScaleOutButton.TabStop = False
        Me.ScaleOutButton.TargetReplaceColor = False
        Me.ScaleOutButton.ToolTipText = Nothing
        Me.ScaleOutButton.UseVisualStyleBackColor = True
        '
        'ScaleInButton
        '
        Me.ScaleInButton.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ScaleInButton.BackColorDynamic = System.Drawing.Color.Empty
        Me.ScaleInButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ScaleInButton.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.ScaleInButton.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.ScaleInButton.CheckedForeColor = System.Drawing.Color.Black
        Me.ScaleInButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.ScaleInButton.FlatAppearance.BorderSize = 0
        Me.ScaleInButton.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ScaleInButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ScaleInButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ScaleInButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ScaleInButton.ImageIndex = 0
        Me.ScaleInButton.Location = New System.Drawing.Point(335, 2)
        Me.ScaleInButton.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ScaleInButton.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ScaleInButton.Name = "ScaleInButton"
        Me.ScaleInButton.Size = New System.Drawing.Size(24, 24)
        Me.ScaleInButton.TabIndex = 7
        Me.ScaleInButton.TabStop = False
        Me.ScaleInButton.TargetReplaceColor = False
        Me.ScaleInButton.ToolTipText = Nothing
        Me.ScaleInButton.UseVisualStyleBackColor = True
        '
        'ToggleInfoButton
        '
        Me.ToggleInfoButton.Appearance = System.Windows.Forms.Appearance.Button
        Me.ToggleInfoButton.BackColorDynamic = System.Drawing.Color.Empty
        Me.ToggleInfoButton.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleInfoButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ToggleInfoButton.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.ToggleInfoButton.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.ToggleInfoButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.ToggleInfoButton.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleInfoButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleInfoButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleInfoButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ToggleInfoButton.Location = New System.Drawing.Point(290, 2)
        Me.ToggleInfoButton.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleInfoButton.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleInfoButton.Name = "ToggleInfoButton"
        Me.ToggleInfoButton.Size = New System.Drawing.Size(36, 24)
        Me.ToggleInfoButton.TabIndex = 6
        Me.ToggleInfoButton.TabStop = False
        Me.ToggleInfoButton.TargetReplaceColor = False
        Me.ToggleInfoButton.Text = "Info"
        Me.ToggleInfoButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToggleInfoButton.TextChecked = Nothing
        Me.ToggleInfoButton.UseVisualStyleBackColor = True
        '
        'ToggleVAvoButton
        '
        Me.ToggleVAvoButton.Appearance = System.Windows.Forms.Appearance.Button
        Me.ToggleVAvoButton.BackColorDynamic = System.Drawing.Color.Empty
        Me.ToggleVAvoButton.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleVAvoButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ToggleVAvoButton.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.ToggleVAvoButton.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.ToggleVAvoButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.ToggleVAvoButton.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleVAvoButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleVAvoButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleVAvoButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ToggleVAvoButton.Location = New System.Drawing.Point(245, 2)
        Me.ToggleVAvoButton.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleVAvoButton.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleVAvoButton.Name = "ToggleVAvoButton"
        Me.ToggleVAvoButton.Size = New System.Drawing.Size(36, 24)
        Me.ToggleVAvoButton.TabIndex = 5
        Me.ToggleVAvoButton.TabStop = False
        Me.ToggleVAvoButton.TargetReplaceColor = False
        Me.ToggleVAvoButton.Text = "VAvo"
        Me.ToggleVAvoButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToggleVAvoButton.TextChecked = Nothing
        Me.ToggleVAvoButton.UseVisualStyleBackColor = True
        '
        'ToggleVAButton
        '
        Me.ToggleVAButton.Appearance = System.Windows.Forms.Appearance.Button
        Me.ToggleVAButton.BackColorDynamic = System.Drawing.Color.Empty
        Me.ToggleVAButton.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleVAButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ToggleVAButton.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.ToggleVAButton.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.ToggleVAButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.ToggleVAButton.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleVAButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleVAButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleVAButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ToggleVAButton.Location = New System.Drawing.Point(212, 2)
        Me.ToggleVAButton.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleVAButton.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleVAButton.Name = "ToggleVAButton"
        Me.ToggleVAButton.Size = New System.Drawing.Size(24, 24)
        Me.ToggleVAButton.TabIndex = 4
        Me.ToggleVAButton.TabStop = False
        Me.ToggleVAButton.TargetReplaceColor = False
        Me.ToggleVAButton.Text = "VA"
        Me.ToggleVAButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToggleVAButton.TextChecked = Nothing
        Me.ToggleVAButton.UseVisualStyleBackColor = True
        '
        'ToggleORButton
        '
        Me.ToggleORButton.Appearance = System.Windows.Forms.Appearance.Button
        Me.ToggleORButton.BackColorDynamic = System.Drawing.Color.Empty
        Me.ToggleORButton.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleORButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ToggleORButton.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.ToggleORButton.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.ToggleORButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.ToggleORButton.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleORButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleORButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleORButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ToggleORButton.Location = New System.Drawing.Point(179, 2)
        Me.ToggleORButton.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleORButton.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleORButton.Name = "ToggleORButton"
        Me.ToggleORButton.Size = New System.Drawing.Size(24, 24)
        Me.ToggleORButton.TabIndex = 3
        Me.ToggleORButton.TabStop = False
        Me.ToggleORButton.TargetReplaceColor = False
        Me.ToggleORButton.Text = "OR"
        Me.ToggleORButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToggleORButton.TextChecked = Nothing
        Me.ToggleORButton.UseVisualStyleBackColor = True
        '
        'ToggleVolumeButton
        '
        Me.ToggleVolumeButton.Appearance = System.Windows.Forms.Appearance.Button
        Me.ToggleVolumeButton.BackColorDynamic = System.Drawing.Color.Empty
        Me.ToggleVolumeButton.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleVolumeButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ToggleVolumeButton.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.ToggleVolumeButton.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.ToggleVolumeButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.ToggleVolumeButton.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleVolumeButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleVolumeButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleVolumeButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ToggleVolumeButton.Location = New System.Drawing.Point(80, 2)
        Me.ToggleVolumeButton.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleVolumeButton.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleVolumeButton.Name = "ToggleVolumeButton"
        Me.ToggleVolumeButton.Size = New System.Drawing.Size(24, 24)
        Me.ToggleVolumeButton.TabIndex = 2
        Me.ToggleVolumeButton.TabStop = False
        Me.ToggleVolumeButton.TargetReplaceColor = False
        Me.ToggleVolumeButton.Text = "Vol"
        Me.ToggleVolumeButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToggleVolumeButton.TextChecked = Nothing
        Me.ToggleVolumeButton.UseVisualStyleBackColor = True
        '
        'ToggleIBButton
        '
        Me.ToggleIBButton.Appearance = System.Windows.Forms.Appearance.Button
        Me.ToggleIBButton.BackColorDynamic = System.Drawing.Color.Empty
        Me.ToggleIBButton.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleIBButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ToggleIBButton.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.ToggleIBButton.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.ToggleIBButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.ToggleIBButton.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleIBButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleIBButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleIBButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ToggleIBButton.Location = New System.Drawing.Point(146, 2)
        Me.ToggleIBButton.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleIBButton.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleIBButton.Name = "ToggleIBButton"
        Me.ToggleIBButton.Size = New System.Drawing.Size(24, 24)
        Me.ToggleIBButton.TabIndex = 1
        Me.ToggleIBButton.TabStop = False
        Me.ToggleIBButton.TargetReplaceColor = False
        Me.ToggleIBButton.Text = "IB"
        Me.ToggleIBButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToggleIBButton.TextChecked = Nothing
        Me.ToggleIBButton.UseVisualStyleBackColor = True
        '
        'ToggleSplitButton
        '
        Me.ToggleSplitButton.Appearance = System.Windows.Forms.Appearance.Button
        Me.ToggleSplitButton.BackColorDynamic = System.Drawing.Color.Empty
        Me.ToggleSplitButton.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleSplitButton.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ToggleSplitButton.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.ToggleSplitButton.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.ToggleSplitButton.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.ToggleSplitButton.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.ToggleSplitButton.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleSplitButton.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleSplitButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.ToggleSplitButton.Location = New System.Drawing.Point(35, 2)
        Me.ToggleSplitButton.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.ToggleSplitButton.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.ToggleSplitButton.Name = "ToggleSplitButton"
        Me.ToggleSplitButton.Size = New System.Drawing.Size(36, 24)
        Me.ToggleSplitButton.TabIndex = 0
        Me.ToggleSplitButton.TabStop = False
        Me.ToggleSplitButton.TargetReplaceColor = False
        Me.ToggleSplitButton.Text = "Split"
        Me.ToggleSplitButton.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToggleSplitButton.TextChecked = Nothing
        Me.ToggleSplitButton.UseVisualStyleBackColor = True
        '
        'FormPanel
        '
        Me.FormPanel.Controls.Add(Me.ChartPanel)
        Me.FormPanel.Controls.Add(Me.ToolPanel)
        Me.FormPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FormPanel.Location = New System.Drawing.Point(0, 0)
        Me.FormPanel.Name = "FormPanel"
        Me.FormPanel.Size = New System.Drawing.Size(800, 496)
        Me.FormPanel.TabIndex = 23
        '
        'ChartPanel
        '
        Me.ChartPanel.Controls.Add(Me.ChartControl)
        Me.ChartPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChartPanel.Location = New System.Drawing.Point(0, 29)
        Me.ChartPanel.Name = "ChartPanel"
        Me.ChartPanel.Size = New System.Drawing.Size(800, 467)
        Me.ChartPanel.TabIndex = 21
        '
        'ChartControl
        '
        Me.ChartControl.AutoScrollPriceScale = False
        Me.ChartControl.ConfigurationLevel = DALLEDEX.T4Chart.ConfigUserLevel.Advanced
        Me.ChartControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ChartControl.HighQualityRendering = False
        Me.ChartControl.Location = New System.Drawing.Point(0, 0)
        Me.ChartControl.Name = "ChartControl"
        Me.ChartControl.ShowIB = True
        Me.ChartControl.ShowInfo = True
        Me.ChartControl.ShowLiveTrades = True
        Me.ChartControl.ShowOR = True
        Me.ChartControl.ShowPriceVolumeBars = True
        Me.ChartControl.ShowVA = True
        Me.ChartControl.ShowVAvo = False
        Me.ChartControl.SingleProfileMode = False
        Me.ChartControl.Size = New System.Drawing.Size(800, 467)
        Me.ChartControl.Split = False
        Me.ChartControl.TabIndex = 2
        Me.ChartControl.Text = "ProfileChart"
        Me.ChartControl.UseBlockLetters = True
        '
        'ToolPanel
        '
        Me.ToolPanel.Controls.Add(Me.ToggleSingleViewButton)
        Me.ToolPanel.Controls.Add(Me.ToggleBlocksButton)
        Me.ToolPanel.Controls.Add(Me.ScaleOutButton)
        Me.ToolPanel.Controls.Add(Me.ScaleInButton)
        Me.ToolPanel.Controls.Add(Me.ToggleInfoButton)
        Me.ToolPanel.Controls.Add(Me.ToggleVAvoButton)
        Me.ToolPanel.Controls.Add(Me.ToggleVAButton)
        Me.ToolPanel.Controls.Add(Me.ToggleORButton)
        Me.ToolPanel.Controls.Add(Me.ToggleVolumeButton)
        Me.ToolPanel.Controls.Add(Me.ToggleIBButton)
        Me.ToolPanel.Controls.Add(Me.ToggleSplitButton)
        Me.ToolPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.ToolPanel.ImeMode = System.Windows.Forms.ImeMode.NoControl
        Me.ToolPanel.Location = New System.Drawing.Point(0, 0)
        Me.ToolPanel.Name = "ToolPanel"
        Me.ToolPanel.Size = New System.Drawing.Size(800, 29)
        Me.ToolPanel.TabIndex = 22
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(255, 255, 225)
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'MarketProfile
        '
        Me.Controls.Add(Me.FormPanel)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "MarketProfile"
        Me.Size = New System.Drawing.Size(800, 496)
        Me.FormPanel.ResumeLayout(False)
        Me.ChartPanel.ResumeLayout(False)
        Me.ToolPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ChartPanel As System.Windows.Forms.Panel
    Friend WithEvents ToolPanel As System.Windows.Forms.Panel
    Friend WithEvents FormPanel As System.Windows.Forms.Panel
    Friend WithEvents ToggleVAvoButton As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ToggleVAButton As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ToggleORButton As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ToggleVolumeButton As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ToggleIBButton As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ToggleSplitButton As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ScaleOutButton As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents ScaleInButton As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents ToggleInfoButton As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ToggleBlocksButton As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ToggleSingleViewButton As DALLEDEX.APIPlus.BetterCheckboxButton2
    Friend WithEvents ttTips As DALLEDEX.APIPlus.BetterTip
    Friend WithEvents ChartControl As DALLEDEX.T4Chart.MarketProfile.ProfileChart
End Class
