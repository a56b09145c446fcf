Partial Class ctlStatusBar
    Inherits ctlCoreBase

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If GlobalCore IsNot Nothing Then RemoveHandler GlobalCore.Notification, AddressOf OnCoreNotification

            Me.tmrNotification = Nothing
            Me.tmrTicker = Nothing

            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cboNotification As APIPlus.BetterCombo2
    Friend WithEvents lblNotification As System.Windows.Forms.Label
    Friend WithEvents pnlTickers As System.Windows.Forms.Panel
    Friend WithEvents tmrNotification As System.Windows.Forms.Timer
    Friend WithEvents tmrTicker As System.Windows.Forms.Timer

    Friend WithEvents bbDropDown As APIPlus.BetterButton2
    Friend WithEvents pnlBackground As System.Windows.Forms.Panel
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.cboNotification = New APIPlus.BetterCombo2
        Me.lblNotification = New System.Windows.Forms.Label
        Me.pnlTickers = New System.Windows.Forms.Panel
        Me.pnlBackground = New System.Windows.Forms.Panel
        Me.bbDropDown = New APIPlus.BetterButton2
        Me.tmrNotification = New System.Windows.Forms.Timer(Me.components)
        Me.tmrTicker = New System.Windows.Forms.Timer(Me.components)
        Me.pnlBackground.SuspendLayout()
        Me.SuspendLayout()
        '
        'cboNotification
        '
        Me.cboNotification.BackColor = System.Drawing.SystemColors.Window
        Me.cboNotification.BorderColor = System.Drawing.Color.Black
        Me.cboNotification.Dock = System.Windows.Forms.DockStyle.Left
        Me.cboNotification.DropDownBackColor = System.Drawing.SystemColors.Window
        Me.cboNotification.DropDownDownBackColor = System.Drawing.SystemColors.Window
        Me.cboNotification.DropDownForeColor = System.Drawing.SystemColors.WindowText
        Me.cboNotification.DropDownOverBackColor = System.Drawing.SystemColors.Window
        Me.cboNotification.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboNotification.DropDownWidth = 500
        Me.cboNotification.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboNotification.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cboNotification.IntegralHeight = False
        Me.cboNotification.Location = New System.Drawing.Point(1, 1)
        Me.cboNotification.Name = "cboNotification"
        Me.cboNotification.Size = New System.Drawing.Size(16, 21)
        Me.cboNotification.TabIndex = 0
        Me.cboNotification.Visible = False
        '
        'lblNotification
        '
        Me.lblNotification.BackColor = System.Drawing.Color.Transparent
        Me.lblNotification.Location = New System.Drawing.Point(48, 0)
        Me.lblNotification.Name = "lblNotification"
        Me.lblNotification.Size = New System.Drawing.Size(120, 16)
        Me.lblNotification.TabIndex = 1
        Me.lblNotification.Text = "lblNotification"
        Me.lblNotification.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTickers
        '
        Me.pnlTickers.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pnlTickers.Location = New System.Drawing.Point(168, 0)
        Me.pnlTickers.Name = "pnlTickers"
        Me.pnlTickers.Padding = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.pnlTickers.Size = New System.Drawing.Size(120, 24)
        Me.pnlTickers.TabIndex = 2
        '
        'pnlBackground
        '
        Me.pnlBackground.BackColor = System.Drawing.Color.Transparent
        Me.pnlBackground.Controls.Add(Me.pnlTickers)
        Me.pnlBackground.Controls.Add(Me.cboNotification)
        Me.pnlBackground.Controls.Add(Me.lblNotification)
        Me.pnlBackground.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBackground.Location = New System.Drawing.Point(16, 0)
        Me.pnlBackground.Name = "pnlBackground"
        Me.pnlBackground.Padding = New System.Windows.Forms.Padding(1)
        Me.pnlBackground.Size = New System.Drawing.Size(488, 24)
        Me.pnlBackground.TabIndex = 3
        '
        'bbDropDown
        '
        Me.bbDropDown.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbDropDown.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbDropDown.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbDropDown.CheckedForeColor = System.Drawing.Color.Black
        Me.bbDropDown.Dock = System.Windows.Forms.DockStyle.Left
        Me.bbDropDown.FlatAppearance.BorderSize = 0
        Me.bbDropDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbDropDown.Location = New System.Drawing.Point(0, 0)
        Me.bbDropDown.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbDropDown.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbDropDown.Name = "bbDropDown"
        Me.bbDropDown.Size = New System.Drawing.Size(16, 24)
        Me.bbDropDown.SpecialButton = APIPlus.SpecialButtonType.DropDown
        Me.bbDropDown.TabIndex = 3
        Me.bbDropDown.TargetReplaceColor = False
        Me.bbDropDown.ToolTipText = Nothing
        Me.bbDropDown.UseVisualStyleBackColor = True
        '
        'tmrNotification
        '
        '
        'tmrTicker
        '
        '
        'ctlStatusBar
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.pnlBackground)
        Me.Controls.Add(Me.bbDropDown)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "ctlStatusBar"
        Me.Size = New System.Drawing.Size(504, 24)
        Me.pnlBackground.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
