Imports DALLEDEX.APIPlus
Imports System.Drawing
Imports System.Math

Partial Public Class ContractTicket
	Inherits ctlCoreBase
	Implements DALLEDEX.APIPlus.ISettings

#Region " Component Designer generated code "

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
		ttTips = New BetterTip()
		bbBuy6 = New BetterButton2()
		bbBuy5 = New BetterButton2()
		bbBuy4 = New BetterButton2()
		bbBuyPull = New BetterButton2()
		bbBuy3 = New BetterButton2()
		bbBuy2 = New BetterButton2()
		bbBuy1 = New BetterButton2()
		bbBuyHitOffer = New BetterButton2()
		bbBuy = New BetterButton2()
		bbBuyRevise = New BetterButton2()
		bbBuyReviseCancel = New BetterButton2()
		npBuyPrice = New NumPicker2()
		bcbBuyTrack = New BetterCheckboxButton2()
		bbBuyJoinBid = New BetterButton2()
		bbSellPull = New BetterButton2()
		bbSell6 = New BetterButton2()
		bbSell5 = New BetterButton2()
		bbSell4 = New BetterButton2()
		bbSell3 = New BetterButton2()
		bbSell2 = New BetterButton2()
		bbSell1 = New BetterButton2()
		bbSellHitBid = New BetterButton2()
		bbSell = New BetterButton2()
		bbSellRevise = New BetterButton2()
		bbSellReviseCancel = New BetterButton2()
		npSellPrice = New NumPicker2()
		bcbSellTrack = New BetterCheckboxButton2()
		bbSellJoinOffer = New BetterButton2()
		bbSellPull2 = New BetterButton2()
		bbBuyPull2 = New BetterButton2()
		flxBuyWorking = New T4Grid.T4Grid()
		flxSellWorking = New T4Grid.T4Grid()
		pnlBuy = New System.Windows.Forms.Panel()
		BuyGridPanel = New System.Windows.Forms.Panel()
		pnlSell = New System.Windows.Forms.Panel()
		SellGridPanel = New System.Windows.Forms.Panel()
		pnlSellTop = New System.Windows.Forms.Panel()
		lblOfferCaption = New System.Windows.Forms.Label()
		pnlBuyBottom = New System.Windows.Forms.Panel()
		lblBidCaption = New System.Windows.Forms.Label()
		pnlBuy.SuspendLayout()
		BuyGridPanel.SuspendLayout()
		pnlSell.SuspendLayout()
		SellGridPanel.SuspendLayout()
		pnlSellTop.SuspendLayout()
		pnlBuyBottom.SuspendLayout()
		SuspendLayout()
		'
		'ttTips
		'
		ttTips.AutoPopDelay = 2000
		ttTips.BackColor = Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(225, Byte), Integer))
		ttTips.InitialDelay = 500
		ttTips.ReshowDelay = 4000
		'
		'bbBuy6
		'
		bbBuy6.BackColorDynamic = Color.Empty
		bbBuy6.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbBuy6.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbBuy6.CheckedBackColor = SystemColors.Control
		bbBuy6.CheckedForeColor = Color.Black
		bbBuy6.FlatAppearance.BorderColor = Color.Gray
		bbBuy6.FlatAppearance.BorderSize = 0
		bbBuy6.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbBuy6.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuy6.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuy6.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbBuy6.ImageIndex = 2
		bbBuy6.Location = New Point(76, 104)
		bbBuy6.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuy6.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuy6.Name = "bbBuy6"
		bbBuy6.Size = New Size(32, DEF_TRADEVOLUME6)
		bbBuy6.TabIndex = 44
		bbBuy6.TabStop = False
		bbBuy6.TargetReplaceColor = False
		bbBuy6.Text = "6"
		ttTips.SetToolTip(bbBuy6, "Buy this volume at the specified price above")
		bbBuy6.ToolTipText = Nothing
		'
		'bbBuy5
		'
		bbBuy5.BackColorDynamic = Color.Empty
		bbBuy5.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbBuy5.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbBuy5.CheckedBackColor = SystemColors.Control
		bbBuy5.CheckedForeColor = Color.Black
		bbBuy5.FlatAppearance.BorderColor = Color.Gray
		bbBuy5.FlatAppearance.BorderSize = 0
		bbBuy5.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbBuy5.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuy5.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuy5.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbBuy5.ImageIndex = 2
		bbBuy5.Location = New Point(40, 104)
		bbBuy5.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuy5.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuy5.Name = "bbBuy5"
		bbBuy5.Size = New Size(32, DEF_TRADEVOLUME6)
		bbBuy5.TabIndex = 43
		bbBuy5.TabStop = False
		bbBuy5.TargetReplaceColor = False
		bbBuy5.Text = "5"
		ttTips.SetToolTip(bbBuy5, "Buy this volume at the specified price above")
		bbBuy5.ToolTipText = Nothing
		'
		'bbBuy4
		'
		bbBuy4.BackColorDynamic = Color.Empty
		bbBuy4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbBuy4.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbBuy4.CheckedBackColor = SystemColors.Control
		bbBuy4.CheckedForeColor = Color.Black
		bbBuy4.FlatAppearance.BorderColor = Color.Gray
		bbBuy4.FlatAppearance.BorderSize = 0
		bbBuy4.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbBuy4.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuy4.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuy4.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbBuy4.ImageIndex = 2
		bbBuy4.Location = New Point(4, 104)
		bbBuy4.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuy4.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuy4.Name = "bbBuy4"
		bbBuy4.Size = New Size(32, DEF_TRADEVOLUME6)
		bbBuy4.TabIndex = 42
		bbBuy4.TabStop = False
		bbBuy4.TargetReplaceColor = False
		bbBuy4.Text = "4"
		ttTips.SetToolTip(bbBuy4, "Buy this volume at the specified price above")
		bbBuy4.ToolTipText = Nothing
		'
		'bbBuyPull
		'
		bbBuyPull.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		bbBuyPull.BackColorDynamic = Color.Empty
		bbBuyPull.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbBuyPull.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbBuyPull.CheckedBackColor = SystemColors.Control
		bbBuyPull.CheckedForeColor = Color.Black
		bbBuyPull.FlatAppearance.BorderColor = Color.Gray
		bbBuyPull.FlatAppearance.BorderSize = 0
		bbBuyPull.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbBuyPull.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuyPull.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuyPull.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbBuyPull.Font = New Font("Microsoft Sans Serif", 14.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
		bbBuyPull.ImageIndex = 0
		bbBuyPull.Location = New Point(92, 56)
		bbBuyPull.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuyPull.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuyPull.Name = "bbBuyPull"
		bbBuyPull.Size = New Size(DEF_TRADEVOLUME6, DEF_TRADEVOLUME6)
		bbBuyPull.TabIndex = 41
		bbBuyPull.TabStop = False
		bbBuyPull.TargetReplaceColor = False
		ttTips.SetToolTip(bbBuyPull, "Pull all working bids")
		bbBuyPull.ToolTipText = Nothing
		'
		'bbBuy3
		'
		bbBuy3.BackColorDynamic = Color.Empty
		bbBuy3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbBuy3.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbBuy3.CheckedBackColor = SystemColors.Control
		bbBuy3.CheckedForeColor = Color.Black
		bbBuy3.FlatAppearance.BorderColor = Color.Gray
		bbBuy3.FlatAppearance.BorderSize = 0
		bbBuy3.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbBuy3.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuy3.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuy3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbBuy3.ImageIndex = 2
		bbBuy3.Location = New Point(76, 80)
		bbBuy3.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuy3.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuy3.Name = "bbBuy3"
		bbBuy3.Size = New Size(32, DEF_TRADEVOLUME6)
		bbBuy3.TabIndex = 39
		bbBuy3.TabStop = False
		bbBuy3.TargetReplaceColor = False
		bbBuy3.Text = "3"
		ttTips.SetToolTip(bbBuy3, "Buy this volume at the specified price above")
		bbBuy3.ToolTipText = Nothing
		'
		'bbBuy2
		'
		bbBuy2.BackColorDynamic = Color.Empty
		bbBuy2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbBuy2.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbBuy2.CheckedBackColor = SystemColors.Control
		bbBuy2.CheckedForeColor = Color.Black
		bbBuy2.FlatAppearance.BorderColor = Color.Gray
		bbBuy2.FlatAppearance.BorderSize = 0
		bbBuy2.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbBuy2.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuy2.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuy2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbBuy2.ImageIndex = 2
		bbBuy2.Location = New Point(40, 80)
		bbBuy2.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuy2.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuy2.Name = "bbBuy2"
		bbBuy2.Size = New Size(32, DEF_TRADEVOLUME6)
		bbBuy2.TabIndex = 38
		bbBuy2.TabStop = False
		bbBuy2.TargetReplaceColor = False
		bbBuy2.Text = "2"
		ttTips.SetToolTip(bbBuy2, "Buy this volume at the specified price above")
		bbBuy2.ToolTipText = Nothing
		'
		'bbBuy1
		'
		bbBuy1.BackColorDynamic = Color.Empty
		bbBuy1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbBuy1.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbBuy1.CheckedBackColor = SystemColors.Control
		bbBuy1.CheckedForeColor = Color.Black
		bbBuy1.FlatAppearance.BorderColor = Color.Gray
		bbBuy1.FlatAppearance.BorderSize = 0
		bbBuy1.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbBuy1.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuy1.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuy1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbBuy1.ImageIndex = 2
		bbBuy1.Location = New Point(4, 80)
		bbBuy1.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuy1.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuy1.Name = "bbBuy1"
		bbBuy1.Size = New Size(32, DEF_TRADEVOLUME6)
		bbBuy1.TabIndex = 37
		bbBuy1.TabStop = False
		bbBuy1.TargetReplaceColor = False
		bbBuy1.Text = "1"
		ttTips.SetToolTip(bbBuy1, "Buy this volume at the specified price above")
		bbBuy1.ToolTipText = Nothing
		'
		'bbBuyHitOffer
		'
		bbBuyHitOffer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		bbBuyHitOffer.BackColorDynamic = Color.Empty
		bbBuyHitOffer.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbBuyHitOffer.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbBuyHitOffer.CheckedBackColor = SystemColors.Control
		bbBuyHitOffer.CheckedForeColor = Color.Black
		bbBuyHitOffer.FlatAppearance.BorderColor = Color.Gray
		bbBuyHitOffer.FlatAppearance.BorderSize = 0
		bbBuyHitOffer.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbBuyHitOffer.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuyHitOffer.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuyHitOffer.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbBuyHitOffer.ImageIndex = 2
		bbBuyHitOffer.Location = New Point(4, 4)
		bbBuyHitOffer.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuyHitOffer.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuyHitOffer.Name = "bbBuyHitOffer"
		bbBuyHitOffer.Size = New Size(108, DEF_TRADEVOLUME6)
		bbBuyHitOffer.TabIndex = 26
		bbBuyHitOffer.TabStop = False
		bbBuyHitOffer.TargetReplaceColor = False
		bbBuyHitOffer.Text = "Hit Offer"
		ttTips.SetToolTip(bbBuyHitOffer, "Buy at the best offer price")
		bbBuyHitOffer.ToolTipText = Nothing
		'
		'bbBuy
		'
		bbBuy.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		bbBuy.BackColorDynamic = Color.Empty
		bbBuy.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbBuy.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbBuy.CheckedBackColor = SystemColors.Control
		bbBuy.CheckedForeColor = Color.Black
		bbBuy.FlatAppearance.BorderColor = Color.Gray
		bbBuy.FlatAppearance.BorderSize = 0
		bbBuy.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbBuy.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuy.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuy.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbBuy.ImageIndex = 2
		bbBuy.Location = New Point(32, 56)
		bbBuy.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuy.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuy.Name = "bbBuy"
		bbBuy.Size = New Size(52, DEF_TRADEVOLUME6)
		bbBuy.TabIndex = 21
		bbBuy.TabStop = False
		bbBuy.TargetReplaceColor = False
		bbBuy.Text = "Buy"
		ttTips.SetToolTip(bbBuy, "Buy at the price specified above")
		bbBuy.ToolTipText = Nothing
		'
		'bbBuyRevise
		'
		bbBuyRevise.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		bbBuyRevise.BackColorDynamic = Color.Empty
		bbBuyRevise.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbBuyRevise.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbBuyRevise.CheckedBackColor = SystemColors.Control
		bbBuyRevise.CheckedForeColor = Color.Black
		bbBuyRevise.FlatAppearance.BorderColor = Color.Gray
		bbBuyRevise.FlatAppearance.BorderSize = 0
		bbBuyRevise.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbBuyRevise.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuyRevise.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuyRevise.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbBuyRevise.ImageIndex = 2
		bbBuyRevise.Location = New Point(32, 56)
		bbBuyRevise.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuyRevise.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuyRevise.Name = "bbBuyRevise"
		bbBuyRevise.Size = New Size(52, DEF_TRADEVOLUME6)
		bbBuyRevise.TabIndex = 21
		bbBuyRevise.TabStop = False
		bbBuyRevise.TargetReplaceColor = False
		bbBuyRevise.Text = "Revise"
		ttTips.SetToolTip(bbBuyRevise, "Revise selected order to price specified above")
		bbBuyRevise.ToolTipText = Nothing
		'
		'bbBuyReviseCancel
		'
		bbBuyReviseCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		bbBuyReviseCancel.BackColorDynamic = Color.Empty
		bbBuyReviseCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbBuyReviseCancel.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbBuyReviseCancel.CheckedBackColor = SystemColors.Control
		bbBuyReviseCancel.CheckedForeColor = Color.Black
		bbBuyReviseCancel.FlatAppearance.BorderColor = Color.Gray
		bbBuyReviseCancel.FlatAppearance.BorderSize = 0
		bbBuyReviseCancel.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbBuyReviseCancel.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuyReviseCancel.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuyReviseCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbBuyReviseCancel.Font = New Font("Microsoft Sans Serif", 14.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
		bbBuyReviseCancel.ImageIndex = 0
		bbBuyReviseCancel.Location = New Point(92, 56)
		bbBuyReviseCancel.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuyReviseCancel.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuyReviseCancel.Name = "bbBuyReviseCancel"
		bbBuyReviseCancel.Size = New Size(DEF_TRADEVOLUME6, DEF_TRADEVOLUME6)
		bbBuyReviseCancel.TabIndex = 41
		bbBuyReviseCancel.TabStop = False
		bbBuyReviseCancel.TargetReplaceColor = False
		bbBuyReviseCancel.Text = "X"
		ttTips.SetToolTip(bbBuyReviseCancel, "Cancel the buy order revision")
		bbBuyReviseCancel.ToolTipText = Nothing
		'
		'npBuyPrice
		'
		npBuyPrice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		npBuyPrice.BackColor = SystemColors.Control
		npBuyPrice.BackColorDynamic = Color.Empty
		npBuyPrice.BorderColor = Color.Black
		npBuyPrice.BorderWidth = 1
		npBuyPrice.DropDownBackColor = SystemColors.Control
		npBuyPrice.DropDownForeColor = Color.Black
		npBuyPrice.EditorBackColor = Color.White
		npBuyPrice.EditorForeColor = Color.Black
		npBuyPrice.EnableDropDown = False
		npBuyPrice.Font = New Font("Microsoft Sans Serif", 14.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
		npBuyPrice.ForeColor = Color.Black
		npBuyPrice.HighlightOnFocus = False
		npBuyPrice.Location = New Point(4, 27)
		npBuyPrice.Market = Nothing
		npBuyPrice.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
		npBuyPrice.Minimum = New Decimal(New Integer() {999999999, 0, 0, -2147483648})
		npBuyPrice.Multiline = False
		npBuyPrice.Name = "npBuyPrice"
		npBuyPrice.Pad = PadType.First_Tab_Values
		npBuyPrice.Padding = New System.Windows.Forms.Padding(1)
		npBuyPrice.PadFixedSizeIndex = 0
		npBuyPrice.PadOrientation = PadOrientationType.Left
		npBuyPrice.ReadOnly = True
		npBuyPrice.Size = New Size(108, 24)
		npBuyPrice.TabIndex = 19
		npBuyPrice.TabStop = False
		npBuyPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
		npBuyPrice.TextFieldWidth = 88
		ttTips.SetToolTip(npBuyPrice, "The price to buy at")
		npBuyPrice.UnroundedPrice = False
		npBuyPrice.Value = CType(0, Decimal)
		'
		'bcbBuyTrack
		'
		bcbBuyTrack.Appearance = System.Windows.Forms.Appearance.Button
		bcbBuyTrack.BackColorDynamic = Color.Empty
		bcbBuyTrack.BackgroundCheckedColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bcbBuyTrack.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bcbBuyTrack.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bcbBuyTrack.Checked = True
		bcbBuyTrack.CheckedForeColor = SystemColors.ControlText
		bcbBuyTrack.CheckState = System.Windows.Forms.CheckState.Checked
		bcbBuyTrack.FlatAppearance.BorderColor = Color.Gray
		bcbBuyTrack.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bcbBuyTrack.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bcbBuyTrack.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bcbBuyTrack.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bcbBuyTrack.Font = New Font("Microsoft Sans Serif", 14.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
		bcbBuyTrack.Location = New Point(4, 56)
		bcbBuyTrack.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bcbBuyTrack.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bcbBuyTrack.Name = "bcbBuyTrack"
		bcbBuyTrack.Size = New Size(DEF_TRADEVOLUME6, DEF_TRADEVOLUME6)
		bcbBuyTrack.TabIndex = 18
		bcbBuyTrack.TargetReplaceColor = False
		bcbBuyTrack.Text = "|"
		bcbBuyTrack.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		bcbBuyTrack.TextChecked = "="
		ttTips.SetToolTip(bcbBuyTrack, "Whether or not to track the best bid price")
		'
		'bbBuyJoinBid
		'
		bbBuyJoinBid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		bbBuyJoinBid.BackColorDynamic = Color.Empty
		bbBuyJoinBid.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbBuyJoinBid.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbBuyJoinBid.CheckedBackColor = SystemColors.Control
		bbBuyJoinBid.CheckedForeColor = Color.Black
		bbBuyJoinBid.FlatAppearance.BorderColor = Color.Gray
		bbBuyJoinBid.FlatAppearance.BorderSize = 0
		bbBuyJoinBid.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbBuyJoinBid.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuyJoinBid.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuyJoinBid.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbBuyJoinBid.ImageIndex = 2
		bbBuyJoinBid.Location = New Point(4, 30)
		bbBuyJoinBid.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuyJoinBid.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuyJoinBid.Name = "bbBuyJoinBid"
		bbBuyJoinBid.OverrideGlobalFlatStyle = True
		bbBuyJoinBid.Size = New Size(108, DEF_TRADEVOLUME6)
		bbBuyJoinBid.TabIndex = 45
		bbBuyJoinBid.TabStop = False
		bbBuyJoinBid.TargetReplaceColor = False
		bbBuyJoinBid.Text = "Join Bid"
		ttTips.SetToolTip(bbBuyJoinBid, "Buy at the best bid price")
		bbBuyJoinBid.ToolTipText = Nothing
		bbBuyJoinBid.Visible = False
		'
		'bbSellPull
		'
		bbSellPull.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		bbSellPull.BackColorDynamic = Color.Empty
		bbSellPull.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbSellPull.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbSellPull.CheckedBackColor = SystemColors.Control
		bbSellPull.CheckedForeColor = Color.Black
		bbSellPull.FlatAppearance.BorderColor = Color.Gray
		bbSellPull.FlatAppearance.BorderSize = 0
		bbSellPull.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbSellPull.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSellPull.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSellPull.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbSellPull.Font = New Font("Microsoft Sans Serif", 14.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
		bbSellPull.ImageIndex = 0
		bbSellPull.Location = New Point(92, 141)
		bbSellPull.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSellPull.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSellPull.Name = "bbSellPull"
		bbSellPull.Size = New Size(DEF_TRADEVOLUME6, DEF_TRADEVOLUME6)
		bbSellPull.TabIndex = 40
		bbSellPull.TabStop = False
		bbSellPull.TargetReplaceColor = False
		ttTips.SetToolTip(bbSellPull, "Pull all working offers")
		bbSellPull.ToolTipText = Nothing
		'
		'bbSell6
		'
		bbSell6.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		bbSell6.BackColorDynamic = Color.Empty
		bbSell6.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbSell6.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbSell6.CheckedBackColor = SystemColors.Control
		bbSell6.CheckedForeColor = Color.Black
		bbSell6.FlatAppearance.BorderColor = Color.Gray
		bbSell6.FlatAppearance.BorderSize = 0
		bbSell6.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbSell6.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSell6.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSell6.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbSell6.ImageIndex = 2
		bbSell6.Location = New Point(76, 93)
		bbSell6.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSell6.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSell6.Name = "bbSell6"
		bbSell6.Size = New Size(32, DEF_TRADEVOLUME6)
		bbSell6.TabIndex = 43
		bbSell6.TabStop = False
		bbSell6.TargetReplaceColor = False
		bbSell6.Text = "6"
		ttTips.SetToolTip(bbSell6, "Sell this volume at the specified price below")
		bbSell6.ToolTipText = Nothing
		'
		'bbSell5
		'
		bbSell5.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		bbSell5.BackColorDynamic = Color.Empty
		bbSell5.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbSell5.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbSell5.CheckedBackColor = SystemColors.Control
		bbSell5.CheckedForeColor = Color.Black
		bbSell5.FlatAppearance.BorderColor = Color.Gray
		bbSell5.FlatAppearance.BorderSize = 0
		bbSell5.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbSell5.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSell5.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSell5.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbSell5.Font = New Font("Microsoft Sans Serif", 14.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
		bbSell5.ImageIndex = 2
		bbSell5.Location = New Point(40, 93)
		bbSell5.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSell5.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSell5.Name = "bbSell5"
		bbSell5.Size = New Size(32, DEF_TRADEVOLUME6)
		bbSell5.TabIndex = 42
		bbSell5.TabStop = False
		bbSell5.TargetReplaceColor = False
		bbSell5.Text = "5"
		ttTips.SetToolTip(bbSell5, "Sell this volume at the specified price below")
		bbSell5.ToolTipText = Nothing
		'
		'bbSell4
		'
		bbSell4.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		bbSell4.BackColorDynamic = Color.Empty
		bbSell4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbSell4.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbSell4.CheckedBackColor = SystemColors.Control
		bbSell4.CheckedForeColor = Color.Black
		bbSell4.FlatAppearance.BorderColor = Color.Gray
		bbSell4.FlatAppearance.BorderSize = 0
		bbSell4.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbSell4.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSell4.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSell4.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbSell4.ImageIndex = 2
		bbSell4.Location = New Point(4, 93)
		bbSell4.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSell4.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSell4.Name = "bbSell4"
		bbSell4.Size = New Size(32, DEF_TRADEVOLUME6)
		bbSell4.TabIndex = 41
		bbSell4.TabStop = False
		bbSell4.TargetReplaceColor = False
		bbSell4.Text = "4"
		ttTips.SetToolTip(bbSell4, "Sell this volume at the specified price below")
		bbSell4.ToolTipText = Nothing
		'
		'bbSell3
		'
		bbSell3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		bbSell3.BackColorDynamic = Color.Empty
		bbSell3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbSell3.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbSell3.CheckedBackColor = SystemColors.Control
		bbSell3.CheckedForeColor = Color.Black
		bbSell3.FlatAppearance.BorderColor = Color.Gray
		bbSell3.FlatAppearance.BorderSize = 0
		bbSell3.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbSell3.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSell3.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSell3.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbSell3.ImageIndex = 2
		bbSell3.Location = New Point(76, 117)
		bbSell3.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSell3.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSell3.Name = "bbSell3"
		bbSell3.Size = New Size(32, DEF_TRADEVOLUME6)
		bbSell3.TabIndex = 39
		bbSell3.TabStop = False
		bbSell3.TargetReplaceColor = False
		bbSell3.Text = "3"
		ttTips.SetToolTip(bbSell3, "Sell this volume at the specified price below")
		bbSell3.ToolTipText = Nothing
		'
		'bbSell2
		'
		bbSell2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		bbSell2.BackColorDynamic = Color.Empty
		bbSell2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbSell2.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbSell2.CheckedBackColor = SystemColors.Control
		bbSell2.CheckedForeColor = Color.Black
		bbSell2.FlatAppearance.BorderColor = Color.Gray
		bbSell2.FlatAppearance.BorderSize = 0
		bbSell2.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbSell2.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSell2.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSell2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbSell2.ImageIndex = 2
		bbSell2.Location = New Point(40, 117)
		bbSell2.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSell2.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSell2.Name = "bbSell2"
		bbSell2.Size = New Size(32, DEF_TRADEVOLUME6)
		bbSell2.TabIndex = 38
		bbSell2.TabStop = False
		bbSell2.TargetReplaceColor = False
		bbSell2.Text = "2"
		ttTips.SetToolTip(bbSell2, "Sell this volume at the specified price below")
		bbSell2.ToolTipText = Nothing
		'
		'bbSell1
		'
		bbSell1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		bbSell1.BackColorDynamic = Color.Empty
		bbSell1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbSell1.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbSell1.CheckedBackColor = SystemColors.Control
		bbSell1.CheckedForeColor = Color.Black
		bbSell1.FlatAppearance.BorderColor = Color.Gray
		bbSell1.FlatAppearance.BorderSize = 0
		bbSell1.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbSell1.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSell1.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSell1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbSell1.ImageIndex = 2
		bbSell1.Location = New Point(4, 117)
		bbSell1.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSell1.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSell1.Name = "bbSell1"
		bbSell1.Size = New Size(32, DEF_TRADEVOLUME6)
		bbSell1.TabIndex = 37
		bbSell1.TargetReplaceColor = False
		bbSell1.Text = "1"
		ttTips.SetToolTip(bbSell1, "Sell this volume at the specified price below")
		bbSell1.ToolTipText = Nothing
		'
		'bbSellHitBid
		'
		bbSellHitBid.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		bbSellHitBid.BackColorDynamic = Color.Empty
		bbSellHitBid.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbSellHitBid.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbSellHitBid.CheckedBackColor = SystemColors.Control
		bbSellHitBid.CheckedForeColor = Color.Black
		bbSellHitBid.FlatAppearance.BorderColor = Color.Gray
		bbSellHitBid.FlatAppearance.BorderSize = 0
		bbSellHitBid.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbSellHitBid.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSellHitBid.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSellHitBid.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbSellHitBid.ImageIndex = 2
		bbSellHitBid.Location = New Point(4, 193)
		bbSellHitBid.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSellHitBid.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSellHitBid.Name = "bbSellHitBid"
		bbSellHitBid.Size = New Size(108, DEF_TRADEVOLUME6)
		bbSellHitBid.TabIndex = 27
		bbSellHitBid.TabStop = False
		bbSellHitBid.TargetReplaceColor = False
		bbSellHitBid.Text = "Hit Bid"
		ttTips.SetToolTip(bbSellHitBid, "Sell at the best bid price")
		bbSellHitBid.ToolTipText = Nothing
		'
		'bbSell
		'
		bbSell.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		bbSell.BackColorDynamic = Color.Empty
		bbSell.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbSell.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbSell.CheckedBackColor = SystemColors.Control
		bbSell.CheckedForeColor = Color.Black
		bbSell.FlatAppearance.BorderColor = Color.Gray
		bbSell.FlatAppearance.BorderSize = 0
		bbSell.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbSell.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSell.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSell.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbSell.ImageIndex = 2
		bbSell.Location = New Point(32, 141)
		bbSell.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSell.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSell.Name = "bbSell"
		bbSell.Size = New Size(52, DEF_TRADEVOLUME6)
		bbSell.TabIndex = 22
		bbSell.TabStop = False
		bbSell.TargetReplaceColor = False
		bbSell.Text = "Sell"
		ttTips.SetToolTip(bbSell, "Sell at the price displayed below")
		bbSell.ToolTipText = Nothing
		'
		'bbSellRevise
		'
		bbSellRevise.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		bbSellRevise.BackColorDynamic = Color.Empty
		bbSellRevise.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbSellRevise.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbSellRevise.CheckedBackColor = SystemColors.Control
		bbSellRevise.CheckedForeColor = Color.Black
		bbSellRevise.FlatAppearance.BorderColor = Color.Gray
		bbSellRevise.FlatAppearance.BorderSize = 0
		bbSellRevise.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbSellRevise.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSellRevise.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSellRevise.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbSellRevise.ImageIndex = 2
		bbSellRevise.Location = New Point(32, 141)
		bbSellRevise.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSellRevise.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSellRevise.Name = "bbSellRevise"
		bbSellRevise.Size = New Size(52, DEF_TRADEVOLUME6)
		bbSellRevise.TabIndex = 22
		bbSellRevise.TabStop = False
		bbSellRevise.TargetReplaceColor = False
		bbSellRevise.Text = "Revise"
		ttTips.SetToolTip(bbSellRevise, "Revise selected order to price specified below")
		bbSellRevise.ToolTipText = Nothing
		bbSellRevise.Visible = False
		'
		'bbSellReviseCancel
		'
		bbSellReviseCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		bbSellReviseCancel.BackColorDynamic = Color.Empty
		bbSellReviseCancel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbSellReviseCancel.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbSellReviseCancel.CheckedBackColor = SystemColors.Control
		bbSellReviseCancel.CheckedForeColor = Color.Black
		bbSellReviseCancel.FlatAppearance.BorderColor = Color.Gray
		bbSellReviseCancel.FlatAppearance.BorderSize = 0
		bbSellReviseCancel.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbSellReviseCancel.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSellReviseCancel.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSellReviseCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbSellReviseCancel.Font = New Font("Microsoft Sans Serif", 14.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
		bbSellReviseCancel.ImageIndex = 2
		bbSellReviseCancel.Location = New Point(92, 141)
		bbSellReviseCancel.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSellReviseCancel.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSellReviseCancel.Name = "bbSellReviseCancel"
		bbSellReviseCancel.Size = New Size(DEF_TRADEVOLUME6, DEF_TRADEVOLUME6)
		bbSellReviseCancel.TabIndex = 27
		bbSellReviseCancel.TabStop = False
		bbSellReviseCancel.TargetReplaceColor = False
		bbSellReviseCancel.Text = "X"
		ttTips.SetToolTip(bbSellReviseCancel, "Cancel the sell order revision")
		bbSellReviseCancel.ToolTipText = Nothing
		'
		'npSellPrice
		'
		npSellPrice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		npSellPrice.BackColor = SystemColors.Control
		npSellPrice.BackColorDynamic = Color.Empty
		npSellPrice.BorderColor = Color.Black
		npSellPrice.BorderWidth = 1
		npSellPrice.DropDownBackColor = SystemColors.Control
		npSellPrice.DropDownForeColor = Color.Black
		npSellPrice.EditorBackColor = Color.White
		npSellPrice.EditorForeColor = Color.Black
		npSellPrice.EnableDropDown = False
		npSellPrice.Font = New Font("Microsoft Sans Serif", 14.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
		npSellPrice.ForeColor = Color.Black
		npSellPrice.HighlightOnFocus = False
		npSellPrice.Location = New Point(4, 164)
		npSellPrice.Market = Nothing
		npSellPrice.Maximum = New Decimal(New Integer() {999999999, 0, 0, 0})
		npSellPrice.Minimum = New Decimal(New Integer() {999999999, 0, 0, -2147483648})
		npSellPrice.Multiline = False
		npSellPrice.Name = "npSellPrice"
		npSellPrice.Pad = PadType.First_Tab_Values
		npSellPrice.Padding = New System.Windows.Forms.Padding(1)
		npSellPrice.PadFixedSizeIndex = 0
		npSellPrice.PadOrientation = PadOrientationType.Left
		npSellPrice.ReadOnly = True
		npSellPrice.Size = New Size(108, 24)
		npSellPrice.TabIndex = 18
		npSellPrice.TabStop = False
		npSellPrice.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
		npSellPrice.TextFieldWidth = 88
		ttTips.SetToolTip(npSellPrice, "The price to sell at")
		npSellPrice.UnroundedPrice = False
		npSellPrice.Value = CType(0, Decimal)
		'
		'bcbSellTrack
		'
		bcbSellTrack.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		bcbSellTrack.Appearance = System.Windows.Forms.Appearance.Button
		bcbSellTrack.BackColorDynamic = Color.Empty
		bcbSellTrack.BackgroundCheckedColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bcbSellTrack.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bcbSellTrack.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bcbSellTrack.Checked = True
		bcbSellTrack.CheckedForeColor = SystemColors.ControlText
		bcbSellTrack.CheckState = System.Windows.Forms.CheckState.Checked
		bcbSellTrack.FlatAppearance.BorderColor = Color.Gray
		bcbSellTrack.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bcbSellTrack.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bcbSellTrack.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bcbSellTrack.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bcbSellTrack.Location = New Point(4, 141)
		bcbSellTrack.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bcbSellTrack.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bcbSellTrack.Name = "bcbSellTrack"
		bcbSellTrack.Size = New Size(DEF_TRADEVOLUME6, DEF_TRADEVOLUME6)
		bcbSellTrack.TabIndex = 19
		bcbSellTrack.TargetReplaceColor = False
		bcbSellTrack.Text = "|"
		bcbSellTrack.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		bcbSellTrack.TextChecked = "="
		ttTips.SetToolTip(bcbSellTrack, "Whether or not to track the best offer price")
		'
		'bbSellJoinOffer
		'
		bbSellJoinOffer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		bbSellJoinOffer.BackColorDynamic = Color.Empty
		bbSellJoinOffer.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbSellJoinOffer.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbSellJoinOffer.CheckedBackColor = SystemColors.Control
		bbSellJoinOffer.CheckedForeColor = Color.Black
		bbSellJoinOffer.FlatAppearance.BorderColor = Color.Gray
		bbSellJoinOffer.FlatAppearance.BorderSize = 0
		bbSellJoinOffer.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbSellJoinOffer.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSellJoinOffer.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSellJoinOffer.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbSellJoinOffer.ImageIndex = 2
		bbSellJoinOffer.Location = New Point(4, 167)
		bbSellJoinOffer.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSellJoinOffer.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSellJoinOffer.Name = "bbSellJoinOffer"
		bbSellJoinOffer.OverrideGlobalFlatStyle = True
		bbSellJoinOffer.Size = New Size(108, DEF_TRADEVOLUME6)
		bbSellJoinOffer.TabIndex = 44
		bbSellJoinOffer.TabStop = False
		bbSellJoinOffer.TargetReplaceColor = False
		bbSellJoinOffer.Text = "Join Offer"
		ttTips.SetToolTip(bbSellJoinOffer, "Sell at the best offer price")
		bbSellJoinOffer.ToolTipText = Nothing
		bbSellJoinOffer.Visible = False
		'
		'bbSellPull2
		'
		bbSellPull2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		bbSellPull2.BackColorDynamic = Color.Empty
		bbSellPull2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbSellPull2.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbSellPull2.CheckedBackColor = SystemColors.Control
		bbSellPull2.CheckedForeColor = Color.Black
		bbSellPull2.FlatAppearance.BorderColor = Color.Gray
		bbSellPull2.FlatAppearance.BorderSize = 0
		bbSellPull2.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbSellPull2.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSellPull2.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSellPull2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbSellPull2.Font = New Font("Microsoft Sans Serif", 14.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
		bbSellPull2.ImageIndex = 0
		bbSellPull2.Location = New Point(90, 4)
		bbSellPull2.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbSellPull2.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbSellPull2.Name = "bbSellPull2"
		bbSellPull2.Size = New Size(DEF_TRADEVOLUME6, DEF_TRADEVOLUME6)
		bbSellPull2.TabIndex = 43
		bbSellPull2.TabStop = False
		bbSellPull2.TargetReplaceColor = False
		ttTips.SetToolTip(bbSellPull2, "Pull all working offers")
		bbSellPull2.ToolTipText = Nothing
		'
		'bbBuyPull2
		'
		bbBuyPull2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		bbBuyPull2.BackColorDynamic = Color.Empty
		bbBuyPull2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
		bbBuyPull2.BorderColor = Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
		bbBuyPull2.CheckedBackColor = SystemColors.Control
		bbBuyPull2.CheckedForeColor = Color.Black
		bbBuyPull2.FlatAppearance.BorderColor = Color.Gray
		bbBuyPull2.FlatAppearance.BorderSize = 0
		bbBuyPull2.FlatAppearance.CheckedBackColor = Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(248, Byte), Integer))
		bbBuyPull2.FlatAppearance.MouseDownBackColor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuyPull2.FlatAppearance.MouseOverBackColor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuyPull2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		bbBuyPull2.Font = New Font("Microsoft Sans Serif", 14.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
		bbBuyPull2.ImageIndex = 0
		bbBuyPull2.Location = New Point(90, 3)
		bbBuyPull2.MouseDownBackcolor = Color.FromArgb(CType(CType(133, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(181, Byte), Integer))
		bbBuyPull2.MouseOverBackcolor = Color.FromArgb(CType(CType(182, Byte), Integer), CType(CType(189, Byte), Integer), CType(CType(210, Byte), Integer))
		bbBuyPull2.Name = "bbBuyPull2"
		bbBuyPull2.Size = New Size(DEF_TRADEVOLUME6, DEF_TRADEVOLUME6)
		bbBuyPull2.TabIndex = 42
		bbBuyPull2.TabStop = False
		bbBuyPull2.TargetReplaceColor = False
		ttTips.SetToolTip(bbBuyPull2, "Pull all working bids")
		bbBuyPull2.ToolTipText = Nothing
		'
		'flxBuyWorking
		'
		flxBuyWorking.AdvancedAsyncQueueing = True
		flxBuyWorking.AllColumnsSameWidth = False
		flxBuyWorking.AllowUserSorting = True
		flxBuyWorking.AsyncMode = T4Grid.AsyncMode.None
		flxBuyWorking.AsyncQueueingInterval = 100
		flxBuyWorking.AutoOpenComboEditors = False
		flxBuyWorking.AutoSizeOnFontChange = T4Grid.BestFitType.None
		flxBuyWorking.AutoSizeRowHeights = False
		flxBuyWorking.BackColor = SystemColors.AppWorkspace
		flxBuyWorking.BestFitMaxRows = 0
		flxBuyWorking.ColumnHeaderBorderColor = Color.DarkGray
		flxBuyWorking.ColumnHeaderHeight = 17
		flxBuyWorking.ColumnHeaderVisisble = True
		flxBuyWorking.DefaultRowHeight = 17
		flxBuyWorking.DisplaySortGlyphs = True
		flxBuyWorking.Dock = System.Windows.Forms.DockStyle.Fill
		flxBuyWorking.EditMode = T4Grid.EditMode.Default
		flxBuyWorking.FocusMode = T4Grid.FocusMode.Cell
		flxBuyWorking.Font = New Font("Microsoft Sans Serif", 11.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
		flxBuyWorking.GridAppWorkspace = SystemColors.AppWorkspace
		flxBuyWorking.GridlineColor = Color.DarkGray
		flxBuyWorking.GridLines = T4Grid.GridLines.Horizontal
		flxBuyWorking.GroupCollapseMode = T4Grid.GroupCollapseMode.PlusMinus
		flxBuyWorking.GroupMode = T4Grid.GroupMode.GroupColumn
		flxBuyWorking.GroupRowHeight = 17
		flxBuyWorking.GroupRowPrefix = "%cap%: "
		flxBuyWorking.GroupSelectionMode = T4Grid.GroupSelectionMode.MultiKeys
		flxBuyWorking.IndentGroups = True
		flxBuyWorking.LimitRows = False
		flxBuyWorking.Location = New Point(1, 1)
		flxBuyWorking.ManualSort = False
		flxBuyWorking.Name = "flxBuyWorking"
		flxBuyWorking.PruneMethod = T4Grid.PruneMethod.ByEnds
		flxBuyWorking.RowHeaderVisisble = False
		flxBuyWorking.RowHeaderWidth = 14
		flxBuyWorking.RowIDDataIndex = -1
		flxBuyWorking.RowLimit = 0
		flxBuyWorking.ScrollBehavior = T4Grid.ScrollBehavior.Default
		flxBuyWorking.SelectionMode = T4Grid.SelectionMode.Row
		flxBuyWorking.SelectOnRightButton = True
		flxBuyWorking.Size = New Size(106, 85)
		flxBuyWorking.TabIndex = 45
		flxBuyWorking.TabStop = False
		flxBuyWorking.TextRenderMode = T4Grid.TextRenderMode.GDIPlus
		ttTips.SetToolTip(flxBuyWorking, "Displays working buy orders")
		flxBuyWorking.VisibleRowLimit = -1
		flxBuyWorking.WheelScrollRows = 3
		flxBuyWorking.WrapColumnFocus = True
		flxBuyWorking.WrapRowFocus = False
		'
		'flxSellWorking
		'
		flxSellWorking.AdvancedAsyncQueueing = True
		flxSellWorking.AllColumnsSameWidth = False
		flxSellWorking.AllowUserSorting = True
		flxSellWorking.AsyncMode = T4Grid.AsyncMode.None
		flxSellWorking.AsyncQueueingInterval = 100
		flxSellWorking.AutoOpenComboEditors = False
		flxSellWorking.AutoSizeOnFontChange = T4Grid.BestFitType.None
		flxSellWorking.AutoSizeRowHeights = False
		flxSellWorking.BackColor = SystemColors.AppWorkspace
		flxSellWorking.BestFitMaxRows = 0
		flxSellWorking.ColumnHeaderBorderColor = Color.DarkGray
		flxSellWorking.ColumnHeaderHeight = 17
		flxSellWorking.ColumnHeaderVisisble = True
		flxSellWorking.DefaultRowHeight = 17
		flxSellWorking.DisplaySortGlyphs = True
		flxSellWorking.Dock = System.Windows.Forms.DockStyle.Fill
		flxSellWorking.EditMode = T4Grid.EditMode.Default
		flxSellWorking.FocusMode = T4Grid.FocusMode.Cell
		flxSellWorking.Font = New Font("Microsoft Sans Serif", 11.25!, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
		flxSellWorking.GridAppWorkspace = SystemColors.AppWorkspace
		flxSellWorking.GridlineColor = Color.DarkGray
		flxSellWorking.GridLines = T4Grid.GridLines.Horizontal
		flxSellWorking.GroupCollapseMode = T4Grid.GroupCollapseMode.PlusMinus
		flxSellWorking.GroupMode = T4Grid.GroupMode.GroupColumn
		flxSellWorking.GroupRowHeight = 17
		flxSellWorking.GroupRowPrefix = "%cap%: "
		flxSellWorking.GroupSelectionMode = T4Grid.GroupSelectionMode.MultiKeys
		flxSellWorking.IndentGroups = True
		flxSellWorking.LimitRows = False
		flxSellWorking.Location = New Point(1, 1)
		flxSellWorking.ManualSort = False
		flxSellWorking.Name = "flxSellWorking"
		flxSellWorking.PruneMethod = T4Grid.PruneMethod.ByEnds
		flxSellWorking.RowHeaderVisisble = False
		flxSellWorking.RowHeaderWidth = 14
		flxSellWorking.RowIDDataIndex = -1
		flxSellWorking.RowLimit = 0
		flxSellWorking.ScrollBehavior = T4Grid.ScrollBehavior.Default
		flxSellWorking.SelectionMode = T4Grid.SelectionMode.Row
		flxSellWorking.SelectOnRightButton = True
		flxSellWorking.Size = New Size(106, 83)
		flxSellWorking.TabIndex = 44
		flxSellWorking.TabStop = False
		flxSellWorking.TextRenderMode = T4Grid.TextRenderMode.GDIPlus
		ttTips.SetToolTip(flxSellWorking, "Displays working sell orders")
		flxSellWorking.VisibleRowLimit = -1
		flxSellWorking.WheelScrollRows = 3
		flxSellWorking.WrapColumnFocus = True
		flxSellWorking.WrapRowFocus = False
		'
		'pnlBuy
		'
		pnlBuy.Controls.Add(BuyGridPanel)
		pnlBuy.Controls.Add(bbBuy6)
		pnlBuy.Controls.Add(bbBuy5)
		pnlBuy.Controls.Add(bbBuy4)
		pnlBuy.Controls.Add(bbBuyPull)
		pnlBuy.Controls.Add(bbBuy3)
		pnlBuy.Controls.Add(bbBuy2)
		pnlBuy.Controls.Add(bbBuy1)
		pnlBuy.Controls.Add(bbBuyHitOffer)
		pnlBuy.Controls.Add(bbBuy)
		pnlBuy.Controls.Add(bbBuyRevise)
		pnlBuy.Controls.Add(bbBuyReviseCancel)
		pnlBuy.Controls.Add(npBuyPrice)
		pnlBuy.Controls.Add(bcbBuyTrack)
		pnlBuy.Controls.Add(bbBuyJoinBid)
		pnlBuy.Dock = System.Windows.Forms.DockStyle.Bottom
		pnlBuy.Location = New Point(0, 272)
		pnlBuy.Name = "pnlBuy"
		pnlBuy.Size = New Size(116, 219)
		pnlBuy.TabIndex = 17
		'
		'BuyGridPanel
		'
		BuyGridPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
							Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		BuyGridPanel.Controls.Add(flxBuyWorking)
		BuyGridPanel.Location = New Point(4, 128)
		BuyGridPanel.Name = "BuyGridPanel"
		BuyGridPanel.Padding = New System.Windows.Forms.Padding(1)
		BuyGridPanel.Size = New Size(108, 87)
		BuyGridPanel.TabIndex = 46
		'
		'pnlSell
		'
		pnlSell.Controls.Add(SellGridPanel)
		pnlSell.Controls.Add(bbSellPull)
		pnlSell.Controls.Add(bbSell6)
		pnlSell.Controls.Add(bbSell5)
		pnlSell.Controls.Add(bbSell4)
		pnlSell.Controls.Add(bbSell3)
		pnlSell.Controls.Add(bbSell2)
		pnlSell.Controls.Add(bbSell1)
		pnlSell.Controls.Add(bbSellHitBid)
		pnlSell.Controls.Add(bbSell)
		pnlSell.Controls.Add(bbSellRevise)
		pnlSell.Controls.Add(bbSellReviseCancel)
		pnlSell.Controls.Add(npSellPrice)
		pnlSell.Controls.Add(bcbSellTrack)
		pnlSell.Controls.Add(bbSellJoinOffer)
		pnlSell.Dock = System.Windows.Forms.DockStyle.Top
		pnlSell.Location = New Point(0, 26)
		pnlSell.Name = "pnlSell"
		pnlSell.Size = New Size(116, 217)
		pnlSell.TabIndex = 18
		'
		'SellGridPanel
		'
		SellGridPanel.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
							Or System.Windows.Forms.AnchorStyles.Left) _
							Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		SellGridPanel.Controls.Add(flxSellWorking)
		SellGridPanel.Location = New Point(4, 4)
		SellGridPanel.Name = "SellGridPanel"
		SellGridPanel.Padding = New System.Windows.Forms.Padding(1)
		SellGridPanel.Size = New Size(108, 85)
		SellGridPanel.TabIndex = 45
		'
		'pnlSellTop
		'
		pnlSellTop.Controls.Add(bbSellPull2)
		pnlSellTop.Controls.Add(lblOfferCaption)
		pnlSellTop.Dock = System.Windows.Forms.DockStyle.Top
		pnlSellTop.Location = New Point(0, 0)
		pnlSellTop.Name = "pnlSellTop"
		pnlSellTop.Size = New Size(116, 26)
		pnlSellTop.TabIndex = 44
		pnlSellTop.Visible = False
		'
		'lblOfferCaption
		'
		lblOfferCaption.Font = New Font("Microsoft Sans Serif", 11.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
		lblOfferCaption.Location = New Point(-3, 2)
		lblOfferCaption.Margin = New System.Windows.Forms.Padding(0)
		lblOfferCaption.Name = "lblOfferCaption"
		lblOfferCaption.Size = New Size(87, 24)
		lblOfferCaption.TabIndex = DEF_TRADEVOLUME6
		lblOfferCaption.Text = "Offers"
		lblOfferCaption.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'pnlBuyBottom
		'
		pnlBuyBottom.Controls.Add(bbBuyPull2)
		pnlBuyBottom.Controls.Add(lblBidCaption)
		pnlBuyBottom.Dock = System.Windows.Forms.DockStyle.Bottom
		pnlBuyBottom.Location = New Point(0, 491)
		pnlBuyBottom.Name = "pnlBuyBottom"
		pnlBuyBottom.Size = New Size(116, 26)
		pnlBuyBottom.TabIndex = 45
		pnlBuyBottom.Visible = False
		'
		'lblBidCaption
		'
		lblBidCaption.Font = New Font("Microsoft Sans Serif", 11.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
		lblBidCaption.Location = New Point(0, -1)
		lblBidCaption.Margin = New System.Windows.Forms.Padding(0)
		lblBidCaption.Name = "lblBidCaption"
		lblBidCaption.Size = New Size(87, 24)
		lblBidCaption.TabIndex = 19
		lblBidCaption.Text = "Bids"
		lblBidCaption.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'ContractTicket
		'
		Controls.Add(pnlBuy)
		Controls.Add(pnlSell)
		Controls.Add(pnlSellTop)
		Controls.Add(pnlBuyBottom)
		Font = New Font("Microsoft Sans Serif", 14.25!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
		ForeColor = Color.Black
		Name = "ContractTicket"
		Size = New Size(116, 517)
		pnlBuy.ResumeLayout(False)
		BuyGridPanel.ResumeLayout(False)
		pnlSell.ResumeLayout(False)
		SellGridPanel.ResumeLayout(False)
		pnlSellTop.ResumeLayout(False)
		pnlBuyBottom.ResumeLayout(False)
		ResumeLayout(False)

	End Sub

#End Region

End Class
