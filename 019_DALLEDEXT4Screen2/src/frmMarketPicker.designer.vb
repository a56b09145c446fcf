Partial Class frmMarketPicker
    Inherits DALLEDEX.APIPlus.frmTheme

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents bbOK As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbCancel As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents chkOutrights As System.Windows.Forms.CheckedListBox
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents pnlDescription As System.Windows.Forms.Panel
    Friend WithEvents pnlStrategyType As System.Windows.Forms.Panel
    Friend WithEvents brbOutrights As DALLEDEX.APIPlus.BetterRadioButton2
    Friend WithEvents brbStrategies As DALLEDEX.APIPlus.BetterRadioButton2
    Friend WithEvents tvStrategies As System.Windows.Forms.TreeView
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.bbCancel = New DALLEDEX.APIPlus.BetterButton2
        Me.bbOK = New DALLEDEX.APIPlus.BetterButton2
        Me.chkOutrights = New System.Windows.Forms.CheckedListBox
        Me.lblDescription = New System.Windows.Forms.Label
        Me.pnlDescription = New System.Windows.Forms.Panel
        Me.pnlStrategyType = New System.Windows.Forms.Panel
        Me.brbOutrights = New DALLEDEX.APIPlus.BetterRadioButton2
        Me.brbStrategies = New DALLEDEX.APIPlus.BetterRadioButton2
        Me.tvStrategies = New System.Windows.Forms.TreeView
        Me.pnlBottom = New System.Windows.Forms.Panel
        Me.pnlDescription.SuspendLayout()
        Me.pnlStrategyType.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'bbCancel
        '
        Me.bbCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.bbCancel.BorderWidth = 1
        Me.bbCancel.DialogResult = System.Windows.Forms.DialogResult.Ignore
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.ImageIndex = 0
        Me.bbCancel.Location = New System.Drawing.Point(206, 5)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.Size = New System.Drawing.Size(75, 24)
        Me.bbCancel.TabIndex = 1
        Me.bbCancel.Text = "Cancel"
        Me.bbCancel.ToolTipText = Nothing
        '
        'bbOK
        '
        Me.bbOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbOK.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.bbOK.BorderWidth = 1
        Me.bbOK.DialogResult = System.Windows.Forms.DialogResult.Ignore
        Me.bbOK.FlatAppearance.BorderSize = 0
        Me.bbOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbOK.ImageIndex = 0
        Me.bbOK.Location = New System.Drawing.Point(126, 5)
        Me.bbOK.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bbOK.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bbOK.Name = "bbOK"
        Me.bbOK.Size = New System.Drawing.Size(75, 24)
        Me.bbOK.TabIndex = 0
        Me.bbOK.Text = "OK"
        Me.bbOK.ToolTipText = Nothing
        '
        'chkOutrights
        '
        Me.chkOutrights.CheckOnClick = True
        Me.chkOutrights.Location = New System.Drawing.Point(80, 90)
        Me.chkOutrights.Name = "chkOutrights"
        Me.chkOutrights.Size = New System.Drawing.Size(196, 64)
        Me.chkOutrights.TabIndex = 3
        '
        'lblDescription
        '
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDescription.Location = New System.Drawing.Point(4, 4)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(276, 20)
        Me.lblDescription.TabIndex = 4
        Me.lblDescription.Text = "Description"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlDescription
        '
        Me.pnlDescription.Controls.Add(Me.lblDescription)
        Me.pnlDescription.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlDescription.Location = New System.Drawing.Point(0, 0)
        Me.pnlDescription.Name = "pnlDescription"
        Me.pnlDescription.Padding = New System.Windows.Forms.Padding(4)
        Me.pnlDescription.Size = New System.Drawing.Size(284, 28)
        Me.pnlDescription.TabIndex = 5
        '
        'pnlStrategyType
        '
        Me.pnlStrategyType.Controls.Add(Me.brbOutrights)
        Me.pnlStrategyType.Controls.Add(Me.brbStrategies)
        Me.pnlStrategyType.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlStrategyType.Location = New System.Drawing.Point(0, 28)
        Me.pnlStrategyType.Name = "pnlStrategyType"
        Me.pnlStrategyType.Size = New System.Drawing.Size(284, 32)
        Me.pnlStrategyType.TabIndex = 6
        '
        'brbOutrights
        '
        Me.brbOutrights.Appearance = System.Windows.Forms.Appearance.Button
        Me.brbOutrights.BackColor = System.Drawing.SystemColors.Control
        Me.brbOutrights.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbOutrights.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.brbOutrights.BorderWidth = 1
        Me.brbOutrights.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.brbOutrights.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.brbOutrights.Location = New System.Drawing.Point(6, 4)
        Me.brbOutrights.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbOutrights.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbOutrights.Name = "brbOutrights"
        Me.brbOutrights.Size = New System.Drawing.Size(70, 24)
        Me.brbOutrights.TabIndex = 88
        Me.brbOutrights.Tag = "0"
        Me.brbOutrights.Text = "Outrights"
        Me.brbOutrights.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.brbOutrights.TextChecked = "Outrights"
        Me.brbOutrights.UseVisualStyleBackColor = False
        '
        'brbStrategies
        '
        Me.brbStrategies.Appearance = System.Windows.Forms.Appearance.Button
        Me.brbStrategies.BackColor = System.Drawing.SystemColors.Control
        Me.brbStrategies.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbStrategies.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.brbStrategies.BorderWidth = 1
        Me.brbStrategies.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.brbStrategies.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.brbStrategies.Location = New System.Drawing.Point(80, 4)
        Me.brbStrategies.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbStrategies.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbStrategies.Name = "brbStrategies"
        Me.brbStrategies.Size = New System.Drawing.Size(70, 24)
        Me.brbStrategies.TabIndex = 87
        Me.brbStrategies.Tag = "0"
        Me.brbStrategies.Text = "Strategies"
        Me.brbStrategies.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.brbStrategies.TextChecked = Nothing
        Me.brbStrategies.UseVisualStyleBackColor = False
        '
        'tvStrategies
        '
        Me.tvStrategies.Location = New System.Drawing.Point(14, 78)
        Me.tvStrategies.Name = "tvStrategies"
        Me.tvStrategies.Size = New System.Drawing.Size(121, 97)
        Me.tvStrategies.TabIndex = 7
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.bbCancel)
        Me.pnlBottom.Controls.Add(Me.bbOK)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 246)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(284, 30)
        Me.pnlBottom.TabIndex = 8
        '
        'frmMarketPicker
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(284, 276)
        Me.Controls.Add(Me.chkOutrights)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.tvStrategies)
        Me.Controls.Add(Me.pnlStrategyType)
        Me.Controls.Add(Me.pnlDescription)
        Me.CustomTitleBar = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMarketPicker"
        Me.ShowIcon = False
        Me.Text = "Market Picker"
        Me.pnlDescription.ResumeLayout(False)
        Me.pnlStrategyType.ResumeLayout(False)
        Me.pnlBottom.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
