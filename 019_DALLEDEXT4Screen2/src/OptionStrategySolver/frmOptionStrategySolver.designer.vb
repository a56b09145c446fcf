Namespace OptionStrategySolver
Partial Class frmOptionStrategySolver
    Inherits frmCore
    Implements DALLEDEX.T4Grid.Configuration.IConfigHost

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        pnlLegs = New System.Windows.Forms.Panel()
        NotifyIcon1 = New System.Windows.Forms.NotifyIcon(components)
        NotifyIcon2 = New System.Windows.Forms.NotifyIcon(components)
        tsTools = New DALLEDEX.APIPlus.ToolStripEX()
        btnProperties = New DALLEDEX.APIPlus.ToolStripBetterButton()
        btnBuySell = New DALLEDEX.APIPlus.ToolStripBetterButton()
        btnPitTrade = New DALLEDEX.APIPlus.ToolStripBetterButton()
        btnClear = New DALLEDEX.APIPlus.ToolStripBetterButton()
        btnStrategyTemplate1 = New DALLEDEX.APIPlus.ToolStripBetterButton()
        btnStrategyTemplate2 = New DALLEDEX.APIPlus.ToolStripBetterButton()
        lblNote = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        tsResults = New DALLEDEX.APIPlus.ToolStripEX()
        lblMessages = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoDeltaLabel = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        btnTheoDelta = New DALLEDEX.APIPlus.ToolStripBetterButton()
        lblTheoWeightedDeltaLabel = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        btnTheoWeightedDelta = New DALLEDEX.APIPlus.ToolStripBetterButton()
        lblTheoVegaDollarsLabel = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoVegaDollars = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoVegaLabel = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoVega = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoOEVLabel = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoOEV = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoGammaLabel = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoGamma = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoOEGLabel = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoOEG = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoThetaDollarsLabel = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoThetaDollars = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoThetaLabel = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoTheta = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoOETLabel = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        lblTheoOET = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        tsSolvedName = New DALLEDEX.APIPlus.ToolStripEX()
        btnRFQ = New DALLEDEX.APIPlus.ToolStripBetterButton()
        btnSendToQuoteboard = New DALLEDEX.APIPlus.ToolStripBetterButton()
        btnStrip = New DALLEDEX.APIPlus.ToolStripBetterButton()
        btnControlFutures = New DALLEDEX.APIPlus.ToolStripBetterButton()
        btnSave = New DALLEDEX.APIPlus.ToolStripBetterButton()
        lblStrategyName = New DALLEDEX.APIPlus.ToolStripBetterLabel()
        tsMarket = New DALLEDEX.APIPlus.ToolStripEX()
        btnBidEdge = New DALLEDEX.APIPlus.MinWidthToolStripBetterButton()
        btnBidSize = New DALLEDEX.APIPlus.MinWidthToolStripBetterButton()
        btnBidPrice = New DALLEDEX.APIPlus.MinWidthToolStripBetterButton()
        btnTheoPrice = New DALLEDEX.APIPlus.MinWidthToolStripBetterButton()
        btnOfferPrice = New DALLEDEX.APIPlus.MinWidthToolStripBetterButton()
        btnOfferSize = New DALLEDEX.APIPlus.MinWidthToolStripBetterButton()
        btnOfferEdge = New DALLEDEX.APIPlus.MinWidthToolStripBetterButton()
        scSplitter = New System.Windows.Forms.SplitContainer()
        ttTips = New DALLEDEX.APIPlus.BetterTip()
        tsTools.SuspendLayout()
        tsResults.SuspendLayout()
        tsSolvedName.SuspendLayout()
        tsMarket.SuspendLayout()
        CType(scSplitter, System.ComponentModel.ISupportInitialize).BeginInit()
        scSplitter.Panel1.SuspendLayout()
        scSplitter.Panel2.SuspendLayout()
        scSplitter.SuspendLayout()
        SuspendLayout()
        ' 
        ' pnlLegs
        ' 
        pnlLegs.AutoScroll = True
        pnlLegs.BackColor = System.Drawing.SystemColors.Control
        pnlLegs.Dock = System.Windows.Forms.DockStyle.Fill
        pnlLegs.Location = New System.Drawing.Point(0, 0)
        pnlLegs.Name = "pnlLegs"
        pnlLegs.Padding = New System.Windows.Forms.Padding(0, 0, 0, 25)
        pnlLegs.Size = New System.Drawing.Size(493, 125)
        pnlLegs.TabIndex = 0
        pnlLegs.TabStop = True
        ' 
        ' NotifyIcon1
        ' 
        NotifyIcon1.Text = "NotifyIcon1"
        NotifyIcon1.Visible = True
        ' 
        ' NotifyIcon2
        ' 
        NotifyIcon2.Text = "NotifyIcon2"
        NotifyIcon2.Visible = True
        ' 
        ' tsTools
        ' 
        tsTools.ClickThrough = True
        tsTools.EnablementSuffix = ""
        tsTools.Font = New System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        tsTools.GripMargin = New System.Windows.Forms.Padding(0)
        tsTools.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        tsTools.ImageScalingSize = New System.Drawing.Size(20, 20)
        tsTools.Items.AddRange(New System.Windows.Forms.ToolStripItem() {btnProperties, btnBuySell, btnPitTrade, btnClear, btnStrategyTemplate1, btnStrategyTemplate2, lblNote})
        tsTools.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        tsTools.Location = New System.Drawing.Point(0, 0)
        tsTools.MinimumSize = New System.Drawing.Size(9999, 0)
        tsTools.Name = "tsTools"
        tsTools.Padding = New System.Windows.Forms.Padding(0)
        tsTools.Size = New System.Drawing.Size(9999, 20)
        tsTools.TabIndex = 75
        tsTools.Text = "ToolStrip1"
        ' 
        ' btnProperties
        ' 
        btnProperties.AutoPopDelay = 2000
        btnProperties.AutoSize = False
        btnProperties.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        btnProperties.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        btnProperties.ImageTransparentColor = System.Drawing.Color.Magenta
        btnProperties.Margin = New System.Windows.Forms.Padding(0)
        btnProperties.MinSize = New System.Drawing.Size(20, 20)
        btnProperties.Name = "btnProperties"
        btnProperties.Size = New System.Drawing.Size(20, 20)
        btnProperties.Text = "ToolStripButton3"
        ' 
        ' btnBuySell
        ' 
        btnBuySell.AutoPopDelay = 2000
        btnBuySell.AutoSize = False
        btnBuySell.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        btnBuySell.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        btnBuySell.ImageTransparentColor = System.Drawing.Color.Magenta
        btnBuySell.Margin = New System.Windows.Forms.Padding(0)
        btnBuySell.MinSize = New System.Drawing.Size(20, 20)
        btnBuySell.Name = "btnBuySell"
        btnBuySell.Size = New System.Drawing.Size(20, 20)
        btnBuySell.Text = "B/S"
        btnBuySell.ToolTipText = "Save this Strategy to Option Strategy Window"
        ' 
        ' btnPitTrade
        ' 
        btnPitTrade.AutoPopDelay = 2000
        btnPitTrade.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnPitTrade.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        btnPitTrade.ImageTransparentColor = System.Drawing.Color.Magenta
        btnPitTrade.Margin = New System.Windows.Forms.Padding(0)
        btnPitTrade.MinSize = New System.Drawing.Size(20, 20)
        btnPitTrade.Name = "btnPitTrade"
        btnPitTrade.Size = New System.Drawing.Size(20, 20)
        btnPitTrade.Text = "Pit"
        btnPitTrade.ToolTipText = "Pit trade this strategy"
        ' 
        ' btnClear
        ' 
        btnClear.AutoPopDelay = 2000
        btnClear.AutoSize = False
        btnClear.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        btnClear.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        btnClear.ImageTransparentColor = System.Drawing.Color.Magenta
        btnClear.Margin = New System.Windows.Forms.Padding(0)
        btnClear.MinSize = New System.Drawing.Size(20, 20)
        btnClear.Name = "btnClear"
        btnClear.Size = New System.Drawing.Size(20, 20)
        btnClear.Text = "C"
        btnClear.ToolTipText = "Clear Everything"
        ' 
        ' btnStrategyTemplate1
        ' 
        btnStrategyTemplate1.AutoPopDelay = 2000
        btnStrategyTemplate1.CheckOnClick = True
        btnStrategyTemplate1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnStrategyTemplate1.ImageTransparentColor = System.Drawing.Color.Magenta
        btnStrategyTemplate1.Margin = New System.Windows.Forms.Padding(0)
        btnStrategyTemplate1.MinSize = New System.Drawing.Size(20, 20)
        btnStrategyTemplate1.Name = "btnStrategyTemplate1"
        btnStrategyTemplate1.Size = New System.Drawing.Size(20, 20)
        btnStrategyTemplate1.Text = "T1"
        btnStrategyTemplate1.ToolTipText = "Press to Apply This Strategy Template"
        ' 
        ' btnStrategyTemplate2
        ' 
        btnStrategyTemplate2.AutoPopDelay = 2000
        btnStrategyTemplate2.CheckOnClick = True
        btnStrategyTemplate2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnStrategyTemplate2.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        btnStrategyTemplate2.ImageTransparentColor = System.Drawing.Color.Magenta
        btnStrategyTemplate2.Margin = New System.Windows.Forms.Padding(0)
        btnStrategyTemplate2.MinSize = New System.Drawing.Size(20, 20)
        btnStrategyTemplate2.Name = "btnStrategyTemplate2"
        btnStrategyTemplate2.Size = New System.Drawing.Size(20, 20)
        btnStrategyTemplate2.Text = "T2"
        btnStrategyTemplate2.ToolTipText = "Press to Apply This Strategy Template"
        ' 
        ' lblNote
        ' 
        lblNote.AutoPopDelay = 2000
        lblNote.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        lblNote.Margin = New System.Windows.Forms.Padding(8, 0, 0, 0)
        lblNote.Name = "lblNote"
        lblNote.Size = New System.Drawing.Size(55, 20)
        lblNote.Text = "No Legs"
        lblNote.TextWidthPaddingFactor = CDec(1.1)
        ' 
        ' tsResults
        ' 
        tsResults.ClickThrough = True
        tsResults.EnablementSuffix = ""
        tsResults.Font = New System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        tsResults.GripMargin = New System.Windows.Forms.Padding(0)
        tsResults.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        tsResults.ImageScalingSize = New System.Drawing.Size(16, 20)
        tsResults.Items.AddRange(New System.Windows.Forms.ToolStripItem() {lblMessages, lblTheoDeltaLabel, btnTheoDelta, lblTheoWeightedDeltaLabel, btnTheoWeightedDelta, lblTheoVegaDollarsLabel, lblTheoVegaDollars, lblTheoVegaLabel, lblTheoVega, lblTheoOEVLabel, lblTheoOEV, lblTheoGammaLabel, lblTheoGamma, lblTheoOEGLabel, lblTheoOEG, lblTheoThetaDollarsLabel, lblTheoThetaDollars, lblTheoThetaLabel, lblTheoTheta, lblTheoOETLabel, lblTheoOET})
        tsResults.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        tsResults.Location = New System.Drawing.Point(0, 42)
        tsResults.MinimumSize = New System.Drawing.Size(9999, 0)
        tsResults.Name = "tsResults"
        tsResults.Padding = New System.Windows.Forms.Padding(0)
        tsResults.ShowItemToolTips = False
        tsResults.Size = New System.Drawing.Size(9999, 22)
        tsResults.TabIndex = 76
        tsResults.Text = "ToolStrip1"
        ' 
        ' lblMessages
        ' 
        lblMessages.AutoPopDelay = 2000
        lblMessages.ForeColor = System.Drawing.SystemColors.ControlText
        lblMessages.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblMessages.Name = "lblMessages"
        lblMessages.Size = New System.Drawing.Size(20, 20)
        lblMessages.Text = "M"
        lblMessages.TextWidthPaddingFactor = CDec(1)
        ' 
        ' lblTheoDeltaLabel
        ' 
        lblTheoDeltaLabel.AutoPopDelay = 2000
        lblTheoDeltaLabel.ForeColor = System.Drawing.SystemColors.AppWorkspace
        lblTheoDeltaLabel.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoDeltaLabel.Name = "lblTheoDeltaLabel"
        lblTheoDeltaLabel.Size = New System.Drawing.Size(20, 20)
        lblTheoDeltaLabel.Text = "D"
        lblTheoDeltaLabel.TextWidthPaddingFactor = CDec(1)
        lblTheoDeltaLabel.ToolTipText = "Delta"
        ' 
        ' btnTheoDelta
        ' 
        btnTheoDelta.AutoPopDelay = 2000
        btnTheoDelta.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnTheoDelta.ImageTransparentColor = System.Drawing.Color.Magenta
        btnTheoDelta.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        btnTheoDelta.MinSize = New System.Drawing.Size(20, 20)
        btnTheoDelta.Name = "btnTheoDelta"
        btnTheoDelta.Size = New System.Drawing.Size(20, 20)
        btnTheoDelta.Text = "D"
        btnTheoDelta.ToolTipText = "Delta"
        ' 
        ' lblTheoWeightedDeltaLabel
        ' 
        lblTheoWeightedDeltaLabel.AutoPopDelay = 2000
        lblTheoWeightedDeltaLabel.ForeColor = System.Drawing.SystemColors.AppWorkspace
        lblTheoWeightedDeltaLabel.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoWeightedDeltaLabel.Name = "lblTheoWeightedDeltaLabel"
        lblTheoWeightedDeltaLabel.Size = New System.Drawing.Size(24, 20)
        lblTheoWeightedDeltaLabel.Text = "wD"
        lblTheoWeightedDeltaLabel.TextWidthPaddingFactor = CDec(1)
        lblTheoWeightedDeltaLabel.ToolTipText = "Delta"
        ' 
        ' btnTheoWeightedDelta
        ' 
        btnTheoWeightedDelta.AutoPopDelay = 2000
        btnTheoWeightedDelta.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnTheoWeightedDelta.ImageTransparentColor = System.Drawing.Color.Magenta
        btnTheoWeightedDelta.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        btnTheoWeightedDelta.MinSize = New System.Drawing.Size(20, 20)
        btnTheoWeightedDelta.Name = "btnTheoWeightedDelta"
        btnTheoWeightedDelta.Size = New System.Drawing.Size(22, 20)
        btnTheoWeightedDelta.Text = "wD"
        btnTheoWeightedDelta.ToolTipText = "Delta"
        ' 
        ' lblTheoVegaDollarsLabel
        ' 
        lblTheoVegaDollarsLabel.AutoPopDelay = 2000
        lblTheoVegaDollarsLabel.ForeColor = System.Drawing.SystemColors.AppWorkspace
        lblTheoVegaDollarsLabel.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoVegaDollarsLabel.Name = "lblTheoVegaDollarsLabel"
        lblTheoVegaDollarsLabel.Size = New System.Drawing.Size(20, 20)
        lblTheoVegaDollarsLabel.Text = "V$"
        lblTheoVegaDollarsLabel.TextWidthPaddingFactor = CDec(1)
        lblTheoVegaDollarsLabel.ToolTipText = "Vega"
        ' 
        ' lblTheoVegaDollars
        ' 
        lblTheoVegaDollars.AutoPopDelay = 2000
        lblTheoVegaDollars.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoVegaDollars.Name = "lblTheoVegaDollars"
        lblTheoVegaDollars.Size = New System.Drawing.Size(20, 20)
        lblTheoVegaDollars.Text = "V$"
        lblTheoVegaDollars.TextWidthPaddingFactor = CDec(1)
        lblTheoVegaDollars.ToolTipText = "Vega"
        ' 
        ' lblTheoVegaLabel
        ' 
        lblTheoVegaLabel.AutoPopDelay = 2000
        lblTheoVegaLabel.ForeColor = System.Drawing.SystemColors.AppWorkspace
        lblTheoVegaLabel.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoVegaLabel.Name = "lblTheoVegaLabel"
        lblTheoVegaLabel.Size = New System.Drawing.Size(20, 20)
        lblTheoVegaLabel.Text = "V"
        lblTheoVegaLabel.TextWidthPaddingFactor = CDec(1)
        lblTheoVegaLabel.ToolTipText = "Vega"
        ' 
        ' lblTheoVega
        ' 
        lblTheoVega.AutoPopDelay = 2000
        lblTheoVega.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoVega.Name = "lblTheoVega"
        lblTheoVega.Size = New System.Drawing.Size(20, 20)
        lblTheoVega.Text = "V"
        lblTheoVega.TextWidthPaddingFactor = CDec(1)
        lblTheoVega.ToolTipText = "Vega"
        ' 
        ' lblTheoOEVLabel
        ' 
        lblTheoOEVLabel.AutoPopDelay = 2000
        lblTheoOEVLabel.ForeColor = System.Drawing.SystemColors.AppWorkspace
        lblTheoOEVLabel.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoOEVLabel.Name = "lblTheoOEVLabel"
        lblTheoOEVLabel.Size = New System.Drawing.Size(20, 20)
        lblTheoOEVLabel.Text = "eV"
        lblTheoOEVLabel.TextWidthPaddingFactor = CDec(1)
        lblTheoOEVLabel.ToolTipText = "OEV"
        ' 
        ' lblTheoOEV
        ' 
        lblTheoOEV.AutoPopDelay = 2000
        lblTheoOEV.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoOEV.Name = "lblTheoOEV"
        lblTheoOEV.Size = New System.Drawing.Size(29, 20)
        lblTheoOEV.Text = "OEV"
        lblTheoOEV.TextWidthPaddingFactor = CDec(1)
        lblTheoOEV.ToolTipText = "OEV"
        ' 
        ' lblTheoGammaLabel
        ' 
        lblTheoGammaLabel.AutoPopDelay = 2000
        lblTheoGammaLabel.ForeColor = System.Drawing.SystemColors.AppWorkspace
        lblTheoGammaLabel.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoGammaLabel.Name = "lblTheoGammaLabel"
        lblTheoGammaLabel.Size = New System.Drawing.Size(20, 20)
        lblTheoGammaLabel.Text = "G"
        lblTheoGammaLabel.TextWidthPaddingFactor = CDec(1)
        lblTheoGammaLabel.ToolTipText = "Gamma"
        ' 
        ' lblTheoGamma
        ' 
        lblTheoGamma.AutoPopDelay = 2000
        lblTheoGamma.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoGamma.Name = "lblTheoGamma"
        lblTheoGamma.Size = New System.Drawing.Size(20, 20)
        lblTheoGamma.Text = "G"
        lblTheoGamma.TextWidthPaddingFactor = CDec(1)
        lblTheoGamma.ToolTipText = "Gamma"
        ' 
        ' lblTheoOEGLabel
        ' 
        lblTheoOEGLabel.AutoPopDelay = 2000
        lblTheoOEGLabel.ForeColor = System.Drawing.SystemColors.AppWorkspace
        lblTheoOEGLabel.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoOEGLabel.Name = "lblTheoOEGLabel"
        lblTheoOEGLabel.Size = New System.Drawing.Size(21, 20)
        lblTheoOEGLabel.Text = "eG"
        lblTheoOEGLabel.TextWidthPaddingFactor = CDec(1)
        lblTheoOEGLabel.ToolTipText = "OEG"
        ' 
        ' lblTheoOEG
        ' 
        lblTheoOEG.AutoPopDelay = 2000
        lblTheoOEG.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoOEG.Name = "lblTheoOEG"
        lblTheoOEG.Size = New System.Drawing.Size(30, 20)
        lblTheoOEG.Text = "OEG"
        lblTheoOEG.TextWidthPaddingFactor = CDec(1)
        lblTheoOEG.ToolTipText = "OEG"
        ' 
        ' lblTheoThetaDollarsLabel
        ' 
        lblTheoThetaDollarsLabel.AutoPopDelay = 2000
        lblTheoThetaDollarsLabel.ForeColor = System.Drawing.SystemColors.AppWorkspace
        lblTheoThetaDollarsLabel.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoThetaDollarsLabel.Name = "lblTheoThetaDollarsLabel"
        lblTheoThetaDollarsLabel.Size = New System.Drawing.Size(20, 20)
        lblTheoThetaDollarsLabel.Text = "T$"
        lblTheoThetaDollarsLabel.TextWidthPaddingFactor = CDec(1)
        lblTheoThetaDollarsLabel.ToolTipText = "Theta"
        ' 
        ' lblTheoThetaDollars
        ' 
        lblTheoThetaDollars.AutoPopDelay = 2000
        lblTheoThetaDollars.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoThetaDollars.Name = "lblTheoThetaDollars"
        lblTheoThetaDollars.Size = New System.Drawing.Size(20, 20)
        lblTheoThetaDollars.Text = "T$"
        lblTheoThetaDollars.TextWidthPaddingFactor = CDec(1)
        lblTheoThetaDollars.ToolTipText = "Theta"
        ' 
        ' lblTheoThetaLabel
        ' 
        lblTheoThetaLabel.AutoPopDelay = 2000
        lblTheoThetaLabel.ForeColor = System.Drawing.SystemColors.AppWorkspace
        lblTheoThetaLabel.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoThetaLabel.Name = "lblTheoThetaLabel"
        lblTheoThetaLabel.Size = New System.Drawing.Size(20, 20)
        lblTheoThetaLabel.Text = "T"
        lblTheoThetaLabel.TextWidthPaddingFactor = CDec(1)
        lblTheoThetaLabel.ToolTipText = "Theta"
        ' 
        ' lblTheoTheta
        ' 
        lblTheoTheta.AutoPopDelay = 2000
        lblTheoTheta.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoTheta.Name = "lblTheoTheta"
        lblTheoTheta.Size = New System.Drawing.Size(20, 20)
        lblTheoTheta.Text = "T"
        lblTheoTheta.TextWidthPaddingFactor = CDec(1)
        lblTheoTheta.ToolTipText = "Theta"
        ' 
        ' lblTheoOETLabel
        ' 
        lblTheoOETLabel.AutoPopDelay = 2000
        lblTheoOETLabel.ForeColor = System.Drawing.SystemColors.AppWorkspace
        lblTheoOETLabel.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoOETLabel.Name = "lblTheoOETLabel"
        lblTheoOETLabel.Size = New System.Drawing.Size(20, 20)
        lblTheoOETLabel.Text = "eT"
        lblTheoOETLabel.TextWidthPaddingFactor = CDec(1)
        lblTheoOETLabel.ToolTipText = "OEG"
        ' 
        ' lblTheoOET
        ' 
        lblTheoOET.AutoPopDelay = 2000
        lblTheoOET.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        lblTheoOET.Name = "lblTheoOET"
        lblTheoOET.Size = New System.Drawing.Size(28, 20)
        lblTheoOET.Text = "OET"
        lblTheoOET.TextWidthPaddingFactor = CDec(1)
        lblTheoOET.ToolTipText = "OEG"
        ' 
        ' tsSolvedName
        ' 
        tsSolvedName.ClickThrough = True
        tsSolvedName.EnablementSuffix = ""
        tsSolvedName.Font = New System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        tsSolvedName.GripMargin = New System.Windows.Forms.Padding(0)
        tsSolvedName.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        tsSolvedName.ImageScalingSize = New System.Drawing.Size(20, 20)
        tsSolvedName.Items.AddRange(New System.Windows.Forms.ToolStripItem() {btnRFQ, btnSendToQuoteboard, btnStrip, btnControlFutures, btnSave, lblStrategyName})
        tsSolvedName.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        tsSolvedName.Location = New System.Drawing.Point(0, 20)
        tsSolvedName.MinimumSize = New System.Drawing.Size(9999, 0)
        tsSolvedName.Name = "tsSolvedName"
        tsSolvedName.Padding = New System.Windows.Forms.Padding(0)
        tsSolvedName.Size = New System.Drawing.Size(9999, 22)
        tsSolvedName.TabIndex = 77
        tsSolvedName.Text = "ToolStrip1"
        ' 
        ' btnRFQ
        ' 
        btnRFQ.AutoPopDelay = 2000
        btnRFQ.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnRFQ.ImageTransparentColor = System.Drawing.Color.Magenta
        btnRFQ.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        btnRFQ.MinSize = New System.Drawing.Size(20, 20)
        btnRFQ.Name = "btnRFQ"
        btnRFQ.Size = New System.Drawing.Size(27, 20)
        btnRFQ.Text = "RFQ"
        btnRFQ.ToolTipText = "RFQ"
        ' 
        ' btnSendToQuoteboard
        ' 
        btnSendToQuoteboard.AutoPopDelay = 2000
        btnSendToQuoteboard.AutoSize = False
        btnSendToQuoteboard.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        btnSendToQuoteboard.Enabled = False
        btnSendToQuoteboard.ImageTransparentColor = System.Drawing.Color.Magenta
        btnSendToQuoteboard.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        btnSendToQuoteboard.MinSize = New System.Drawing.Size(20, 20)
        btnSendToQuoteboard.Name = "btnSendToQuoteboard"
        btnSendToQuoteboard.Size = New System.Drawing.Size(20, 20)
        btnSendToQuoteboard.ToolTipText = "RFQ"
        ' 
        ' btnStrip
        ' 
        btnStrip.AutoPopDelay = 2000
        btnStrip.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnStrip.ImageTransparentColor = System.Drawing.Color.Magenta
        btnStrip.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        btnStrip.MinSize = New System.Drawing.Size(20, 20)
        btnStrip.Name = "btnStrip"
        btnStrip.Size = New System.Drawing.Size(29, 20)
        btnStrip.Text = "Strip"
        btnStrip.ToolTipText = "Reset the Strategy"
        ' 
        ' btnControlFutures
        ' 
        btnControlFutures.AutoPopDelay = 2000
        btnControlFutures.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnControlFutures.ImageTransparentColor = System.Drawing.Color.Magenta
        btnControlFutures.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        btnControlFutures.MinSize = New System.Drawing.Size(20, 20)
        btnControlFutures.Name = "btnControlFutures"
        btnControlFutures.Size = New System.Drawing.Size(20, 20)
        btnControlFutures.Text = "G"
        ' 
        ' btnSave
        ' 
        btnSave.AutoPopDelay = 2000
        btnSave.AutoSize = False
        btnSave.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        btnSave.Font = New System.Drawing.Font("Segoe UI", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        btnSave.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        btnSave.ImageTransparentColor = System.Drawing.Color.Magenta
        btnSave.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        btnSave.MinSize = New System.Drawing.Size(20, 20)
        btnSave.Name = "btnSave"
        btnSave.Size = New System.Drawing.Size(20, 20)
        btnSave.Text = "S"
        btnSave.ToolTipText = "Save this Strategy to Option Strategy Window"
        ' 
        ' lblStrategyName
        ' 
        lblStrategyName.AutoPopDelay = 2000
        lblStrategyName.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        lblStrategyName.Margin = New System.Windows.Forms.Padding(8, 2, 0, 0)
        lblStrategyName.Name = "lblStrategyName"
        lblStrategyName.Size = New System.Drawing.Size(165, 20)
        lblStrategyName.Text = "Strategy ( Exchange Name)"
        lblStrategyName.TextWidthPaddingFactor = CDec(1.1)
        ' 
        ' tsMarket
        ' 
        tsMarket.ClickThrough = True
        tsMarket.EnablementSuffix = ""
        tsMarket.Font = New System.Drawing.Font("Segoe UI", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CByte(0))
        tsMarket.GripMargin = New System.Windows.Forms.Padding(0)
        tsMarket.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        tsMarket.ImageScalingSize = New System.Drawing.Size(20, 20)
        tsMarket.Items.AddRange(New System.Windows.Forms.ToolStripItem() {btnBidEdge, btnBidSize, btnBidPrice, btnTheoPrice, btnOfferPrice, btnOfferSize, btnOfferEdge})
        tsMarket.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        tsMarket.Location = New System.Drawing.Point(0, 64)
        tsMarket.MinimumSize = New System.Drawing.Size(9999, 0)
        tsMarket.Name = "tsMarket"
        tsMarket.Padding = New System.Windows.Forms.Padding(0)
        tsMarket.Size = New System.Drawing.Size(9999, 22)
        tsMarket.TabIndex = 78
        tsMarket.Text = "ToolStrip1"
        ' 
        ' btnBidEdge
        ' 
        btnBidEdge.AutoPopDelay = 2000
        btnBidEdge.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnBidEdge.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        btnBidEdge.ImageTransparentColor = System.Drawing.Color.Magenta
        btnBidEdge.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        btnBidEdge.MinimumWidth = 24
        btnBidEdge.MinSize = New System.Drawing.Size(20, 20)
        btnBidEdge.Name = "btnBidEdge"
        btnBidEdge.Size = New System.Drawing.Size(24, 20)
        btnBidEdge.Text = "BE"
        btnBidEdge.ToolTipText = "Best Bid Size"
        ' 
        ' btnBidSize
        ' 
        btnBidSize.AutoPopDelay = 2000
        btnBidSize.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnBidSize.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        btnBidSize.ImageTransparentColor = System.Drawing.Color.Magenta
        btnBidSize.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        btnBidSize.MinimumWidth = 24
        btnBidSize.MinSize = New System.Drawing.Size(20, 20)
        btnBidSize.Name = "btnBidSize"
        btnBidSize.Size = New System.Drawing.Size(24, 20)
        btnBidSize.Text = "BS"
        btnBidSize.ToolTipText = "Best Bid Size"
        ' 
        ' btnBidPrice
        ' 
        btnBidPrice.AutoPopDelay = 2000
        btnBidPrice.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnBidPrice.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        btnBidPrice.ImageTransparentColor = System.Drawing.Color.Magenta
        btnBidPrice.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        btnBidPrice.MinimumWidth = 23
        btnBidPrice.MinSize = New System.Drawing.Size(20, 20)
        btnBidPrice.Name = "btnBidPrice"
        btnBidPrice.Size = New System.Drawing.Size(23, 20)
        btnBidPrice.Text = "B"
        btnBidPrice.ToolTipText = "Best Bid Price"
        ' 
        ' btnTheoPrice
        ' 
        btnTheoPrice.AutoPopDelay = 2000
        btnTheoPrice.BackColor = System.Drawing.SystemColors.Control
        btnTheoPrice.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnTheoPrice.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        btnTheoPrice.ImageTransparentColor = System.Drawing.Color.Magenta
        btnTheoPrice.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        btnTheoPrice.MinimumWidth = 42
        btnTheoPrice.MinSize = New System.Drawing.Size(20, 20)
        btnTheoPrice.Name = "btnTheoPrice"
        btnTheoPrice.Size = New System.Drawing.Size(42, 20)
        btnTheoPrice.Text = "THEO"
        btnTheoPrice.ToolTipText = "Theoretical Value"
        ' 
        ' btnOfferPrice
        ' 
        btnOfferPrice.AutoPopDelay = 2000
        btnOfferPrice.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnOfferPrice.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        btnOfferPrice.ImageTransparentColor = System.Drawing.Color.Magenta
        btnOfferPrice.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        btnOfferPrice.MinimumWidth = 23
        btnOfferPrice.MinSize = New System.Drawing.Size(20, 20)
        btnOfferPrice.Name = "btnOfferPrice"
        btnOfferPrice.Size = New System.Drawing.Size(23, 20)
        btnOfferPrice.Text = "O"
        btnOfferPrice.ToolTipText = "Best Offer Price"
        ' 
        ' btnOfferSize
        ' 
        btnOfferSize.AutoPopDelay = 2000
        btnOfferSize.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnOfferSize.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        btnOfferSize.ImageTransparentColor = System.Drawing.Color.Magenta
        btnOfferSize.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        btnOfferSize.MinimumWidth = 26
        btnOfferSize.MinSize = New System.Drawing.Size(20, 20)
        btnOfferSize.Name = "btnOfferSize"
        btnOfferSize.Size = New System.Drawing.Size(26, 20)
        btnOfferSize.Text = "OS"
        btnOfferSize.ToolTipText = "Best Offer Size"
        ' 
        ' btnOfferEdge
        ' 
        btnOfferEdge.AutoPopDelay = 2000
        btnOfferEdge.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        btnOfferEdge.ImageAlign = System.Drawing.ContentAlignment.BottomLeft
        btnOfferEdge.ImageTransparentColor = System.Drawing.Color.Magenta
        btnOfferEdge.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        btnOfferEdge.MinimumWidth = 26
        btnOfferEdge.MinSize = New System.Drawing.Size(20, 20)
        btnOfferEdge.Name = "btnOfferEdge"
        btnOfferEdge.Size = New System.Drawing.Size(26, 20)
        btnOfferEdge.Text = "OE"
        btnOfferEdge.ToolTipText = "Best Offer Size"
        ' 
        ' scSplitter
        ' 
        scSplitter.Dock = System.Windows.Forms.DockStyle.Fill
        scSplitter.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        scSplitter.Location = New System.Drawing.Point(0, 0)
        scSplitter.Name = "scSplitter"
        scSplitter.Orientation = System.Windows.Forms.Orientation.Horizontal
        ' 
        ' scSplitter.Panel1
        ' 
        scSplitter.Panel1.AutoScroll = True
        scSplitter.Panel1.Controls.Add(tsMarket)
        scSplitter.Panel1.Controls.Add(tsResults)
        scSplitter.Panel1.Controls.Add(tsSolvedName)
        scSplitter.Panel1.Controls.Add(tsTools)
        ' 
        ' scSplitter.Panel2
        ' 
        scSplitter.Panel2.Controls.Add(pnlLegs)
        scSplitter.Size = New System.Drawing.Size(493, 239)
        scSplitter.SplitterDistance = 111
        scSplitter.SplitterWidth = 3
        scSplitter.TabIndex = 79
        scSplitter.TabStop = False
        ' 
        ' ttTips
        ' 
        ttTips.AutoPopDelay = 2000
        ttTips.BackColor = System.Drawing.Color.FromArgb(CByte(255), CByte(255), CByte(225))
        ttTips.InitialDelay = 500
        ttTips.ReshowDelay = 4000
        ' 
        ' frmOptionStrategySolver
        ' 
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        ClientSize = New System.Drawing.Size(493, 239)
        Controls.Add(scSplitter)
        CustomTitleBar = True
        ImeMode = System.Windows.Forms.ImeMode.Disable
        MaximizeBox = False
        MinimizeBox = False
        MinimumSize = New System.Drawing.Size(50, 50)
        Name = "frmOptionStrategySolver"
        RightToLeft = System.Windows.Forms.RightToLeft.No
        Text = "Option Strategy Solver"
        tsTools.ResumeLayout(False)
        tsTools.PerformLayout()
        tsResults.ResumeLayout(False)
        tsResults.PerformLayout()
        tsSolvedName.ResumeLayout(False)
        tsSolvedName.PerformLayout()
        tsMarket.ResumeLayout(False)
        tsMarket.PerformLayout()
        scSplitter.Panel1.ResumeLayout(False)
        scSplitter.Panel1.PerformLayout()
        scSplitter.Panel2.ResumeLayout(False)
        CType(scSplitter, System.ComponentModel.ISupportInitialize).EndInit()
        scSplitter.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

End Class
End Namespace
