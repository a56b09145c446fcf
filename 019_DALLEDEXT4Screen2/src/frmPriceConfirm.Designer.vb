Partial Class frmPriceConfirm

    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)

        If disposing Then
            If Not tsPrices Is Nothing Then
                For Each o As ToolStripItem In tsPrices.Items
                    RemoveHandler o.MouseDown, AddressOf PriceMouseDown
                    RemoveHandler o.MouseUp, AddressOf PriceMouseUp
                Next
            End If
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)

    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents bbClose As APIPlus.BetterButton2
    Friend WithEvents lblHeader As System.Windows.Forms.Label
    Friend WithEvents pnlTop As System.Windows.Forms.Panel
    Friend WithEvents tsTools As System.Windows.Forms.ToolStrip
    Friend WithEvents tscbTrail As APIPlus.ToolStripCheckButton
    Friend WithEvents tscbStop As APIPlus.ToolStripCheckButton
    Friend WithEvents tscbStopSameLimit As APIPlus.ToolStripCheckButton
    Friend WithEvents tscbGTC As APIPlus.ToolStripCheckButton
    Friend WithEvents tscbMIT As APIPlus.ToolStripCheckButton
    Friend WithEvents numVolume As NumPicker2
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents bbTicket As APIPlus.BetterButton2
    Friend WithEvents bbDown As APIPlus.BetterButton2
    Friend WithEvents bbUp As APIPlus.BetterButton2
    Friend WithEvents lblMultipleOrders As System.Windows.Forms.Label
    Friend WithEvents lblVolume As System.Windows.Forms.Label
    Friend WithEvents pnlOrderParam As System.Windows.Forms.Panel
    Friend WithEvents tscbStopLimit As APIPlus.ToolStripCheckButton
    Friend WithEvents pnlQuantities As System.Windows.Forms.Panel
    Friend WithEvents tsQuantity6to10 As APIPlus.ToolStripEX
    Friend WithEvents btnQuantity6 As APIPlus.ToolStripBetterButton
    Friend WithEvents btnQuantity7 As APIPlus.ToolStripBetterButton
    Friend WithEvents btnQuantity8 As APIPlus.ToolStripBetterButton
    Friend WithEvents btnQuantity9 As APIPlus.ToolStripBetterButton
    Friend WithEvents btnQuantity10 As APIPlus.ToolStripBetterButton
    Friend WithEvents tsQuantity1to5 As APIPlus.ToolStripEX
    Friend WithEvents btnQuantity1 As APIPlus.ToolStripBetterButton
    Friend WithEvents btnQuantity2 As APIPlus.ToolStripBetterButton
    Friend WithEvents btnQuantity3 As APIPlus.ToolStripBetterButton
    Friend WithEvents btnQuantity4 As APIPlus.ToolStripBetterButton
    Friend WithEvents btnQuantity5 As APIPlus.ToolStripBetterButton
    Friend WithEvents bbPull As APIPlus.BetterButton2
    Friend WithEvents tsPrices As System.Windows.Forms.ToolStrip

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPriceConfirm))
        Me.tsPrices = New System.Windows.Forms.ToolStrip()
        Me.bbClose = New APIPlus.BetterButton2()
        Me.lblHeader = New System.Windows.Forms.Label()
        Me.pnlTop = New System.Windows.Forms.Panel()
        Me.lblVolume = New System.Windows.Forms.Label()
        Me.numVolume = New DALLEDEX.T4Screen2.NumPicker2()
        Me.lblMultipleOrders = New System.Windows.Forms.Label()
        Me.tsTools = New System.Windows.Forms.ToolStrip()
        Me.tscbTrail = New APIPlus.ToolStripCheckButton()
        Me.tscbGTC = New APIPlus.ToolStripCheckButton()
        Me.tscbStop = New APIPlus.ToolStripCheckButton()
        Me.tscbStopLimit = New APIPlus.ToolStripCheckButton()
        Me.tscbStopSameLimit = New APIPlus.ToolStripCheckButton()
        Me.tscbMIT = New APIPlus.ToolStripCheckButton()
        Me.pnlBottom = New System.Windows.Forms.Panel()
        Me.bbPull = New APIPlus.BetterButton2()
        Me.bbTicket = New APIPlus.BetterButton2()
        Me.bbDown = New APIPlus.BetterButton2()
        Me.bbUp = New APIPlus.BetterButton2()
        Me.pnlOrderParam = New System.Windows.Forms.Panel()
        Me.pnlQuantities = New System.Windows.Forms.Panel()
        Me.tsQuantity1to5 = New APIPlus.ToolStripEX()
        Me.btnQuantity1 = New APIPlus.ToolStripBetterButton()
        Me.btnQuantity2 = New APIPlus.ToolStripBetterButton()
        Me.btnQuantity3 = New APIPlus.ToolStripBetterButton()
        Me.btnQuantity4 = New APIPlus.ToolStripBetterButton()
        Me.btnQuantity5 = New APIPlus.ToolStripBetterButton()
        Me.tsQuantity6to10 = New APIPlus.ToolStripEX()
        Me.btnQuantity6 = New APIPlus.ToolStripBetterButton()
        Me.btnQuantity7 = New APIPlus.ToolStripBetterButton()
        Me.btnQuantity8 = New APIPlus.ToolStripBetterButton()
        Me.btnQuantity9 = New APIPlus.ToolStripBetterButton()
        Me.btnQuantity10 = New APIPlus.ToolStripBetterButton()
        Me.pnlTop.SuspendLayout()
        Me.tsTools.SuspendLayout()
        Me.pnlBottom.SuspendLayout()
        Me.pnlQuantities.SuspendLayout()
        Me.tsQuantity1to5.SuspendLayout()
        Me.tsQuantity6to10.SuspendLayout()
        Me.SuspendLayout()
        '
        'tsPrices
        '
        Me.tsPrices.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.tsPrices.AutoSize = False
        Me.tsPrices.BackColor = System.Drawing.Color.Transparent
        Me.tsPrices.Dock = System.Windows.Forms.DockStyle.None
        Me.tsPrices.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsPrices.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsPrices.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Table
        Me.tsPrices.Location = New System.Drawing.Point(82, 143)
        Me.tsPrices.Name = "tsPrices"
        Me.tsPrices.Padding = New System.Windows.Forms.Padding(0)
        Me.tsPrices.ShowItemToolTips = False
        Me.tsPrices.Size = New System.Drawing.Size(50, 49)
        Me.tsPrices.TabIndex = 0
        '
        'bbClose
        '
        Me.bbClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbClose.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbClose.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbClose.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbClose.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbClose.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bbClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bbClose.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbClose.FlatAppearance.BorderSize = 0
        Me.bbClose.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbClose.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbClose.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbClose.Location = New System.Drawing.Point(153, 3)
        Me.bbClose.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbClose.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbClose.Name = "bbClose"
        Me.bbClose.Size = New System.Drawing.Size(16, 16)
        Me.bbClose.TabIndex = 1
        Me.bbClose.TabStop = False
        Me.bbClose.ToolTipText = Nothing
        Me.bbClose.UseVisualStyleBackColor = True
        '
        'lblHeader
        '
        Me.lblHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lblHeader.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHeader.Location = New System.Drawing.Point(0, 0)
        Me.lblHeader.Name = "lblHeader"
        Me.lblHeader.Size = New System.Drawing.Size(147, 20)
        Me.lblHeader.TabIndex = 2
        Me.lblHeader.Text = "Header"
        Me.lblHeader.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlTop
        '
        Me.pnlTop.Controls.Add(Me.lblVolume)
        Me.pnlTop.Controls.Add(Me.numVolume)
        Me.pnlTop.Controls.Add(Me.bbClose)
        Me.pnlTop.Controls.Add(Me.lblHeader)
        Me.pnlTop.Controls.Add(Me.lblMultipleOrders)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Location = New System.Drawing.Point(0, 0)
        Me.pnlTop.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlTop.Name = "pnlTop"
        Me.pnlTop.Size = New System.Drawing.Size(172, 46)
        Me.pnlTop.TabIndex = 3
        '
        'lblVolume
        '
        Me.lblVolume.AutoSize = True
        Me.lblVolume.Location = New System.Drawing.Point(3, 25)
        Me.lblVolume.Name = "lblVolume"
        Me.lblVolume.Size = New System.Drawing.Size(25, 13)
        Me.lblVolume.TabIndex = 7
        Me.lblVolume.Text = "Vol:"
        Me.lblVolume.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'numVolume
        '
        Me.numVolume.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.numVolume.BackColor = System.Drawing.SystemColors.Control
        Me.numVolume.BackColorDynamic = System.Drawing.Color.Empty
        Me.numVolume.BorderColor = System.Drawing.Color.Black
        Me.numVolume.BorderWidth = 1
        Me.numVolume.EnableDropDown = True
        Me.numVolume.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numVolume.ForeColor = System.Drawing.Color.Black
        Me.numVolume.HighlightOnFocus = False
        Me.numVolume.Location = New System.Drawing.Point(31, 22)
        Me.numVolume.Market = Nothing
        Me.numVolume.Maximum = New Decimal(New Integer() {99999, 0, 0, 0})
        Me.numVolume.Minimum = New Decimal(New Integer() {0, 0, 0, 65536})
        Me.numVolume.Multiline = False
        Me.numVolume.Name = "numVolume"
        Me.numVolume.Pad = DALLEDEX.T4Screen2.PadType.First_Tab_Values
        Me.numVolume.Padding = New System.Windows.Forms.Padding(1)
        Me.numVolume.PadFixedSizeIndex = 0
        Me.numVolume.PadOrientation = DALLEDEX.T4Screen2.PadOrientationType.Left
        Me.numVolume.ReadOnly = False
        Me.numVolume.Size = New System.Drawing.Size(74, 19)
        Me.numVolume.TabIndex = 5
        Me.numVolume.TabStop = False
        Me.numVolume.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numVolume.TextFieldWidth = 36
        Me.numVolume.UnroundedPrice = False
        Me.numVolume.Value = New System.Nullable(Of Decimal)(New Decimal(New Integer() {99999, 0, 0, 0}))
        '
        'lblMultipleOrders
        '
        Me.lblMultipleOrders.Location = New System.Drawing.Point(0, 23)
        Me.lblMultipleOrders.Name = "lblMultipleOrders"
        Me.lblMultipleOrders.Size = New System.Drawing.Size(101, 18)
        Me.lblMultipleOrders.TabIndex = 6
        Me.lblMultipleOrders.Text = "Multiple Orders"
        Me.lblMultipleOrders.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tsTools
        '
        Me.tsTools.BackColor = System.Drawing.Color.Transparent
        Me.tsTools.Dock = System.Windows.Forms.DockStyle.Left
        Me.tsTools.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsTools.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tscbTrail, Me.tscbGTC, Me.tscbStop, Me.tscbStopLimit, Me.tscbStopSameLimit, Me.tscbMIT})
        Me.tsTools.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Table
        Me.tsTools.Location = New System.Drawing.Point(0, 101)
        Me.tsTools.Name = "tsTools"
        Me.tsTools.Padding = New System.Windows.Forms.Padding(0)
        Me.tsTools.ShowItemToolTips = False
        Me.tsTools.Size = New System.Drawing.Size(32, 155)
        Me.tsTools.TabIndex = 4
        '
        'tscbTrail
        '
        Me.tscbTrail.AutoSize = False
        Me.tscbTrail.CheckOnClick = True
        Me.tscbTrail.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tscbTrail.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tscbTrail.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.tscbTrail.Name = "tscbTrail"
        Me.tscbTrail.Size = New System.Drawing.Size(24, 24)
        Me.tscbTrail.SpecialButtonType = APIPlus.SpecialButtonType.None
        '
        'tscbGTC
        '
        Me.tscbGTC.AutoSize = False
        Me.tscbGTC.CheckOnClick = True
        Me.tscbGTC.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tscbGTC.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tscbGTC.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.tscbGTC.Name = "tscbGTC"
        Me.tscbGTC.Size = New System.Drawing.Size(24, 24)
        Me.tscbGTC.SpecialButtonType = APIPlus.SpecialButtonType.None
        '
        'tscbStop
        '
        Me.tscbStop.AutoSize = False
        Me.tscbStop.CheckOnClick = True
        Me.tscbStop.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tscbStop.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tscbStop.Margin = New System.Windows.Forms.Padding(4, 4, 4, 0)
        Me.tscbStop.Name = "tscbStop"
        Me.tscbStop.Size = New System.Drawing.Size(24, 24)
        Me.tscbStop.SpecialButtonType = APIPlus.SpecialButtonType.None
        '
        'tscbStopLimit
        '
        Me.tscbStopLimit.AutoSize = False
        Me.tscbStopLimit.CheckOnClick = True
        Me.tscbStopLimit.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tscbStopLimit.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tscbStopLimit.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.tscbStopLimit.Name = "tscbStopLimit"
        Me.tscbStopLimit.Size = New System.Drawing.Size(24, 24)
        Me.tscbStopLimit.SpecialButtonType = APIPlus.SpecialButtonType.None
        '
        'tscbStopSameLimit
        '
        Me.tscbStopSameLimit.AutoSize = False
        Me.tscbStopSameLimit.CheckOnClick = True
        Me.tscbStopSameLimit.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tscbStopSameLimit.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tscbStopSameLimit.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.tscbStopSameLimit.Name = "tscbStopSameLimit"
        Me.tscbStopSameLimit.Size = New System.Drawing.Size(24, 24)
        Me.tscbStopSameLimit.SpecialButtonType = APIPlus.SpecialButtonType.None
        '
        'tscbMIT
        '
        Me.tscbMIT.AutoSize = False
        Me.tscbMIT.CheckOnClick = True
        Me.tscbMIT.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tscbMIT.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tscbMIT.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.tscbMIT.Name = "tscbMIT"
        Me.tscbMIT.Size = New System.Drawing.Size(24, 24)
        Me.tscbMIT.SpecialButtonType = APIPlus.SpecialButtonType.None
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.bbPull)
        Me.pnlBottom.Controls.Add(Me.bbTicket)
        Me.pnlBottom.Controls.Add(Me.bbDown)
        Me.pnlBottom.Controls.Add(Me.bbUp)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.Location = New System.Drawing.Point(0, 281)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Padding = New System.Windows.Forms.Padding(2)
        Me.pnlBottom.Size = New System.Drawing.Size(172, 27)
        Me.pnlBottom.TabIndex = 5
        '
        'bbPull
        '
        Me.bbPull.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbPull.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbPull.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.bbPull.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbPull.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbPull.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bbPull.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bbPull.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbPull.FlatAppearance.BorderSize = 0
        Me.bbPull.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbPull.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbPull.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbPull.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbPull.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbPull.ImageAlign = System.Drawing.ContentAlignment.BottomRight
        Me.bbPull.Location = New System.Drawing.Point(117, 2)
        Me.bbPull.Margin = New System.Windows.Forms.Padding(0)
        Me.bbPull.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbPull.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbPull.Name = "bbPull"
        Me.bbPull.Size = New System.Drawing.Size(24, 23)
        Me.bbPull.TabIndex = 6
        Me.bbPull.TabStop = False
        Me.bbPull.ToolTipText = Nothing
        Me.bbPull.UseVisualStyleBackColor = True
        Me.bbPull.Visible = False
        '
        'bbTicket
        '
        Me.bbTicket.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.bbTicket.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbTicket.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbTicket.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbTicket.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbTicket.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bbTicket.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bbTicket.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbTicket.FlatAppearance.BorderSize = 0
        Me.bbTicket.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbTicket.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbTicket.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbTicket.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbTicket.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bbTicket.Location = New System.Drawing.Point(31, 2)
        Me.bbTicket.Margin = New System.Windows.Forms.Padding(0)
        Me.bbTicket.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbTicket.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbTicket.Name = "bbTicket"
        Me.bbTicket.Size = New System.Drawing.Size(46, 23)
        Me.bbTicket.TabIndex = 2
        Me.bbTicket.TabStop = False
        Me.bbTicket.Text = "TKT"
        Me.bbTicket.ToolTipText = Nothing
        Me.bbTicket.UseVisualStyleBackColor = True
        '
        'bbDown
        '
        Me.bbDown.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbDown.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbDown.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbDown.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbDown.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bbDown.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bbDown.Dock = System.Windows.Forms.DockStyle.Right
        Me.bbDown.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbDown.FlatAppearance.BorderSize = 0
        Me.bbDown.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbDown.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbDown.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbDown.Location = New System.Drawing.Point(146, 2)
        Me.bbDown.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbDown.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbDown.Name = "bbDown"
        Me.bbDown.Size = New System.Drawing.Size(24, 23)
        Me.bbDown.SpecialButton = APIPlus.SpecialButtonType.Down
        Me.bbDown.TabIndex = 4
        Me.bbDown.TabStop = False
        Me.bbDown.ToolTipText = Nothing
        Me.bbDown.UseVisualStyleBackColor = True
        '
        'bbUp
        '
        Me.bbUp.BackColorDynamic = System.Drawing.Color.Empty
        Me.bbUp.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bbUp.BorderColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.bbUp.CheckedBackColor = System.Drawing.SystemColors.Control
        Me.bbUp.CheckedForeColor = System.Drawing.SystemColors.ControlText
        Me.bbUp.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.bbUp.Dock = System.Windows.Forms.DockStyle.Left
        Me.bbUp.FlatAppearance.BorderColor = System.Drawing.Color.Gray
        Me.bbUp.FlatAppearance.BorderSize = 0
        Me.bbUp.FlatAppearance.CheckedBackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.bbUp.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbUp.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.bbUp.Location = New System.Drawing.Point(2, 2)
        Me.bbUp.Margin = New System.Windows.Forms.Padding(0)
        Me.bbUp.MouseDownBackcolor = System.Drawing.Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
        Me.bbUp.MouseOverBackcolor = System.Drawing.Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.bbUp.Name = "bbUp"
        Me.bbUp.Size = New System.Drawing.Size(24, 23)
        Me.bbUp.SpecialButton = APIPlus.SpecialButtonType.Up
        Me.bbUp.TabIndex = 3
        Me.bbUp.TabStop = False
        Me.bbUp.ToolTipText = Nothing
        Me.bbUp.UseVisualStyleBackColor = True
        '
        'pnlOrderParam
        '
        Me.pnlOrderParam.BackColor = System.Drawing.Color.Transparent
        Me.pnlOrderParam.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlOrderParam.Location = New System.Drawing.Point(0, 256)
        Me.pnlOrderParam.Name = "pnlOrderParam"
        Me.pnlOrderParam.Padding = New System.Windows.Forms.Padding(2, 2, 2, 0)
        Me.pnlOrderParam.Size = New System.Drawing.Size(172, 25)
        Me.pnlOrderParam.TabIndex = 6
        '
        'pnlQuantities
        '
        Me.pnlQuantities.Controls.Add(Me.tsQuantity1to5)
        Me.pnlQuantities.Controls.Add(Me.tsQuantity6to10)
        Me.pnlQuantities.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlQuantities.Location = New System.Drawing.Point(0, 46)
        Me.pnlQuantities.Name = "pnlQuantities"
        Me.pnlQuantities.Size = New System.Drawing.Size(172, 55)
        Me.pnlQuantities.TabIndex = 7
        '
        'tsQuantity1to5
        '
        Me.tsQuantity1to5.ClickThrough = True
        Me.tsQuantity1to5.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnQuantity1, Me.btnQuantity2, Me.btnQuantity3, Me.btnQuantity4, Me.btnQuantity5})
        Me.tsQuantity1to5.Location = New System.Drawing.Point(0, 25)
        Me.tsQuantity1to5.Name = "tsQuantity1to5"
        Me.tsQuantity1to5.ShowItemToolTips = False
        Me.tsQuantity1to5.Size = New System.Drawing.Size(172, 25)
        Me.tsQuantity1to5.TabIndex = 0
        Me.tsQuantity1to5.Text = "ToolStripEX1"
        '
        'btnQuantity1
        '
        Me.btnQuantity1.AutoSize = False
        Me.btnQuantity1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnQuantity1.DoubleClickEnabled = True
        Me.btnQuantity1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnQuantity1.Margin = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.btnQuantity1.MinSize = New System.Drawing.Size(0, 0)
        Me.btnQuantity1.Name = "btnQuantity1"
        Me.btnQuantity1.Size = New System.Drawing.Size(30, 22)
        '
        'btnQuantity2
        '
        Me.btnQuantity2.AutoSize = False
        Me.btnQuantity2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnQuantity2.DoubleClickEnabled = True
        Me.btnQuantity2.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnQuantity2.Margin = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.btnQuantity2.MinSize = New System.Drawing.Size(0, 0)
        Me.btnQuantity2.Name = "btnQuantity2"
        Me.btnQuantity2.Size = New System.Drawing.Size(30, 22)
        '
        'btnQuantity3
        '
        Me.btnQuantity3.AutoSize = False
        Me.btnQuantity3.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnQuantity3.DoubleClickEnabled = True
        Me.btnQuantity3.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnQuantity3.Margin = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.btnQuantity3.MinSize = New System.Drawing.Size(0, 0)
        Me.btnQuantity3.Name = "btnQuantity3"
        Me.btnQuantity3.Size = New System.Drawing.Size(30, 22)
        '
        'btnQuantity4
        '
        Me.btnQuantity4.AutoSize = False
        Me.btnQuantity4.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnQuantity4.DoubleClickEnabled = True
        Me.btnQuantity4.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnQuantity4.Margin = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.btnQuantity4.MinSize = New System.Drawing.Size(0, 0)
        Me.btnQuantity4.Name = "btnQuantity4"
        Me.btnQuantity4.Size = New System.Drawing.Size(30, 22)
        '
        'btnQuantity5
        '
        Me.btnQuantity5.AutoSize = False
        Me.btnQuantity5.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnQuantity5.DoubleClickEnabled = True
        Me.btnQuantity5.Image = CType(resources.GetObject("btnQuantity5.Image"), System.Drawing.Image)
        Me.btnQuantity5.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnQuantity5.Margin = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.btnQuantity5.MinSize = New System.Drawing.Size(0, 0)
        Me.btnQuantity5.Name = "btnQuantity5"
        Me.btnQuantity5.Size = New System.Drawing.Size(30, 22)
        '
        'tsQuantity6to10
        '
        Me.tsQuantity6to10.ClickThrough = True
        Me.tsQuantity6to10.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnQuantity6, Me.btnQuantity7, Me.btnQuantity8, Me.btnQuantity9, Me.btnQuantity10})
        Me.tsQuantity6to10.Location = New System.Drawing.Point(0, 0)
        Me.tsQuantity6to10.Name = "tsQuantity6to10"
        Me.tsQuantity6to10.ShowItemToolTips = False
        Me.tsQuantity6to10.Size = New System.Drawing.Size(172, 25)
        Me.tsQuantity6to10.TabIndex = 1
        Me.tsQuantity6to10.Text = "ToolStripEX2"
        '
        'btnQuantity6
        '
        Me.btnQuantity6.AutoSize = False
        Me.btnQuantity6.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnQuantity6.DoubleClickEnabled = True
        Me.btnQuantity6.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnQuantity6.Margin = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.btnQuantity6.MinSize = New System.Drawing.Size(0, 0)
        Me.btnQuantity6.Name = "btnQuantity6"
        Me.btnQuantity6.Size = New System.Drawing.Size(30, 22)
        '
        'btnQuantity7
        '
        Me.btnQuantity7.AutoSize = False
        Me.btnQuantity7.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnQuantity7.DoubleClickEnabled = True
        Me.btnQuantity7.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnQuantity7.Margin = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.btnQuantity7.MinSize = New System.Drawing.Size(0, 0)
        Me.btnQuantity7.Name = "btnQuantity7"
        Me.btnQuantity7.Size = New System.Drawing.Size(30, 22)
        '
        'btnQuantity8
        '
        Me.btnQuantity8.AutoSize = False
        Me.btnQuantity8.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnQuantity8.DoubleClickEnabled = True
        Me.btnQuantity8.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnQuantity8.Margin = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.btnQuantity8.MinSize = New System.Drawing.Size(0, 0)
        Me.btnQuantity8.Name = "btnQuantity8"
        Me.btnQuantity8.Size = New System.Drawing.Size(30, 22)
        '
        'btnQuantity9
        '
        Me.btnQuantity9.AutoSize = False
        Me.btnQuantity9.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnQuantity9.DoubleClickEnabled = True
        Me.btnQuantity9.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnQuantity9.Margin = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.btnQuantity9.MinSize = New System.Drawing.Size(0, 0)
        Me.btnQuantity9.Name = "btnQuantity9"
        Me.btnQuantity9.Size = New System.Drawing.Size(30, 22)
        '
        'btnQuantity10
        '
        Me.btnQuantity10.AutoSize = False
        Me.btnQuantity10.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnQuantity10.DoubleClickEnabled = True
        Me.btnQuantity10.Image = CType(resources.GetObject("btnQuantity10.Image"), System.Drawing.Image)
        Me.btnQuantity10.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnQuantity10.Margin = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.btnQuantity10.MinSize = New System.Drawing.Size(0, 0)
        Me.btnQuantity10.Name = "btnQuantity10"
        Me.btnQuantity10.Size = New System.Drawing.Size(30, 22)
        '
        'frmPriceConfirm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.bbClose
        Me.ClientSize = New System.Drawing.Size(172, 308)
        Me.ControlBox = False
        Me.Controls.Add(Me.tsTools)
        Me.Controls.Add(Me.pnlQuantities)
        Me.Controls.Add(Me.tsPrices)
        Me.Controls.Add(Me.pnlTop)
        Me.Controls.Add(Me.pnlOrderParam)
        Me.Controls.Add(Me.pnlBottom)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPriceConfirm"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.TopMost = True
        Me.pnlTop.ResumeLayout(False)
        Me.pnlTop.PerformLayout()
        Me.tsTools.ResumeLayout(False)
        Me.tsTools.PerformLayout()
        Me.pnlBottom.ResumeLayout(False)
        Me.pnlQuantities.ResumeLayout(False)
        Me.pnlQuantities.PerformLayout()
        Me.tsQuantity1to5.ResumeLayout(False)
        Me.tsQuantity1to5.PerformLayout()
        Me.tsQuantity6to10.ResumeLayout(False)
        Me.tsQuantity6to10.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
