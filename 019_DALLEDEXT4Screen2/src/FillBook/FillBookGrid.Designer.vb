Namespace FillBook
Partial Class FillBookGrid
    Inherits ctlCoreBase

    Friend WithEvents tsTools As APIPlus.ToolStripEX
    Friend WithEvents tsbProperties As APIPlus.ToolStripBetterButton
    Friend WithEvents tssbTools As APIPlus.ToolStripBetterSplitButton
    Friend WithEvents tsbQuickSort As APIPlus.ToolStripBetterButton
    Friend WithEvents tsbExpand As APIPlus.ToolStripBetterButton
    Friend WithEvents tsbCollapse As APIPlus.ToolStripBetterButton
    Friend WithEvents mnuContext As ContextMenuStrip
    Friend WithEvents mnuDetails As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuSeparator1 As ToolStripSeparator
    Friend WithEvents mnuSwitchAccount As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuSeparator2 As ToolStripSeparator
    Friend WithEvents mnuContract As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuQuoteBoardFromFills As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuShowOrders As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuShowFills As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuSeparator3 As ToolStripSeparator
    Friend WithEvents mnuChart As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuQuoteBoardFromAccount As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuAcctActivity As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuAccountReport As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuAccountContract As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuSeperator4 As ToolStripSeparator
    Friend WithEvents mnuCopySelected As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuCreateReport As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents ddcbChk As DropDownLabelCheckBox
    Friend WithEvents mnuSeparator5 As ToolStripSeparator
    Friend WithEvents mnuCheck1All As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuUncheck1All As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuCheck2All As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuUncheck2All As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents ddcbTradeChk As DropDownLabelCheckBox
    Friend WithEvents mnuTradesCheck1ALL As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuTradesUncheck1All As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuTradesCheck2All As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuTradesUncheck2All As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents ddcbDay As DropDownLabelCheckBox
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents tscbLock As APIPlus.ToolStripCheckButton
End Class
End Namespace
