Imports DALLEDEX.T4Grid
Imports DALLEDEX.APIPlus
Namespace QuoteBoard
Partial Public Class QuoteBoardGrid
    Inherits ctlCoreBase
    Implements DALLEDEX.T4Grid.Configuration.IConfigHost
    Implements ISettings

    Friend WithEvents mnuGroupThisRow As ToolStripBetterMenuItem
    Friend WithEvents mnuGroupExchange As ToolStripBetterMenuItem
    Friend WithEvents mnuGroupContract As ToolStripBetterMenuItem
    Friend WithEvents mnuGroupExpiry As ToolStripBetterMenuItem
    Friend WithEvents mnuRenameGroup As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents tscbLock As APIPlus.ToolStripCheckButton
    Friend WithEvents mnuRemoveDups As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents tmrUpdateSubscriptions As System.Windows.Forms.Timer
    Friend WithEvents msStrategySpreadMatrixMenuStrip As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents bcbGTC As APIPlus.BetterCheckboxButton2
    Friend WithEvents bcbQueued As APIPlus.BetterCheckboxButton2
    Friend WithEvents mnuSendToSolver As ToolStripBetterMenuItem
    Friend WithEvents mnuRFQ As ToolStripBetterMenuItem
    Friend WithEvents mnuOptionsSeparator As ToolStripSeparator
    Friend WithEvents numPrice As NumPicker2
    Friend WithEvents numVol As NumPicker2
    Friend WithEvents aaAltAccountPicker As AltAccount
    Friend WithEvents acctSearch As ListSearch
    Friend WithEvents tsbWindowInfoShare As ToolStripWindowInfoShareButton
    Friend WithEvents mnuCopyMarketDepthRTDLink As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuReversePosition As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuChart As APIPlus.ToolStripBetterMenuItem
End Class
End Namespace
