Namespace Portfolio
Partial Class frmOptionsAnalyzer
    Inherits frmCore

    Friend WithEvents grdReport As T4Grid.T4Grid
    Friend WithEvents mnuContext As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuResizeColumns As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents pnlHeader As System.Windows.Forms.Panel
    Friend WithEvents ddTabs As DropDownTabStrip2
    Friend WithEvents tsViewTools As APIPlus.ToolStripEX
    Friend WithEvents mnuTradeContract As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuModelManagement As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents btnExpand As APIPlus.ToolStripBetterButton
    Friend WithEvents btnCollapse As APIPlus.ToolStripBetterButton
    Friend WithEvents btnShiftLower As APIPlus.ToolStripBetterButton
    Friend WithEvents btnShiftHigher As APIPlus.ToolStripBetterButton
    Friend WithEvents btnCenterAnalyzer As APIPlus.ToolStripBetterButton
    Friend WithEvents btnSlideUnitsIncrease As APIPlus.ToolStripBetterButton
    Friend WithEvents btnSlideUnitsDecrease As APIPlus.ToolStripBetterButton
    Friend WithEvents lblAccount As System.Windows.Forms.ToolStripLabel
    Friend WithEvents mnuAddToSolver As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents ddbViews As APIPlus.ToolStripBetterDropDownButton
    Friend WithEvents miView1ToolStripMenuItem As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents miView2ToolStripMenuItem As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents tssSeperator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents miAddViewToolStripMenuItem As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents tsMessages As APIPlus.ToolStripEX
    Friend WithEvents lblWarningInventoryType As APIPlus.ToolStripBetterLabel
    Friend WithEvents lblWarningWhatIf As APIPlus.ToolStripBetterLabel
    Friend WithEvents lblWarningWeighted As APIPlus.ToolStripBetterLabel
    Friend WithEvents ToolStripTextBox2 As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents mnuTradeUnderlying As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents grdExclusions As T4Grid.T4Grid
    Friend WithEvents splSplit As System.Windows.Forms.SplitContainer
    Friend WithEvents mnuContextEx As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuTradeContractEx As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuTradeUnderlyingEx As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents mnuModelManagementEx As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents lblWarningAnalyzerMode As APIPlus.ToolStripBetterLabel
    Friend WithEvents lblWarningStepIntervalMode As APIPlus.ToolStripBetterLabel
    Friend WithEvents lblWarningDisableLive As APIPlus.ToolStripBetterLabel
    Friend WithEvents mnuAccountRiskSettings As APIPlus.ToolStripBetterMenuItem
    Friend WithEvents picFocus As System.Windows.Forms.PictureBox
    Friend WithEvents tsTools As APIPlus.ToolStripEX
    Friend WithEvents btnProperties As APIPlus.ToolStripBetterButton
    Friend WithEvents btnExpandAllToolstrips As APIPlus.ToolStripCheckButton
    Friend WithEvents wsbNew As WindowSplitButton2
    Friend WithEvents tssbPrint As APIPlus.ToolStripBetterSplitButton
    Friend WithEvents pnlTabs As System.Windows.Forms.Panel
    Private WithEvents ttTips As APIPlus.BetterTip
    Friend WithEvents tsacAccounts As APIPlus.ToolStripAccountComboHost
    Private WithEvents moAccountComboController As AccountComboController
End Class
End Namespace
