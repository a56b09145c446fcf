Imports DALLEDEX.Screen
Imports DALLEDEX.APIPlus
Imports DALLEDEX.Definitions

Partial Public Class VolumeButtons
    Inherits ctlCoreBase
    Implements DALLEDEX.APIPlus.ISettings

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.lblRVolumeNet = New System.Windows.Forms.Label()
        Me.numRightVolume = New DALLEDEX.T4Screen2.NumPicker2()
        Me.lblRVol = New System.Windows.Forms.Label()
        Me.pnlLeftClick = New System.Windows.Forms.Panel()
        Me.numLeftVolume = New DALLEDEX.T4Screen2.NumPicker2()
        Me.lblLVol = New System.Windows.Forms.Label()
        Me.pnlPull = New System.Windows.Forms.Panel()
        Me.bbPull = New DALLEDEX.APIPlus.BetterButton2()
        Me.ttTips = New DALLEDEX.APIPlus.BetterTip()
        Me.bcbTrail = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.bbFlatten = New DALLEDEX.APIPlus.BetterButton2()
        Me.bcbGTC = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.ddcbOCOs = New DALLEDEX.T4Screen2.DropDownCheckBox()
        Me.ddcbActivation = New DALLEDEX.T4Screen2.DropDownCheckBox()
        Me.bcbMX = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.pnlOrderSwitches = New System.Windows.Forms.Panel()
        Me.bbReverse = New DALLEDEX.APIPlus.BetterButton2()
        Me.ddTemplates = New DALLEDEX.T4Screen2.DropDownTabStrip2()
        Me.bcbOrderTypeTemplates = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.bbEditTemplate = New DALLEDEX.APIPlus.BetterButton2()
        Me.bcbAlert = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.ddOrderTypes = New DALLEDEX.T4Screen2.DropDownTabStrip2()
        Me.OCOBar = New DALLEDEX.T4Screen2.OCOBar()
        Me.StopLimitBar = New DALLEDEX.T4Screen2.StopLimitBar()
        Me.pnlOrderTypeParams = New System.Windows.Forms.Panel()
        Me.AutoOCOBar = New DALLEDEX.T4Screen2.AutoOCOBar()
        Me.pnlLeftBars = New System.Windows.Forms.Panel()
        Me.MaxShowBar = New DALLEDEX.T4Screen2.MaxShowBar()
        Me.pnlActivation = New System.Windows.Forms.Panel()
        Me.txtActivation = New System.Windows.Forms.TextBox()
        Me.pnlRightClick = New System.Windows.Forms.Panel()
        Me.pnlAlert = New System.Windows.Forms.Panel()
        Me.bcbAlertAutoReset = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.bcbAlertGTC = New DALLEDEX.APIPlus.BetterCheckboxButton2()
        Me.AlertAutoResetDistanceBar1 = New DALLEDEX.T4Screen2.AlertAutoResetDistanceBar()
        Me.AlertMinVolumeBar1 = New DALLEDEX.T4Screen2.AlertMinVolumeBar()
        Me.pnlLeftClick.SuspendLayout()
        Me.pnlPull.SuspendLayout()
        Me.pnlOrderSwitches.SuspendLayout()
        Me.pnlOrderTypeParams.SuspendLayout()
        Me.pnlLeftBars.SuspendLayout()
        Me.pnlActivation.SuspendLayout()
        Me.pnlRightClick.SuspendLayout()
        Me.pnlAlert.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblRVolumeNet
        '
        Me.lblRVolumeNet.BackColor = System.Drawing.SystemColors.Window
        Me.lblRVolumeNet.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblRVolumeNet.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblRVolumeNet.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblRVolumeNet.Location = New System.Drawing.Point(100, 0)
        Me.lblRVolumeNet.Name = "lblRVolumeNet"
        Me.lblRVolumeNet.Size = New System.Drawing.Size(68, 22)
        Me.lblRVolumeNet.TabIndex = 9
        Me.lblRVolumeNet.Text = "Net"
        Me.lblRVolumeNet.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'numRightVolume
        '
        Me.numRightVolume.BackColor = System.Drawing.SystemColors.Control
        Me.numRightVolume.BackColorDynamic = System.Drawing.Color.Empty
        Me.numRightVolume.BorderColor = System.Drawing.Color.Black
        Me.numRightVolume.BorderWidth = 1
        Me.numRightVolume.Dock = System.Windows.Forms.DockStyle.Left
        Me.numRightVolume.DropDownBackColor = System.Drawing.SystemColors.Control
        Me.numRightVolume.DropDownForeColor = System.Drawing.Color.Black
        Me.numRightVolume.EditorBackColor = System.Drawing.Color.White
        Me.numRightVolume.EditorForeColor = System.Drawing.Color.Black
        Me.numRightVolume.EnableDropDown = True
        Me.numRightVolume.ForeColor = System.Drawing.Color.Black
        Me.numRightVolume.HighlightOnFocus = False
        Me.numRightVolume.Location = New System.Drawing.Point(32, 0)
        Me.numRightVolume.Market = Nothing
        Me.numRightVolume.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.numRightVolume.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.numRightVolume.Multiline = False
        Me.numRightVolume.Name = "numRightVolume"
        Me.numRightVolume.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
        Me.numRightVolume.Padding = New System.Windows.Forms.Padding(1)
        Me.numRightVolume.PadFixedSizeIndex = 0
        Me.numRightVolume.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
        Me.numRightVolume.ReadOnly = False
        Me.numRightVolume.Size = New System.Drawing.Size(68, 15)
        Me.numRightVolume.TabIndex = 0
        Me.numRightVolume.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numRightVolume.TextFieldWidth = 30
        Me.numRightVolume.UnroundedPrice = False
        Me.numRightVolume.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblRVol
        '
        Me.lblRVol.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblRVol.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRVol.Location = New System.Drawing.Point(0, 0)
        Me.lblRVol.Name = "lblRVol"
        Me.lblRVol.Size = New System.Drawing.Size(32, 22)
        Me.lblRVol.TabIndex = 8
        Me.lblRVol.Text = "R:"
        Me.lblRVol.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'pnlLeftClick
        '
        Me.pnlLeftClick.Controls.Add(Me.numLeftVolume)
        Me.pnlLeftClick.Controls.Add(Me.lblLVol)
        Me.pnlLeftClick.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlLeftClick.Location = New System.Drawing.Point(2, 26)
        Me.pnlLeftClick.Name = "pnlLeftClick"
        Me.pnlLeftClick.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.pnlLeftClick.Size = New System.Drawing.Size(518, 26)
        Me.pnlLeftClick.TabIndex = 0
        '
        'numLeftVolume
        '
        Me.numLeftVolume.BackColor = System.Drawing.SystemColors.Control
        Me.numLeftVolume.BackColorDynamic = System.Drawing.Color.Empty
        Me.numLeftVolume.BorderColor = System.Drawing.Color.Black
        Me.numLeftVolume.BorderWidth = 1
        Me.numLeftVolume.Dock = System.Windows.Forms.DockStyle.Left
        Me.numLeftVolume.DropDownBackColor = System.Drawing.SystemColors.Control
        Me.numLeftVolume.DropDownForeColor = System.Drawing.Color.Black
        Me.numLeftVolume.EditorBackColor = System.Drawing.Color.White
        Me.numLeftVolume.EditorForeColor = System.Drawing.Color.Black
        Me.numLeftVolume.EnableDropDown = True
        Me.numLeftVolume.ForeColor = System.Drawing.Color.Black
        Me.numLeftVolume.HighlightOnFocus = False
        Me.numLeftVolume.Location = New System.Drawing.Point(32, 0)
        Me.numLeftVolume.Market = Nothing
        Me.numLeftVolume.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.numLeftVolume.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.numLeftVolume.Multiline = False
        Me.numLeftVolume.Name = "numLeftVolume"
        Me.numLeftVolume.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
        Me.numLeftVolume.Padding = New System.Windows.Forms.Padding(1)
        Me.numLeftVolume.PadFixedSizeIndex = 0
        Me.numLeftVolume.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
        Me.numLeftVolume.ReadOnly = False
        Me.numLeftVolume.Size = New System.Drawing.Size(68, 15)
        Me.numLeftVolume.TabIndex = 0
        Me.numLeftVolume.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numLeftVolume.TextFieldWidth = 30
        Me.numLeftVolume.UnroundedPrice = False
        Me.numLeftVolume.Value = New Decimal(New Integer() {0, 0, 0, 0})
        '
        'lblLVol
        '
        Me.lblLVol.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblLVol.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLVol.Location = New System.Drawing.Point(0, 0)
        Me.lblLVol.Name = "lblLVol"
        Me.lblLVol.Size = New System.Drawing.Size(32, 24)
        Me.lblLVol.TabIndex = 25
        Me.lblLVol.Text = "L:"
        Me.lblLVol.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'pnlPull
        '
        Me.pnlPull.Controls.Add(Me.bbPull)
        Me.pnlPull.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlPull.Location = New System.Drawing.Point(2, 52)
        Me.pnlPull.Name = "pnlPull"
        Me.pnlPull.Size = New System.Drawing.Size(32, 137)
        Me.pnlPull.TabIndex = 26
        '
        'bbPull
        '
        Me.bbPull.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bbPull.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbPull.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbPull.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbPull.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbPull.CheckedForeColor = System.Drawing.Color.Black
        Me.bbPull.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbPull.FlatAppearance.BorderSize = 0
        Me.bbPull.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbPull.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbPull.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbPull.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbPull.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbPull.ImageIndex = 0
        Me.bbPull.Location = New System.Drawing.Point(0, 113)
        Me.bbPull.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbPull.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbPull.Name = "bbPull"
        Me.bbPull.Size = New System.Drawing.Size(24, 24)
        Me.bbPull.TabIndex = 29
        Me.bbPull.TabStop = False
        Me.bbPull.TargetReplaceColor = False
        Me.bbPull.ToolTipText = Nothing
        '
        'ttTips
        '
        Me.ttTips.AutoPopDelay = 2000
        Me.ttTips.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
        Me.ttTips.InitialDelay = 500
        Me.ttTips.ReshowDelay = 4000
        '
        'bcbTrail
        '
        Me.bcbTrail.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbTrail.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbTrail.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbTrail.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbTrail.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbTrail.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbTrail.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbTrail.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbTrail.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbTrail.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbTrail.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbTrail.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbTrail.Location = New System.Drawing.Point(96, 0)
        Me.bcbTrail.Margin = New System.Windows.Forms.Padding(0)
        Me.bcbTrail.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbTrail.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbTrail.Name = "bcbTrail"
        Me.bcbTrail.Size = New System.Drawing.Size(24, 24)
        Me.bcbTrail.TabIndex = 2
        Me.bcbTrail.TabStop = False
        Me.bcbTrail.TargetReplaceColor = False
        Me.bcbTrail.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbTrail.TextChecked = Nothing
        '
        'bbFlatten
        '
        Me.bbFlatten.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbFlatten.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbFlatten.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbFlatten.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbFlatten.CheckedForeColor = System.Drawing.Color.Black
        Me.bbFlatten.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbFlatten.FlatAppearance.BorderSize = 0
        Me.bbFlatten.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbFlatten.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbFlatten.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbFlatten.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbFlatten.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbFlatten.ImageIndex = 0
        Me.bbFlatten.Location = New System.Drawing.Point(0, 0)
        Me.bbFlatten.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbFlatten.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbFlatten.Name = "bbFlatten"
        Me.bbFlatten.Size = New System.Drawing.Size(24, 24)
        Me.bbFlatten.TabIndex = 28
        Me.bbFlatten.TabStop = False
        Me.bbFlatten.TargetReplaceColor = False
        Me.bbFlatten.ToolTipText = Nothing
        '
        'bcbGTC
        '
        Me.bcbGTC.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbGTC.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbGTC.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbGTC.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbGTC.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbGTC.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbGTC.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbGTC.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbGTC.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbGTC.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbGTC.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbGTC.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbGTC.Location = New System.Drawing.Point(208, 0)
        Me.bcbGTC.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbGTC.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbGTC.Name = "bcbGTC"
        Me.bcbGTC.Size = New System.Drawing.Size(24, 24)
        Me.bcbGTC.TabIndex = 32
        Me.bcbGTC.TabStop = False
        Me.bcbGTC.TargetReplaceColor = False
        Me.bcbGTC.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbGTC.TextChecked = Nothing
        '
        'ddcbOCOs
        '
        Me.ddcbOCOs.Checked = False
        Me.ddcbOCOs.DisplayCount = 8
        Me.ddcbOCOs.DropDownTextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ddcbOCOs.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ddcbOCOs.FontMaxSize = 20.0!
        Me.ddcbOCOs.FontMinSize = 6.0!
        Me.ddcbOCOs.Index = 0
        Me.ddcbOCOs.Location = New System.Drawing.Point(176, 0)
        Me.ddcbOCOs.Name = "ddcbOCOs"
        Me.ddcbOCOs.Size = New System.Drawing.Size(32, 24)
        Me.ddcbOCOs.TabIndex = 29
        Me.ddcbOCOs.TabStop = False
        Me.ddcbOCOs.TextChecked = Nothing
        Me.ddcbOCOs.UncheckItem = False
        Me.ddcbOCOs.UncheckItemText = "(All)"
        '
        'ddcbActivation
        '
        Me.ddcbActivation.Checked = False
        Me.ddcbActivation.DisplayCount = 8
        Me.ddcbActivation.DropDownTextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ddcbActivation.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ddcbActivation.FontMaxSize = 20.0!
        Me.ddcbActivation.FontMinSize = 6.0!
        Me.ddcbActivation.Index = 0
        Me.ddcbActivation.Location = New System.Drawing.Point(232, 0)
        Me.ddcbActivation.Name = "ddcbActivation"
        Me.ddcbActivation.Size = New System.Drawing.Size(32, 24)
        Me.ddcbActivation.TabIndex = 34
        Me.ddcbActivation.TabStop = False
        Me.ddcbActivation.TextChecked = Nothing
        Me.ddcbActivation.UncheckItem = False
        Me.ddcbActivation.UncheckItemText = "(All)"
        '
        'bcbMX
        '
        Me.bcbMX.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbMX.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbMX.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbMX.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbMX.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbMX.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbMX.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbMX.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbMX.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbMX.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbMX.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbMX.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbMX.Location = New System.Drawing.Point(120, 0)
        Me.bcbMX.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbMX.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbMX.Name = "bcbMX"
        Me.bcbMX.Size = New System.Drawing.Size(24, 24)
        Me.bcbMX.TabIndex = 26
        Me.bcbMX.TabStop = False
        Me.bcbMX.TargetReplaceColor = False
        Me.bcbMX.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbMX.TextChecked = Nothing
        '
        'pnlOrderSwitches
        '
        Me.pnlOrderSwitches.Controls.Add(Me.bbReverse)
        Me.pnlOrderSwitches.Controls.Add(Me.ddTemplates)
        Me.pnlOrderSwitches.Controls.Add(Me.bcbOrderTypeTemplates)
        Me.pnlOrderSwitches.Controls.Add(Me.bbEditTemplate)
        Me.pnlOrderSwitches.Controls.Add(Me.bbFlatten)
        Me.pnlOrderSwitches.Controls.Add(Me.ddcbActivation)
        Me.pnlOrderSwitches.Controls.Add(Me.bcbGTC)
        Me.pnlOrderSwitches.Controls.Add(Me.bcbAlert)
        Me.pnlOrderSwitches.Controls.Add(Me.ddcbOCOs)
        Me.pnlOrderSwitches.Controls.Add(Me.ddOrderTypes)
        Me.pnlOrderSwitches.Controls.Add(Me.bcbMX)
        Me.pnlOrderSwitches.Controls.Add(Me.bcbTrail)
        Me.pnlOrderSwitches.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlOrderSwitches.Location = New System.Drawing.Point(34, 52)
        Me.pnlOrderSwitches.Name = "pnlOrderSwitches"
        Me.pnlOrderSwitches.Size = New System.Drawing.Size(486, 24)
        Me.pnlOrderSwitches.TabIndex = 27
        '
        'bbReverse
        '
        Me.bbReverse.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbReverse.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbReverse.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbReverse.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbReverse.CheckedForeColor = System.Drawing.Color.Black
        Me.bbReverse.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbReverse.FlatAppearance.BorderSize = 0
        Me.bbReverse.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbReverse.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbReverse.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbReverse.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbReverse.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbReverse.ImageIndex = 0
        Me.bbReverse.Location = New System.Drawing.Point(32, 0)
        Me.bbReverse.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbReverse.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbReverse.Name = "bbReverse"
        Me.bbReverse.Size = New System.Drawing.Size(24, 24)
        Me.bbReverse.TabIndex = 38
        Me.bbReverse.TabStop = False
        Me.bbReverse.TargetReplaceColor = False
        Me.bbReverse.ToolTipText = Nothing
        '
        'ddTemplates
        '
        Me.ddTemplates.AllowNoActiveTab = False
        Me.ddTemplates.AutoSize = True
        Me.ddTemplates.DockPaddingAll = 0
        Me.ddTemplates.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ddTemplates.FontMaxSize = 20.0!
        Me.ddTemplates.FontMinSize = 6.0!
        Me.ddTemplates.HideScroll = False
        Me.ddTemplates.Location = New System.Drawing.Point(321, 1)
        Me.ddTemplates.Name = "ddTemplates"
        Me.ddTemplates.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.Normal
        Me.ddTemplates.Size = New System.Drawing.Size(140, 24)
        Me.ddTemplates.TabIndex = 37
        Me.ddTemplates.TabStop = False
        '
        'bcbOrderTypeTemplates
        '
        Me.bcbOrderTypeTemplates.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbOrderTypeTemplates.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbOrderTypeTemplates.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbOrderTypeTemplates.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbOrderTypeTemplates.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbOrderTypeTemplates.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbOrderTypeTemplates.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbOrderTypeTemplates.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbOrderTypeTemplates.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbOrderTypeTemplates.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbOrderTypeTemplates.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbOrderTypeTemplates.Location = New System.Drawing.Point(64, 0)
        Me.bcbOrderTypeTemplates.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbOrderTypeTemplates.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbOrderTypeTemplates.Name = "bcbOrderTypeTemplates"
        Me.bcbOrderTypeTemplates.Size = New System.Drawing.Size(24, 24)
        Me.bcbOrderTypeTemplates.TabIndex = 35
        Me.bcbOrderTypeTemplates.TabStop = False
        Me.bcbOrderTypeTemplates.TargetReplaceColor = False
        Me.bcbOrderTypeTemplates.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbOrderTypeTemplates.TextChecked = Nothing
        Me.bcbOrderTypeTemplates.UseVisualStyleBackColor = True
        '
        'bbEditTemplate
        '
        Me.bbEditTemplate.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbEditTemplate.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbEditTemplate.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbEditTemplate.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbEditTemplate.CheckedForeColor = System.Drawing.Color.Black
        Me.bbEditTemplate.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbEditTemplate.FlatAppearance.BorderSize = 0
        Me.bbEditTemplate.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbEditTemplate.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbEditTemplate.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbEditTemplate.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbEditTemplate.Location = New System.Drawing.Point(296, 0)
        Me.bbEditTemplate.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbEditTemplate.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbEditTemplate.Name = "bbEditTemplate"
        Me.bbEditTemplate.Size = New System.Drawing.Size(12, 24)
        Me.bbEditTemplate.TabIndex = 1
        Me.bbEditTemplate.TabStop = False
        Me.bbEditTemplate.TargetReplaceColor = False
        Me.bbEditTemplate.Text = "..."
        Me.bbEditTemplate.ToolTipText = Nothing
        Me.bbEditTemplate.UseVisualStyleBackColor = True
        '
        'bcbAlert
        '
        Me.bcbAlert.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbAlert.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbAlert.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbAlert.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.bcbAlert.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbAlert.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbAlert.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbAlert.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbAlert.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbAlert.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbAlert.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbAlert.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbAlert.Location = New System.Drawing.Point(263, 0)
        Me.bcbAlert.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbAlert.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbAlert.Name = "bcbAlert"
        Me.bcbAlert.Size = New System.Drawing.Size(24, 24)
        Me.bcbAlert.TabIndex = 36
        Me.bcbAlert.TabStop = False
        Me.bcbAlert.TargetReplaceColor = False
        Me.bcbAlert.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbAlert.TextChecked = Nothing
        '
        'ddOrderTypes
        '
        Me.ddOrderTypes.AllowNoActiveTab = True
        Me.ddOrderTypes.DockPaddingAll = 0
        Me.ddOrderTypes.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ddOrderTypes.FontMaxSize = 20.0!
        Me.ddOrderTypes.FontMinSize = 6.0!
        Me.ddOrderTypes.HideScroll = True
        Me.ddOrderTypes.Location = New System.Drawing.Point(144, 0)
        Me.ddOrderTypes.Name = "ddOrderTypes"
        Me.ddOrderTypes.ScaleMode = DALLEDEX.APIPlus.ImageScaleMode.Normal
        Me.ddOrderTypes.Size = New System.Drawing.Size(32, 24)
        Me.ddOrderTypes.TabIndex = 33
        Me.ddOrderTypes.TabStop = False
        '
        'OCOBar
        '
        Me.OCOBar.BuyOrderText = System.Drawing.Color.Empty
        Me.OCOBar.Dock = System.Windows.Forms.DockStyle.Left
        Me.OCOBar.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OCOBar.Location = New System.Drawing.Point(112, 4)
        Me.OCOBar.Name = "OCOBar"
        Me.OCOBar.OrderSubmit = Nothing
        Me.OCOBar.OverrideGlobalFlatStyle = True
        Me.OCOBar.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.OCOBar.SellOrderText = System.Drawing.Color.Empty
        Me.OCOBar.Size = New System.Drawing.Size(24, 61)
        Me.OCOBar.TabIndex = 28
        Me.OCOBar.TabStop = False
        '
        'StopLimitBar
        '
        Me.StopLimitBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.StopLimitBar.Location = New System.Drawing.Point(0, 21)
        Me.StopLimitBar.Name = "StopLimitBar"
        Me.StopLimitBar.OverrideGlobalFlatStyle = True
        Me.StopLimitBar.Padding = New System.Windows.Forms.Padding(2)
        Me.StopLimitBar.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StopLimitBar.Size = New System.Drawing.Size(112, 22)
        Me.StopLimitBar.TabIndex = 30
        Me.StopLimitBar.TabStop = False
        '
        'pnlOrderTypeParams
        '
        Me.pnlOrderTypeParams.Controls.Add(Me.AutoOCOBar)
        Me.pnlOrderTypeParams.Controls.Add(Me.OCOBar)
        Me.pnlOrderTypeParams.Controls.Add(Me.pnlLeftBars)
        Me.pnlOrderTypeParams.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlOrderTypeParams.Location = New System.Drawing.Point(34, 76)
        Me.pnlOrderTypeParams.Name = "pnlOrderTypeParams"
        Me.pnlOrderTypeParams.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.pnlOrderTypeParams.Size = New System.Drawing.Size(486, 65)
        Me.pnlOrderTypeParams.TabIndex = 3
        '
        'AutoOCOBar
        '
        Me.AutoOCOBar.Dock = System.Windows.Forms.DockStyle.Left
        Me.AutoOCOBar.IsTrailing = False
        Me.AutoOCOBar.Location = New System.Drawing.Point(136, 4)
        Me.AutoOCOBar.Name = "AutoOCOBar"
        Me.AutoOCOBar.OverrideGlobalFlatStyle = True
        Me.AutoOCOBar.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.AutoOCOBar.Size = New System.Drawing.Size(123, 61)
        Me.AutoOCOBar.TabIndex = 32
        Me.AutoOCOBar.TabStop = False
        '
        'pnlLeftBars
        '
        Me.pnlLeftBars.Controls.Add(Me.StopLimitBar)
        Me.pnlLeftBars.Controls.Add(Me.MaxShowBar)
        Me.pnlLeftBars.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlLeftBars.Location = New System.Drawing.Point(0, 4)
        Me.pnlLeftBars.Name = "pnlLeftBars"
        Me.pnlLeftBars.Size = New System.Drawing.Size(112, 61)
        Me.pnlLeftBars.TabIndex = 34
        '
        'MaxShowBar
        '
        Me.MaxShowBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.MaxShowBar.Location = New System.Drawing.Point(0, 0)
        Me.MaxShowBar.MaxShow = 2
        Me.MaxShowBar.Name = "MaxShowBar"
        Me.MaxShowBar.Size = New System.Drawing.Size(112, 21)
        Me.MaxShowBar.TabIndex = 33
        Me.MaxShowBar.TabStop = False
        '
        'pnlActivation
        '
        Me.pnlActivation.Controls.Add(Me.txtActivation)
        Me.pnlActivation.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlActivation.Location = New System.Drawing.Point(34, 141)
        Me.pnlActivation.Name = "pnlActivation"
        Me.pnlActivation.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.pnlActivation.Size = New System.Drawing.Size(486, 24)
        Me.pnlActivation.TabIndex = 33
        '
        'txtActivation
        '
        Me.txtActivation.BackColor = System.Drawing.Color.White
        Me.txtActivation.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtActivation.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtActivation.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtActivation.Location = New System.Drawing.Point(0, 4)
        Me.txtActivation.Multiline = True
        Me.txtActivation.Name = "txtActivation"
        Me.txtActivation.ReadOnly = True
        Me.txtActivation.Size = New System.Drawing.Size(486, 20)
        Me.txtActivation.TabIndex = 33
        Me.txtActivation.TabStop = False
        Me.txtActivation.WordWrap = False
        '
        'pnlRightClick
        '
        Me.pnlRightClick.Controls.Add(Me.lblRVolumeNet)
        Me.pnlRightClick.Controls.Add(Me.numRightVolume)
        Me.pnlRightClick.Controls.Add(Me.lblRVol)
        Me.pnlRightClick.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlRightClick.Location = New System.Drawing.Point(2, 2)
        Me.pnlRightClick.Name = "pnlRightClick"
        Me.pnlRightClick.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.pnlRightClick.Size = New System.Drawing.Size(518, 24)
        Me.pnlRightClick.TabIndex = 1
        '
        'pnlAlert
        '
        Me.pnlAlert.Controls.Add(Me.bcbAlertAutoReset)
        Me.pnlAlert.Controls.Add(Me.bcbAlertGTC)
        Me.pnlAlert.Controls.Add(Me.AlertAutoResetDistanceBar1)
        Me.pnlAlert.Controls.Add(Me.AlertMinVolumeBar1)
        Me.pnlAlert.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlAlert.Location = New System.Drawing.Point(34, 165)
        Me.pnlAlert.Name = "pnlAlert"
        Me.pnlAlert.Size = New System.Drawing.Size(486, 24)
        Me.pnlAlert.TabIndex = 34
        Me.pnlAlert.Visible = False
        '
        'bcbAlertAutoReset
        '
        Me.bcbAlertAutoReset.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbAlertAutoReset.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbAlertAutoReset.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbAlertAutoReset.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbAlertAutoReset.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbAlertAutoReset.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbAlertAutoReset.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbAlertAutoReset.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbAlertAutoReset.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbAlertAutoReset.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbAlertAutoReset.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbAlertAutoReset.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbAlertAutoReset.Location = New System.Drawing.Point(120, 0)
        Me.bcbAlertAutoReset.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbAlertAutoReset.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbAlertAutoReset.Name = "bcbAlertAutoReset"
        Me.bcbAlertAutoReset.Size = New System.Drawing.Size(24, 24)
        Me.bcbAlertAutoReset.TabIndex = 37
        Me.bcbAlertAutoReset.TabStop = False
        Me.bcbAlertAutoReset.TargetReplaceColor = False
        Me.bcbAlertAutoReset.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbAlertAutoReset.TextChecked = Nothing
        '
        'bcbAlertGTC
        '
        Me.bcbAlertGTC.Appearance = System.Windows.Forms.Appearance.Button
        Me.bcbAlertGTC.BackColorDynamic = System.Drawing.Color.Empty
        Me.bcbAlertGTC.BackgroundCheckedColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbAlertGTC.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bcbAlertGTC.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bcbAlertGTC.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bcbAlertGTC.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bcbAlertGTC.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bcbAlertGTC.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbAlertGTC.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbAlertGTC.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bcbAlertGTC.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bcbAlertGTC.Location = New System.Drawing.Point(228, 0)
        Me.bcbAlertGTC.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bcbAlertGTC.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bcbAlertGTC.Name = "bcbAlertGTC"
        Me.bcbAlertGTC.Size = New System.Drawing.Size(24, 24)
        Me.bcbAlertGTC.TabIndex = 33
        Me.bcbAlertGTC.TabStop = False
        Me.bcbAlertGTC.TargetReplaceColor = False
        Me.bcbAlertGTC.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.bcbAlertGTC.TextChecked = Nothing
        '
        'AlertAutoResetDistanceBar1
        '
        Me.AlertAutoResetDistanceBar1.BackColor = System.Drawing.SystemColors.Control
        Me.AlertAutoResetDistanceBar1.ForeColor = System.Drawing.Color.Black
        Me.AlertAutoResetDistanceBar1.Location = New System.Drawing.Point(144, 0)
        Me.AlertAutoResetDistanceBar1.Name = "AlertAutoResetDistanceBar1"
        Me.AlertAutoResetDistanceBar1.Padding = New System.Windows.Forms.Padding(2)
        Me.AlertAutoResetDistanceBar1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.AlertAutoResetDistanceBar1.Size = New System.Drawing.Size(80, 22)
        Me.AlertAutoResetDistanceBar1.TabIndex = 1
        '
        'AlertMinVolumeBar1
        '
        Me.AlertMinVolumeBar1.Location = New System.Drawing.Point(0, 0)
        Me.AlertMinVolumeBar1.Name = "AlertMinVolumeBar1"
        Me.AlertMinVolumeBar1.Size = New System.Drawing.Size(113, 22)
        Me.AlertMinVolumeBar1.TabIndex = 0
        Me.AlertMinVolumeBar1.Value = 0
        '
        'VolumeButtons
        '
        Me.Controls.Add(Me.pnlOrderTypeParams)
        Me.Controls.Add(Me.pnlOrderSwitches)
        Me.Controls.Add(Me.pnlActivation)
        Me.Controls.Add(Me.pnlAlert)
        Me.Controls.Add(Me.pnlPull)
        Me.Controls.Add(Me.pnlLeftClick)
        Me.Controls.Add(Me.pnlRightClick)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "VolumeButtons"
        Me.Padding = New System.Windows.Forms.Padding(2)
        Me.Size = New System.Drawing.Size(522, 191)
        Me.pnlLeftClick.ResumeLayout(False)
        Me.pnlPull.ResumeLayout(False)
        Me.pnlOrderSwitches.ResumeLayout(False)
        Me.pnlOrderSwitches.PerformLayout()
        Me.pnlOrderTypeParams.ResumeLayout(False)
        Me.pnlLeftBars.ResumeLayout(False)
        Me.pnlActivation.ResumeLayout(False)
        Me.pnlActivation.PerformLayout()
        Me.pnlRightClick.ResumeLayout(False)
        Me.pnlAlert.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
