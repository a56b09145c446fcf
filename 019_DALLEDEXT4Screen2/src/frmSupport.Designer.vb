<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSupport
    Inherits DALLEDEX.T4Screen2.frmCore

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            If Not moHost Is Nothing Then
                RemoveHandler moHost.AuthenticationToken, AddressOf moHost_MsgAuthenticationToken
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Visual Basic Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Visual Basic Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.cmdCrashMe = New System.Windows.Forms.Button()
        Me.llblManageSimulatorSubscription = New System.Windows.Forms.LinkLabel()
        Me.lblSubscriptionCount = New System.Windows.Forms.Label()
        Me.lblViewLogs = New System.Windows.Forms.Label()
        Me.lblHelp = New System.Windows.Forms.Label()
        Me.lblDeleteLogs = New System.Windows.Forms.Label()
        Me.mkupLabel = New DALLEDEX.T4Grid.TextRendering.MarkupLabel()
        Me.cboSupport = New DALLEDEX.APIPlus.BetterCombo2()
        Me.bbViewLogs = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbGather = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbHelp = New DALLEDEX.APIPlus.BetterButton2()
        Me.bbDeleteLogs = New DALLEDEX.APIPlus.BetterButton2()
        Me.pnlBottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.cboSupport)
        Me.pnlBottom.Controls.Add(Me.llblManageSimulatorSubscription)
        Me.pnlBottom.Controls.Add(Me.cmdCrashMe)
        Me.pnlBottom.Controls.Add(Me.lblSubscriptionCount)
        Me.pnlBottom.Controls.Add(Me.lblViewLogs)
        Me.pnlBottom.Controls.Add(Me.bbViewLogs)
        Me.pnlBottom.Controls.Add(Me.bbGather)
        Me.pnlBottom.Controls.Add(Me.lblHelp)
        Me.pnlBottom.Controls.Add(Me.bbHelp)
        Me.pnlBottom.Controls.Add(Me.bbDeleteLogs)
        Me.pnlBottom.Controls.Add(Me.lblDeleteLogs)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 219)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(392, 137)
        Me.pnlBottom.TabIndex = 4
        Me.pnlBottom.Visible = False
        '
        'llblManageSimulatorSubscription
        '
        Me.llblManageSimulatorSubscription.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.llblManageSimulatorSubscription.Location = New System.Drawing.Point(250, 6)
        Me.llblManageSimulatorSubscription.Name = "llblManageSimulatorSubscription"
        Me.llblManageSimulatorSubscription.Size = New System.Drawing.Size(140, 29)
        Me.llblManageSimulatorSubscription.TabIndex = 15
        Me.llblManageSimulatorSubscription.Text = "Manage Simulator Subscription"
        Me.llblManageSimulatorSubscription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.llblManageSimulatorSubscription.Visible = False
        '
        'cmdCrashMe
        '
        Me.cmdCrashMe.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCrashMe.Location = New System.Drawing.Point(304, 6)
        Me.cmdCrashMe.Name = "cmdCrashMe"
        Me.cmdCrashMe.Size = New System.Drawing.Size(77, 29)
        Me.cmdCrashMe.TabIndex = 13
        Me.cmdCrashMe.Text = "Crash Me!"
        Me.cmdCrashMe.UseVisualStyleBackColor = True
        '
        'lblSubscriptionCount
        '
        Me.lblSubscriptionCount.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSubscriptionCount.Location = New System.Drawing.Point(3, 14)
        Me.lblSubscriptionCount.Name = "lblSubscriptionCount"
        Me.lblSubscriptionCount.Size = New System.Drawing.Size(386, 22)
        Me.lblSubscriptionCount.TabIndex = 12
        Me.lblSubscriptionCount.Text = "Market Subscriptions: Depth: 0/0 TradeOnly: 0/0 Windows: 0"
        Me.lblSubscriptionCount.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblViewLogs
        '
        Me.lblViewLogs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblViewLogs.Location = New System.Drawing.Point(46, 101)
        Me.lblViewLogs.Name = "lblViewLogs"
        Me.lblViewLogs.Size = New System.Drawing.Size(140, 22)
        Me.lblViewLogs.TabIndex = 9
        Me.lblViewLogs.Text = "View Support Logs"
        Me.lblViewLogs.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblHelp
        '
        Me.lblHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblHelp.Location = New System.Drawing.Point(46, 60)
        Me.lblHelp.Name = "lblHelp"
        Me.lblHelp.Size = New System.Drawing.Size(158, 22)
        Me.lblHelp.TabIndex = 3
        Me.lblHelp.Text = "Help Contents and Index"
        Me.lblHelp.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDeleteLogs
        '
        Me.lblDeleteLogs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblDeleteLogs.Location = New System.Drawing.Point(242, 101)
        Me.lblDeleteLogs.Name = "lblDeleteLogs"
        Me.lblDeleteLogs.Size = New System.Drawing.Size(140, 22)
        Me.lblDeleteLogs.TabIndex = 11
        Me.lblDeleteLogs.Text = "Delete Data and Logs"
        Me.lblDeleteLogs.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'mkupLabel
        '
        Me.mkupLabel.AnchorForeColor = System.Drawing.Color.Blue
        Me.mkupLabel.BackColor = System.Drawing.Color.White
        Me.mkupLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.mkupLabel.InternalMargin = 6
        Me.mkupLabel.Location = New System.Drawing.Point(0, 0)
        Me.mkupLabel.MarkBackColor = System.Drawing.Color.Yellow
        Me.mkupLabel.Name = "mkupLabel"
        Me.mkupLabel.Size = New System.Drawing.Size(392, 219)
        Me.mkupLabel.TabIndex = 0
        '
        'cboSupport
        '
        Me.cboSupport.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboSupport.BackColor = System.Drawing.SystemColors.Window
        Me.cboSupport.BorderColor = System.Drawing.Color.Black
        Me.cboSupport.DropDownBackColor = System.Drawing.SystemColors.Window
        Me.cboSupport.DropDownDisabledForeColor = System.Drawing.SystemColors.WindowText
        Me.cboSupport.DropDownDownBackColor = System.Drawing.SystemColors.Window
        Me.cboSupport.DropDownForeColor = System.Drawing.SystemColors.WindowText
        Me.cboSupport.DropDownOverBackColor = System.Drawing.SystemColors.Window
        Me.cboSupport.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSupport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboSupport.FormattingEnabled = True
        Me.cboSupport.Location = New System.Drawing.Point(242, 53)
        Me.cboSupport.MaxDropDownItems = 12
        Me.cboSupport.Name = "cboSupport"
        Me.cboSupport.Size = New System.Drawing.Size(139, 24)
        Me.cboSupport.TabIndex = 14
        '
        'bbViewLogs
        '
        Me.bbViewLogs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bbViewLogs.BackColor = System.Drawing.SystemColors.Control
        Me.bbViewLogs.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbViewLogs.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.bbViewLogs.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.bbViewLogs.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbViewLogs.CheckedForeColor = System.Drawing.Color.Black
        Me.bbViewLogs.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbViewLogs.FlatAppearance.BorderSize = 0
        Me.bbViewLogs.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.bbViewLogs.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bbViewLogs.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bbViewLogs.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbViewLogs.ImageIndex = 0
        Me.bbViewLogs.Location = New System.Drawing.Point(3, 94)
        Me.bbViewLogs.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bbViewLogs.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bbViewLogs.Name = "bbViewLogs"
        Me.bbViewLogs.Size = New System.Drawing.Size(40, 40)
        Me.bbViewLogs.TabIndex = 8
        Me.bbViewLogs.TabStop = False
        Me.bbViewLogs.TargetReplaceColor = False
        Me.bbViewLogs.ToolTipText = Nothing
        Me.bbViewLogs.UseVisualStyleBackColor = False
        '
        'bbGather
        '
        Me.bbGather.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bbGather.BackColor = System.Drawing.SystemColors.Control
        Me.bbGather.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbGather.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.bbGather.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.bbGather.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbGather.CheckedForeColor = System.Drawing.Color.Black
        Me.bbGather.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbGather.FlatAppearance.BorderSize = 0
        Me.bbGather.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.bbGather.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bbGather.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bbGather.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbGather.Location = New System.Drawing.Point(199, 50)
        Me.bbGather.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bbGather.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bbGather.Name = "bbGather"
        Me.bbGather.Size = New System.Drawing.Size(40, 40)
        Me.bbGather.TabIndex = 4
        Me.bbGather.TabStop = False
        Me.bbGather.TargetReplaceColor = False
        Me.bbGather.ToolTipText = Nothing
        Me.bbGather.UseVisualStyleBackColor = False
        '
        'bbHelp
        '
        Me.bbHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bbHelp.BackColor = System.Drawing.SystemColors.Control
        Me.bbHelp.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbHelp.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.bbHelp.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.bbHelp.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbHelp.CheckedForeColor = System.Drawing.Color.Black
        Me.bbHelp.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbHelp.FlatAppearance.BorderSize = 0
        Me.bbHelp.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.bbHelp.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bbHelp.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bbHelp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbHelp.ImageIndex = 0
        Me.bbHelp.Location = New System.Drawing.Point(3, 50)
        Me.bbHelp.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bbHelp.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bbHelp.Name = "bbHelp"
        Me.bbHelp.Size = New System.Drawing.Size(40, 40)
        Me.bbHelp.TabIndex = 2
        Me.bbHelp.TabStop = False
        Me.bbHelp.TargetReplaceColor = False
        Me.bbHelp.ToolTipText = Nothing
        Me.bbHelp.UseVisualStyleBackColor = False
        '
        'bbDeleteLogs
        '
        Me.bbDeleteLogs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bbDeleteLogs.BackColor = System.Drawing.SystemColors.Control
        Me.bbDeleteLogs.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbDeleteLogs.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.bbDeleteLogs.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.bbDeleteLogs.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbDeleteLogs.CheckedForeColor = System.Drawing.Color.Black
        Me.bbDeleteLogs.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbDeleteLogs.FlatAppearance.BorderSize = 0
        Me.bbDeleteLogs.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.bbDeleteLogs.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bbDeleteLogs.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bbDeleteLogs.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbDeleteLogs.ImageIndex = 0
        Me.bbDeleteLogs.Location = New System.Drawing.Point(199, 94)
        Me.bbDeleteLogs.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bbDeleteLogs.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bbDeleteLogs.Name = "bbDeleteLogs"
        Me.bbDeleteLogs.Size = New System.Drawing.Size(40, 40)
        Me.bbDeleteLogs.TabIndex = 10
        Me.bbDeleteLogs.TabStop = False
        Me.bbDeleteLogs.TargetReplaceColor = False
        Me.bbDeleteLogs.ToolTipText = Nothing
        Me.bbDeleteLogs.UseVisualStyleBackColor = False
        '
        'frmSupport
        '
        Me.ClientSize = New System.Drawing.Size(392, 356)
        Me.Controls.Add(Me.mkupLabel)
        Me.Controls.Add(Me.pnlBottom)
        Me.CustomTitleBar = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(700, 500)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(400, 200)
        Me.Name = "frmSupport"
        Me.Text = "Help and Support"
        Me.pnlBottom.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents bbHelp As APIPlus.BetterButton2
    Friend WithEvents lblHelp As System.Windows.Forms.Label
    Friend WithEvents lblViewLogs As System.Windows.Forms.Label
    Friend WithEvents bbViewLogs As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbGather As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents lblDeleteLogs As System.Windows.Forms.Label
    Friend WithEvents mkupLabel As DALLEDEX.T4Grid.TextRendering.MarkupLabel
    Friend WithEvents lblSubscriptionCount As System.Windows.Forms.Label
    Friend WithEvents cmdCrashMe As System.Windows.Forms.Button
    Friend WithEvents llblManageSimulatorSubscription As System.Windows.Forms.LinkLabel
    Friend WithEvents cboSupport As DALLEDEX.APIPlus.BetterCombo2
    Friend WithEvents bbDeleteLogs As APIPlus.BetterButton2
End Class
