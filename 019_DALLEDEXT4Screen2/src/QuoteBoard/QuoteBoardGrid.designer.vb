Imports DALLEDEX.APIPlus

Namespace QuoteBoard
Partial Class QuoteBoardGrid

    Inherits ctlCoreBase

    Friend WithEvents mnuMarketHistory As ToolStripBetterMenuItem
    Friend WithEvents mnuDDERTDSeperator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuCopyDDERTDLink As ToolStripBetterMenuItem
    Friend WithEvents mnuAddRemoveSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuRelatedSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAdd As ToolStripBetterMenuItem
    Friend WithEvents mnuMarketProfile As ToolStripBetterMenuItem
    Friend WithEvents cmsTabs As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuRename As ToolStripBetterMenuItem
    Friend WithEvents mnuRemoveTab As ToolStripBetterMenuItem
    Friend WithEvents pnlGrid As System.Windows.Forms.Panel
    Friend WithEvents pgMarkets As PerfGrid
    Friend WithEvents pnlTicket As System.Windows.Forms.Panel
    Friend WithEvents pnlTicketControl As System.Windows.Forms.Panel
    Friend WithEvents bbCancel As BetterButton2
    Friend WithEvents bbSubmit As BetterButton2
    Friend WithEvents cboAccount As BetterCombo2
    Friend WithEvents lblAccount As BetterLabel2
    Friend WithEvents lblLimit As BetterLabel2
    Friend WithEvents lblVol As BetterLabel2
    Friend WithEvents bbTicket As BetterButton2
    Friend WithEvents lblMarket As BetterLabel2
    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents tsTabs As ToolStripEX
    Friend WithEvents tsbAddTab As ToolStripBetterButton
    Friend WithEvents tsTools As ToolStripEX
    Friend WithEvents tsbProperties As ToolStripBetterButton
    Friend WithEvents tsbNew As ToolStripBetterButton
    Friend WithEvents tsmfMarketFilter As ToolStripMarketFilterButton
    Friend WithEvents tsbDDERTD As ToolStripBetterButton
    Friend WithEvents tsbComparisonChart As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents picFocus As System.Windows.Forms.PictureBox
    Friend WithEvents pnlChart As Panel
    Friend WithEvents QuoteBoardChart1 As QuoteBoardChart
    Friend WithEvents Splitter1 As ThemeSplitter
    Friend WithEvents tssbTools As DALLEDEX.APIPlus.ToolStripBetterSplitButton
    Friend WithEvents mnuSpreadMatrix As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuFlatten As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuPullOrders As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuPositionSeperator As ToolStripSeparator
    Friend WithEvents mnuCreateGroup As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuRemoveGroups As DALLEDEX.APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuGroupingSeparator As System.Windows.Forms.ToolStripSeparator
End Class
End Namespace
