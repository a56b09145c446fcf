Partial Class frmActivation
    Inherits APIPlus.frmThemePopup

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Me.ActivationTime = Nothing
        Me.CancelActivationTime = Nothing
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents grpActivationType As System.Windows.Forms.GroupBox
    Friend WithEvents grpMarketMode As System.Windows.Forms.GroupBox
    Friend WithEvents cboMarketMode As APIPlus.BetterCombo2
    Friend WithEvents grpPrice As System.Windows.Forms.GroupBox
    Friend WithEvents numTriggerPrice As DALLEDEX.T4Screen2.NumPicker2
    Friend WithEvents ActivationTime As DALLEDEX.T4Screen2.ActivationTime
    Friend WithEvents brbTime As APIPlus.BetterRadioButton2
    Friend WithEvents brbMarketMode As APIPlus.BetterRadioButton2
    Friend WithEvents brbTradePrice As APIPlus.BetterRadioButton2
    Friend WithEvents brbBidPrice As APIPlus.BetterRadioButton2
    Friend WithEvents brbOfferPrice As APIPlus.BetterRadioButton2
    Friend WithEvents bbCancel As APIPlus.BetterButton2
    Friend WithEvents bbOK As APIPlus.BetterButton2
    Friend WithEvents brbAtAbove As APIPlus.BetterRadioButton2
    Friend WithEvents brbAtBelow As APIPlus.BetterRadioButton2
    Friend WithEvents brbNone As APIPlus.BetterRadioButton2
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents txtValidationMessages As System.Windows.Forms.TextBox
    Friend WithEvents grpActivationTime As System.Windows.Forms.GroupBox
    Friend WithEvents CancelActivationTime As DALLEDEX.T4Screen2.ActivationTime
    Friend WithEvents grpCancelActivationTime As System.Windows.Forms.GroupBox
    Friend WithEvents grpCancelOrderTime As System.Windows.Forms.GroupBox
    Friend WithEvents pnlActivationType As System.Windows.Forms.Panel
    Friend WithEvents pnlRight As System.Windows.Forms.Panel
    Friend WithEvents CancelOrderTime As DALLEDEX.T4Screen2.ActivationTime
    Friend WithEvents numVolume As NumPicker2
    Friend WithEvents bcbImplied As APIPlus.BetterCheckboxButton2
    Friend WithEvents lblVolume As System.Windows.Forms.Label
    Friend WithEvents lblPrice As System.Windows.Forms.Label
    Friend WithEvents lblAtLeast As System.Windows.Forms.Label
    Friend WithEvents lblImplied As System.Windows.Forms.Label
    Friend WithEvents pnlBorder As System.Windows.Forms.Panel
    Friend WithEvents ddTabs As DALLEDEX.T4Screen2.DropDownTabStrip2

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grpActivationType = New System.Windows.Forms.GroupBox()
        Me.brbTradePrice = New APIPlus.BetterRadioButton2()
        Me.brbBidPrice = New APIPlus.BetterRadioButton2()
        Me.brbOfferPrice = New APIPlus.BetterRadioButton2()
        Me.brbMarketMode = New APIPlus.BetterRadioButton2()
        Me.brbTime = New APIPlus.BetterRadioButton2()
        Me.brbNone = New APIPlus.BetterRadioButton2()
        Me.pnlActivationType = New System.Windows.Forms.Panel()
        Me.grpActivationTime = New System.Windows.Forms.GroupBox()
        Me.ActivationTime = New DALLEDEX.T4Screen2.ActivationTime()
        Me.grpMarketMode = New System.Windows.Forms.GroupBox()
        Me.cboMarketMode = New APIPlus.BetterCombo2()
        Me.grpPrice = New System.Windows.Forms.GroupBox()
        Me.lblImplied = New System.Windows.Forms.Label()
        Me.lblAtLeast = New System.Windows.Forms.Label()
        Me.numVolume = New DALLEDEX.T4Screen2.NumPicker2()
        Me.lblVolume = New System.Windows.Forms.Label()
        Me.lblPrice = New System.Windows.Forms.Label()
        Me.brbAtBelow = New APIPlus.BetterRadioButton2()
        Me.brbAtAbove = New APIPlus.BetterRadioButton2()
        Me.bcbImplied = New APIPlus.BetterCheckboxButton2()
        Me.numTriggerPrice = New DALLEDEX.T4Screen2.NumPicker2()
        Me.CancelActivationTime = New DALLEDEX.T4Screen2.ActivationTime()
        Me.bbOK = New APIPlus.BetterButton2()
        Me.bbCancel = New APIPlus.BetterButton2()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.pnlBorder = New System.Windows.Forms.Panel()
        Me.txtValidationMessages = New System.Windows.Forms.TextBox()
        Me.grpCancelActivationTime = New System.Windows.Forms.GroupBox()
        Me.grpCancelOrderTime = New System.Windows.Forms.GroupBox()
        Me.CancelOrderTime = New DALLEDEX.T4Screen2.ActivationTime()
        Me.pnlRight = New System.Windows.Forms.Panel()
        Me.ddTabs = New DALLEDEX.T4Screen2.DropDownTabStrip2()
        Me.grpActivationType.SuspendLayout()
        Me.pnlActivationType.SuspendLayout()
        Me.grpActivationTime.SuspendLayout()
        Me.grpMarketMode.SuspendLayout()
        Me.grpPrice.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.pnlBorder.SuspendLayout()
        Me.grpCancelActivationTime.SuspendLayout()
        Me.grpCancelOrderTime.SuspendLayout()
        Me.pnlRight.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpActivationType
        '
        Me.grpActivationType.Controls.Add(Me.brbTradePrice)
        Me.grpActivationType.Controls.Add(Me.brbBidPrice)
        Me.grpActivationType.Controls.Add(Me.brbOfferPrice)
        Me.grpActivationType.Controls.Add(Me.brbMarketMode)
        Me.grpActivationType.Controls.Add(Me.brbTime)
        Me.grpActivationType.Controls.Add(Me.brbNone)
        Me.grpActivationType.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpActivationType.Location = New System.Drawing.Point(6, 6)
        Me.grpActivationType.Name = "grpActivationType"
        Me.grpActivationType.Size = New System.Drawing.Size(110, 214)
        Me.grpActivationType.TabIndex = 11
        Me.grpActivationType.TabStop = False
        Me.grpActivationType.Text = "Activation Type"
        '
        'brbTradePrice
        '
        Me.brbTradePrice.Appearance = System.Windows.Forms.Appearance.Button
        Me.brbTradePrice.BackColorDynamic = System.Drawing.Color.Empty
        Me.brbTradePrice.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbTradePrice.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.brbTradePrice.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.brbTradePrice.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.brbTradePrice.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.brbTradePrice.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbTradePrice.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbTradePrice.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbTradePrice.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.brbTradePrice.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.brbTradePrice.Location = New System.Drawing.Point(9, 87)
        Me.brbTradePrice.Margin = New System.Windows.Forms.Padding(0)
        Me.brbTradePrice.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbTradePrice.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbTradePrice.Name = "brbTradePrice"
        Me.brbTradePrice.Size = New System.Drawing.Size(92, 24)
        Me.brbTradePrice.TabIndex = 14
        Me.brbTradePrice.Tag = "0"
        Me.brbTradePrice.TargetReplaceColor = False
        Me.brbTradePrice.Text = "Trade"
        Me.brbTradePrice.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.brbTradePrice.TextChecked = Nothing
        '
        'brbBidPrice
        '
        Me.brbBidPrice.Appearance = System.Windows.Forms.Appearance.Button
        Me.brbBidPrice.BackColorDynamic = System.Drawing.Color.Empty
        Me.brbBidPrice.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbBidPrice.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.brbBidPrice.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.brbBidPrice.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.brbBidPrice.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.brbBidPrice.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbBidPrice.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbBidPrice.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbBidPrice.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.brbBidPrice.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.brbBidPrice.Location = New System.Drawing.Point(9, 115)
        Me.brbBidPrice.Margin = New System.Windows.Forms.Padding(0)
        Me.brbBidPrice.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbBidPrice.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbBidPrice.Name = "brbBidPrice"
        Me.brbBidPrice.Size = New System.Drawing.Size(92, 24)
        Me.brbBidPrice.TabIndex = 15
        Me.brbBidPrice.Tag = "0"
        Me.brbBidPrice.TargetReplaceColor = False
        Me.brbBidPrice.Text = "Bid"
        Me.brbBidPrice.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.brbBidPrice.TextChecked = Nothing
        '
        'brbOfferPrice
        '
        Me.brbOfferPrice.Appearance = System.Windows.Forms.Appearance.Button
        Me.brbOfferPrice.BackColorDynamic = System.Drawing.Color.Empty
        Me.brbOfferPrice.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbOfferPrice.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.brbOfferPrice.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.brbOfferPrice.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.brbOfferPrice.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.brbOfferPrice.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbOfferPrice.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbOfferPrice.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbOfferPrice.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.brbOfferPrice.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.brbOfferPrice.Location = New System.Drawing.Point(9, 143)
        Me.brbOfferPrice.Margin = New System.Windows.Forms.Padding(0)
        Me.brbOfferPrice.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbOfferPrice.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbOfferPrice.Name = "brbOfferPrice"
        Me.brbOfferPrice.Size = New System.Drawing.Size(92, 24)
        Me.brbOfferPrice.TabIndex = 15
        Me.brbOfferPrice.Tag = "0"
        Me.brbOfferPrice.TargetReplaceColor = False
        Me.brbOfferPrice.Text = "Offer"
        Me.brbOfferPrice.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.brbOfferPrice.TextChecked = Nothing
        '
        'brbMarketMode
        '
        Me.brbMarketMode.Appearance = System.Windows.Forms.Appearance.Button
        Me.brbMarketMode.BackColorDynamic = System.Drawing.Color.Empty
        Me.brbMarketMode.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbMarketMode.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.brbMarketMode.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.brbMarketMode.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.brbMarketMode.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.brbMarketMode.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbMarketMode.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbMarketMode.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbMarketMode.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.brbMarketMode.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.brbMarketMode.Location = New System.Drawing.Point(9, 31)
        Me.brbMarketMode.Margin = New System.Windows.Forms.Padding(0)
        Me.brbMarketMode.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbMarketMode.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbMarketMode.Name = "brbMarketMode"
        Me.brbMarketMode.Size = New System.Drawing.Size(92, 24)
        Me.brbMarketMode.TabIndex = 13
        Me.brbMarketMode.Tag = "0"
        Me.brbMarketMode.TargetReplaceColor = False
        Me.brbMarketMode.Text = "Market Mode"
        Me.brbMarketMode.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.brbMarketMode.TextChecked = Nothing
        '
        'brbTime
        '
        Me.brbTime.Appearance = System.Windows.Forms.Appearance.Button
        Me.brbTime.BackColorDynamic = System.Drawing.Color.Empty
        Me.brbTime.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbTime.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.brbTime.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.brbTime.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.brbTime.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.brbTime.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbTime.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbTime.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbTime.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.brbTime.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.brbTime.Location = New System.Drawing.Point(9, 59)
        Me.brbTime.Margin = New System.Windows.Forms.Padding(0)
        Me.brbTime.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbTime.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbTime.Name = "brbTime"
        Me.brbTime.Size = New System.Drawing.Size(92, 24)
        Me.brbTime.TabIndex = 12
        Me.brbTime.Tag = "0"
        Me.brbTime.TargetReplaceColor = False
        Me.brbTime.Text = "Time"
        Me.brbTime.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.brbTime.TextChecked = Nothing
        '
        'brbNone
        '
        Me.brbNone.Appearance = System.Windows.Forms.Appearance.Button
        Me.brbNone.BackColorDynamic = System.Drawing.Color.Empty
        Me.brbNone.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbNone.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.brbNone.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.brbNone.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.brbNone.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.brbNone.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbNone.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbNone.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbNone.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.brbNone.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.brbNone.Location = New System.Drawing.Point(9, 171)
        Me.brbNone.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbNone.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbNone.Name = "brbNone"
        Me.brbNone.Size = New System.Drawing.Size(92, 24)
        Me.brbNone.TabIndex = 16
        Me.brbNone.Tag = "0"
        Me.brbNone.TargetReplaceColor = False
        Me.brbNone.Text = "None"
        Me.brbNone.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.brbNone.TextChecked = Nothing
        Me.brbNone.Visible = False
        '
        'pnlActivationType
        '
        Me.pnlActivationType.Controls.Add(Me.grpActivationType)
        Me.pnlActivationType.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlActivationType.Location = New System.Drawing.Point(0, 20)
        Me.pnlActivationType.Name = "pnlActivationType"
        Me.pnlActivationType.Padding = New System.Windows.Forms.Padding(6)
        Me.pnlActivationType.Size = New System.Drawing.Size(122, 226)
        Me.pnlActivationType.TabIndex = 15
        '
        'grpActivationTime
        '
        Me.grpActivationTime.Controls.Add(Me.ActivationTime)
        Me.grpActivationTime.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpActivationTime.Location = New System.Drawing.Point(6, 6)
        Me.grpActivationTime.Name = "grpActivationTime"
        Me.grpActivationTime.Size = New System.Drawing.Size(257, 214)
        Me.grpActivationTime.TabIndex = 12
        Me.grpActivationTime.TabStop = False
        Me.grpActivationTime.Text = "Time"
        '
        'ActivationTime
        '
        Me.ActivationTime.ActivationTimeType = ActivationTimeType.TimeLapse
        Me.ActivationTime.AllowNone = False
        Me.ActivationTime.DateTime = New System.DateTime(CType(0, Long))
        Me.ActivationTime.ForeColor = System.Drawing.Color.Black
        Me.ActivationTime.Location = New System.Drawing.Point(18, 34)
        Me.ActivationTime.Name = "ActivationTime"
        Me.ActivationTime.OverrideGlobalFlatStyle = True
        Me.ActivationTime.Size = New System.Drawing.Size(200, 76)
        Me.ActivationTime.TabIndex = 0
        Me.ActivationTime.TabStop = False
        Me.ActivationTime.TimeLapse = 0
        '
        'grpMarketMode
        '
        Me.grpMarketMode.Controls.Add(Me.cboMarketMode)
        Me.grpMarketMode.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpMarketMode.Location = New System.Drawing.Point(6, 6)
        Me.grpMarketMode.Name = "grpMarketMode"
        Me.grpMarketMode.Size = New System.Drawing.Size(257, 214)
        Me.grpMarketMode.TabIndex = 13
        Me.grpMarketMode.TabStop = False
        Me.grpMarketMode.Text = "Market Mode"
        '
        'cboMarketMode
        '
        Me.cboMarketMode.BackColor = System.Drawing.SystemColors.Window
        Me.cboMarketMode.BorderColor = System.Drawing.Color.Black
        Me.cboMarketMode.DropDownBackColor = System.Drawing.SystemColors.Window
        Me.cboMarketMode.DropDownDisabledForeColor = System.Drawing.SystemColors.WindowText
        Me.cboMarketMode.DropDownDownBackColor = System.Drawing.SystemColors.Window
        Me.cboMarketMode.DropDownForeColor = System.Drawing.SystemColors.WindowText
        Me.cboMarketMode.DropDownOverBackColor = System.Drawing.SystemColors.Window
        Me.cboMarketMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMarketMode.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cboMarketMode.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboMarketMode.Location = New System.Drawing.Point(52, 59)
        Me.cboMarketMode.Name = "cboMarketMode"
        Me.cboMarketMode.Size = New System.Drawing.Size(151, 26)
        Me.cboMarketMode.TabIndex = 0
        Me.cboMarketMode.TabStop = False
        '
        'grpPrice
        '
        Me.grpPrice.Controls.Add(Me.lblImplied)
        Me.grpPrice.Controls.Add(Me.lblAtLeast)
        Me.grpPrice.Controls.Add(Me.numVolume)
        Me.grpPrice.Controls.Add(Me.lblVolume)
        Me.grpPrice.Controls.Add(Me.lblPrice)
        Me.grpPrice.Controls.Add(Me.brbAtBelow)
        Me.grpPrice.Controls.Add(Me.brbAtAbove)
        Me.grpPrice.Controls.Add(Me.bcbImplied)
        Me.grpPrice.Controls.Add(Me.numTriggerPrice)
        Me.grpPrice.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpPrice.Location = New System.Drawing.Point(6, 6)
        Me.grpPrice.Name = "grpPrice"
        Me.grpPrice.Size = New System.Drawing.Size(257, 214)
        Me.grpPrice.TabIndex = 14
        Me.grpPrice.TabStop = False
        '
        'lblImplied
        '
        Me.lblImplied.Location = New System.Drawing.Point(3, 122)
        Me.lblImplied.Name = "lblImplied"
        Me.lblImplied.Size = New System.Drawing.Size(55, 19)
        Me.lblImplied.TabIndex = 19
        Me.lblImplied.Text = "Check"
        Me.lblImplied.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblAtLeast
        '
        Me.lblAtLeast.Location = New System.Drawing.Point(161, 92)
        Me.lblAtLeast.Name = "lblAtLeast"
        Me.lblAtLeast.Size = New System.Drawing.Size(73, 24)
        Me.lblAtLeast.TabIndex = 18
        Me.lblAtLeast.Text = "At Least"
        Me.lblAtLeast.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'numVolume
        '
        Me.numVolume.BackColor = System.Drawing.SystemColors.Control
        Me.numVolume.BackColorDynamic = System.Drawing.Color.Empty
        Me.numVolume.BorderColor = System.Drawing.Color.Black
        Me.numVolume.BorderWidth = 1
        Me.numVolume.DropDownBackColor = System.Drawing.SystemColors.Control
        Me.numVolume.DropDownForeColor = System.Drawing.Color.Black
        Me.numVolume.EditorBackColor = System.Drawing.Color.White
        Me.numVolume.EditorForeColor = System.Drawing.Color.Black
        Me.numVolume.EnableDropDown = False
        Me.numVolume.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numVolume.ForeColor = System.Drawing.Color.Black
        Me.numVolume.HighlightOnFocus = False
        Me.numVolume.InitializeEditor = Nothing
        Me.numVolume.Location = New System.Drawing.Point(64, 91)
        Me.numVolume.Market = Nothing
        Me.numVolume.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.numVolume.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numVolume.Multiline = False
        Me.numVolume.Name = "numVolume"
        Me.numVolume.Pad = PadType.First_Tab_Values
        Me.numVolume.Padding = New System.Windows.Forms.Padding(1)
        Me.numVolume.PadFixedSizeIndex = 0
        Me.numVolume.PadOrientation = PadOrientationType.Left
        Me.numVolume.ReadOnly = True
        Me.numVolume.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.numVolume.Size = New System.Drawing.Size(91, 19)
        Me.numVolume.TabIndex = 15
        Me.numVolume.TabStop = False
        Me.numVolume.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numVolume.TextFieldWidth = 71
        Me.numVolume.UnroundedPrice = False
        Me.numVolume.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblVolume
        '
        Me.lblVolume.Location = New System.Drawing.Point(3, 91)
        Me.lblVolume.Name = "lblVolume"
        Me.lblVolume.Size = New System.Drawing.Size(55, 19)
        Me.lblVolume.TabIndex = 17
        Me.lblVolume.Text = "Volume"
        Me.lblVolume.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblPrice
        '
        Me.lblPrice.Location = New System.Drawing.Point(3, 43)
        Me.lblPrice.Name = "lblPrice"
        Me.lblPrice.Size = New System.Drawing.Size(55, 19)
        Me.lblPrice.TabIndex = 16
        Me.lblPrice.Text = "Price"
        Me.lblPrice.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'brbAtBelow
        '
        Me.brbAtBelow.Appearance = System.Windows.Forms.Appearance.Button
        Me.brbAtBelow.BackColorDynamic = System.Drawing.Color.Empty
        Me.brbAtBelow.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbAtBelow.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.brbAtBelow.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.brbAtBelow.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.brbAtBelow.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.brbAtBelow.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbAtBelow.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbAtBelow.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbAtBelow.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.brbAtBelow.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.brbAtBelow.Location = New System.Drawing.Point(168, 55)
        Me.brbAtBelow.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbAtBelow.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbAtBelow.Name = "brbAtBelow"
        Me.brbAtBelow.Size = New System.Drawing.Size(73, 24)
        Me.brbAtBelow.TabIndex = 14
        Me.brbAtBelow.Tag = "0"
        Me.brbAtBelow.TargetReplaceColor = False
        Me.brbAtBelow.Text = "At or Below"
        Me.brbAtBelow.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.brbAtBelow.TextChecked = Nothing
        '
        'brbAtAbove
        '
        Me.brbAtAbove.Appearance = System.Windows.Forms.Appearance.Button
        Me.brbAtAbove.BackColor = System.Drawing.Color.FromArgb(249, 248, 247)
        Me.brbAtAbove.BackColorDynamic = System.Drawing.Color.Empty
        Me.brbAtAbove.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbAtAbove.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.brbAtAbove.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.brbAtAbove.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.brbAtAbove.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.brbAtAbove.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.brbAtAbove.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbAtAbove.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbAtAbove.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.brbAtAbove.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.brbAtAbove.Location = New System.Drawing.Point(168, 25)
        Me.brbAtAbove.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.brbAtAbove.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.brbAtAbove.Name = "brbAtAbove"
        Me.brbAtAbove.Size = New System.Drawing.Size(73, 24)
        Me.brbAtAbove.TabIndex = 13
        Me.brbAtAbove.Tag = "0"
        Me.brbAtAbove.TargetReplaceColor = False
        Me.brbAtAbove.Text = "At or Above"
        Me.brbAtAbove.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.brbAtAbove.TextChecked = Nothing
        Me.brbAtAbove.UseVisualStyleBackColor = False
        '
        'bcbImplied
        '
        Me.bcbImplied.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbImplied.BackColor = System.Drawing.SystemColors.Control
        Me.bcbImplied.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbImplied.BackgroundCheckedColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.bcbImplied.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbImplied.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.bcbImplied.Checked = True
        Me.bcbImplied.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbImplied.CheckState = System.Windows.Forms.CheckState.Checked
        Me.bcbImplied.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbImplied.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.bcbImplied.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bcbImplied.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bcbImplied.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbImplied.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbImplied.Location = New System.Drawing.Point(64, 122)
        Me.bcbImplied.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bcbImplied.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bcbImplied.Name = "bcbImplied"
        Me.bcbImplied.Size = New System.Drawing.Size(137, 20)
        Me.bcbImplied.TabIndex = 3
        Me.bcbImplied.TargetReplaceColor = False
        Me.bcbImplied.Text = "Real depth only"
        Me.bcbImplied.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbImplied.TextChecked = "Real and Implied depth"
        Me.bcbImplied.UseVisualStyleBackColor = False
        '
        'numTriggerPrice
        '
        Me.numTriggerPrice.BackColor = System.Drawing.SystemColors.Control
        Me.numTriggerPrice.BackColorDynamic = System.Drawing.Color.Empty
        Me.numTriggerPrice.BorderColor = System.Drawing.Color.Black
        Me.numTriggerPrice.BorderWidth = 1
        Me.numTriggerPrice.DropDownBackColor = System.Drawing.SystemColors.Control
        Me.numTriggerPrice.DropDownForeColor = System.Drawing.Color.Black
        Me.numTriggerPrice.EditorBackColor = System.Drawing.Color.White
        Me.numTriggerPrice.EditorForeColor = System.Drawing.Color.Black
        Me.numTriggerPrice.EnableDropDown = False
        Me.numTriggerPrice.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numTriggerPrice.ForeColor = System.Drawing.Color.Black
        Me.numTriggerPrice.HighlightOnFocus = False
        Me.numTriggerPrice.InitializeEditor = Nothing
        Me.numTriggerPrice.Location = New System.Drawing.Point(64, 43)
        Me.numTriggerPrice.Market = Nothing
        Me.numTriggerPrice.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
        Me.numTriggerPrice.Minimum = New Decimal(New Integer() {999999999, 0, 0, -2147483648})
        Me.numTriggerPrice.Multiline = False
        Me.numTriggerPrice.Name = "numTriggerPrice"
        Me.numTriggerPrice.Pad = PadType.First_Tab_Values
        Me.numTriggerPrice.Padding = New System.Windows.Forms.Padding(1)
        Me.numTriggerPrice.PadFixedSizeIndex = 0
        Me.numTriggerPrice.PadOrientation = PadOrientationType.Left
        Me.numTriggerPrice.ReadOnly = True
        Me.numTriggerPrice.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.numTriggerPrice.Size = New System.Drawing.Size(91, 19)
        Me.numTriggerPrice.TabIndex = 5
        Me.numTriggerPrice.TabStop = False
        Me.numTriggerPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numTriggerPrice.TextFieldWidth = 71
        Me.numTriggerPrice.UnroundedPrice = False
        Me.numTriggerPrice.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'CancelActivationTime
        '
        Me.CancelActivationTime.ActivationTimeType = ActivationTimeType.TimeLapse
        Me.CancelActivationTime.AllowNone = True
        Me.CancelActivationTime.DateTime = New System.DateTime(CType(0, Long))
        Me.CancelActivationTime.ForeColor = System.Drawing.Color.Black
        Me.CancelActivationTime.Location = New System.Drawing.Point(18, 34)
        Me.CancelActivationTime.Name = "CancelActivationTime"
        Me.CancelActivationTime.OverrideGlobalFlatStyle = True
        Me.CancelActivationTime.Size = New System.Drawing.Size(200, 77)
        Me.CancelActivationTime.TabIndex = 8
        Me.CancelActivationTime.TabStop = False
        Me.CancelActivationTime.TimeLapse = 0
        '
        'bbOK
        '
        Me.bbOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbOK.BackColor = System.Drawing.SystemColors.Control
        Me.bbOK.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbOK.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbOK.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.bbOK.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbOK.CheckedForeColor = System.Drawing.Color.Black
        Me.bbOK.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbOK.FlatAppearance.BorderSize = 0
        Me.bbOK.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.bbOK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bbOK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bbOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbOK.ImageIndex = 0
        Me.bbOK.Location = New System.Drawing.Point(277, 3)
        Me.bbOK.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bbOK.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bbOK.Name = "bbOK"
        Me.bbOK.Size = New System.Drawing.Size(54, 24)
        Me.bbOK.TabIndex = 17
        Me.bbOK.TabStop = False
        Me.bbOK.TargetReplaceColor = False
        Me.bbOK.Text = "OK"
        Me.bbOK.ToolTipText = Nothing
        Me.bbOK.UseVisualStyleBackColor = False
        '
        'bbCancel
        '
        Me.bbCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbCancel.BackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbCancel.BorderColor = System.Drawing.Color.FromArgb(128, 128, 128)
        Me.bbCancel.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbCancel.CheckedForeColor = System.Drawing.Color.Black
        Me.bbCancel.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbCancel.FlatAppearance.BorderSize = 0
        Me.bbCancel.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(221, 221, 248)
        Me.bbCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bbCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bbCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbCancel.ImageIndex = 0
        Me.bbCancel.Location = New System.Drawing.Point(333, 3)
        Me.bbCancel.MouseDownBackcolor = System.Drawing.Color.FromArgb(133, 146, 181)
        Me.bbCancel.MouseOverBackcolor = System.Drawing.Color.FromArgb(182, 189, 210)
        Me.bbCancel.Name = "bbCancel"
        Me.bbCancel.Size = New System.Drawing.Size(54, 24)
        Me.bbCancel.TabIndex = 18
        Me.bbCancel.TabStop = False
        Me.bbCancel.TargetReplaceColor = False
        Me.bbCancel.Text = "Cancel"
        Me.bbCancel.ToolTipText = Nothing
        Me.bbCancel.UseVisualStyleBackColor = False
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.bbOK)
        Me.pnlBottom.Controls.Add(Me.bbCancel)
        Me.pnlBottom.Controls.Add(Me.pnlBorder)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 246)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(391, 30)
        Me.pnlBottom.TabIndex = 20
        '
        'pnlBorder
        '
        Me.pnlBorder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlBorder.AutoScroll = True
        Me.pnlBorder.BackColor = System.Drawing.SystemColors.Control
        Me.pnlBorder.Controls.Add(Me.txtValidationMessages)
        Me.pnlBorder.Location = New System.Drawing.Point(3, 3)
        Me.pnlBorder.Name = "pnlBorder"
        Me.pnlBorder.Padding = New System.Windows.Forms.Padding(1)
        Me.pnlBorder.Size = New System.Drawing.Size(272, 24)
        Me.pnlBorder.TabIndex = 37
        '
        'txtValidationMessages
        '
        Me.txtValidationMessages.BackColor = System.Drawing.Color.FromArgb(253, 219, 168)
        Me.txtValidationMessages.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtValidationMessages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtValidationMessages.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtValidationMessages.Location = New System.Drawing.Point(1, 1)
        Me.txtValidationMessages.Multiline = True
        Me.txtValidationMessages.Name = "txtValidationMessages"
        Me.txtValidationMessages.ReadOnly = True
        Me.txtValidationMessages.Size = New System.Drawing.Size(270, 22)
        Me.txtValidationMessages.TabIndex = 38
        Me.txtValidationMessages.Visible = False
        Me.txtValidationMessages.WordWrap = False
        '
        'grpCancelActivationTime
        '
        Me.grpCancelActivationTime.Controls.Add(Me.CancelActivationTime)
        Me.grpCancelActivationTime.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpCancelActivationTime.Location = New System.Drawing.Point(6, 6)
        Me.grpCancelActivationTime.Name = "grpCancelActivationTime"
        Me.grpCancelActivationTime.Size = New System.Drawing.Size(257, 214)
        Me.grpCancelActivationTime.TabIndex = 53
        Me.grpCancelActivationTime.TabStop = False
        Me.grpCancelActivationTime.Text = "Activation Cancel Time"
        '
        'grpCancelOrderTime
        '
        Me.grpCancelOrderTime.Controls.Add(Me.CancelOrderTime)
        Me.grpCancelOrderTime.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpCancelOrderTime.Location = New System.Drawing.Point(6, 6)
        Me.grpCancelOrderTime.Name = "grpCancelOrderTime"
        Me.grpCancelOrderTime.Size = New System.Drawing.Size(257, 214)
        Me.grpCancelOrderTime.TabIndex = 54
        Me.grpCancelOrderTime.TabStop = False
        Me.grpCancelOrderTime.Text = "Order Cancel Time"
        '
        'CancelOrderTime
        '
        Me.CancelOrderTime.ActivationTimeType = ActivationTimeType.TimeLapse
        Me.CancelOrderTime.AllowNone = True
        Me.CancelOrderTime.DateTime = New System.DateTime(CType(0, Long))
        Me.CancelOrderTime.ForeColor = System.Drawing.Color.Black
        Me.CancelOrderTime.Location = New System.Drawing.Point(18, 34)
        Me.CancelOrderTime.Name = "CancelOrderTime"
        Me.CancelOrderTime.OverrideGlobalFlatStyle = True
        Me.CancelOrderTime.Size = New System.Drawing.Size(200, 77)
        Me.CancelOrderTime.TabIndex = 9
        Me.CancelOrderTime.TabStop = False
        Me.CancelOrderTime.TimeLapse = 0
        '
        'pnlRight
        '
        Me.pnlRight.Controls.Add(Me.grpActivationTime)
        Me.pnlRight.Controls.Add(Me.grpCancelActivationTime)
        Me.pnlRight.Controls.Add(Me.grpMarketMode)
        Me.pnlRight.Controls.Add(Me.grpCancelOrderTime)
        Me.pnlRight.Controls.Add(Me.grpPrice)
        Me.pnlRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlRight.Location = New System.Drawing.Point(122, 20)
        Me.pnlRight.Name = "pnlRight"
        Me.pnlRight.Padding = New System.Windows.Forms.Padding(6)
        Me.pnlRight.Size = New System.Drawing.Size(269, 226)
        Me.pnlRight.TabIndex = 56
        '
        'ddTabs
        '
        Me.ddTabs.AllowNoActiveTab = False
        Me.ddTabs.AutoSize = True
        Me.ddTabs.Dock = System.Windows.Forms.DockStyle.Top
        Me.ddTabs.DockPaddingAll = 0
        Me.ddTabs.FontMaxSize = 20.0!
        Me.ddTabs.FontMinSize = 6.0!
        Me.ddTabs.HideScroll = False
        Me.ddTabs.Location = New System.Drawing.Point(0, 0)
        Me.ddTabs.Name = "ddTabs"
        Me.ddTabs.ScaleMode = ImageScaleMode.None
        Me.ddTabs.Size = New System.Drawing.Size(391, 20)
        Me.ddTabs.TabIndex = 57
        '
        'frmActivation
        '
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(391, 276)
        Me.Controls.Add(Me.pnlRight)
        Me.Controls.Add(Me.pnlActivationType)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.ddTabs)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmActivation"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.grpActivationType.ResumeLayout(False)
        Me.pnlActivationType.ResumeLayout(False)
        Me.grpActivationTime.ResumeLayout(False)
        Me.grpMarketMode.ResumeLayout(False)
        Me.grpPrice.ResumeLayout(False)
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlBorder.ResumeLayout(False)
        Me.pnlBorder.PerformLayout()
        Me.grpCancelActivationTime.ResumeLayout(False)
        Me.grpCancelOrderTime.ResumeLayout(False)
        Me.pnlRight.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
