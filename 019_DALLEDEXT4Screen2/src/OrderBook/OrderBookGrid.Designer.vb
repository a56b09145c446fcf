Imports DALLEDEX.T4Grid
Imports DALLEDEX.APIPlus

Namespace OrderBook
    Partial Class OrderBookGrid
        Inherits ctlCoreBase
        Implements ISettings

#Region " Component Designer generated code "

        'Required by the Component Designer
        Private components As System.ComponentModel.IContainer

        Friend WithEvents pgOrders As PerfGrid
        Friend WithEvents picFocus As System.Windows.Forms.PictureBox
        Friend WithEvents chkSelectedAccount As BetterCheckboxButton2
        Friend WithEvents pnlHeader As System.Windows.Forms.Panel
        Friend WithEvents ddTabs As DropDownTabStrip2
        Friend WithEvents lblCount As BetterLabel2
        Friend WithEvents pnlTicket As System.Windows.Forms.Panel
        Friend WithEvents pnlTicketControl As System.Windows.Forms.Panel
        Friend WithEvents pnlCancelSpace As System.Windows.Forms.Panel
        Friend WithEvents pnlTicketPullSpace As System.Windows.Forms.Panel
        Friend WithEvents pnlReviseSpace As System.Windows.Forms.Panel
        Friend WithEvents lblLimit As BetterLabel2
        Friend WithEvents lblVol As BetterLabel2
        Friend WithEvents lblMarket As BetterLabel2
        Friend WithEvents bbCancel As BetterButton2
        Friend WithEvents bbRevise As BetterButton2
        Friend WithEvents bbTicket As BetterButton2
        Friend WithEvents bbTicketPull As BetterButton2
        Friend WithEvents pnlFilterBar As System.Windows.Forms.Panel
        Friend WithEvents ddcbFirms As DropDownCheckBox
        Friend WithEvents tmrHighlight As System.Windows.Forms.Timer
        Friend WithEvents sfdSave As System.Windows.Forms.SaveFileDialog
        Friend WithEvents ddcbChk As DropDownCheckBox
        Friend WithEvents ofdFile As System.Windows.Forms.OpenFileDialog
        Friend WithEvents pnlTabs As System.Windows.Forms.Panel
        Friend WithEvents tsTools As APIPlus.ToolStripEX
        Friend WithEvents tsbProperties As APIPlus.ToolStripBetterButton
        Friend WithEvents tssbTools As APIPlus.ToolStripBetterSplitButton
        Friend WithEvents tsbQuickSort As APIPlus.ToolStripBetterButton
        Friend WithEvents tsbExpand As APIPlus.ToolStripBetterButton
        Friend WithEvents tsbCollapse As APIPlus.ToolStripBetterButton
        Friend WithEvents tsbPull As APIPlus.ToolStripBetterButton
        Friend WithEvents mnuContext As ContextMenuStrip
        Friend WithEvents mnuDetails As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuRevise As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuRequestStatus As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuSeperator1 As ToolStripSeparator
        Friend WithEvents mnuPull As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuSeperator2 As ToolStripSeparator
        Friend WithEvents mnuSeperator3 As ToolStripSeparator
        Friend WithEvents mnuActivateQueuedOrder As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuManageQueuedOrder As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuWorkingToQueued As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuBustFilledQueued As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuSeperator4 As ToolStripSeparator
        Friend WithEvents mnuContract As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuQuoteBoardFromAccount As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents tsbFilter As APIPlus.ToolStripBetterButton
        Friend WithEvents mnuReviseToMarket As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents tscbLock As APIPlus.ToolStripCheckButton
        Friend WithEvents mnuSwitchAccount As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuShowOrders As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuShowFills As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuAccountReport As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuAccountContract As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuChart As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuQuoteBoardFromOrders As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuSeperator5 As ToolStripSeparator
        Friend WithEvents mnuSeperator6 As ToolStripSeparator
        Friend WithEvents numPrice As NumPicker2
        Friend WithEvents numVol As NumPicker2
        Friend WithEvents ToolStripButton1 As System.Windows.Forms.ToolStripButton
        Friend WithEvents bbEditExchanges As APIPlus.BetterButton2
        Friend WithEvents bbEditContracts As APIPlus.BetterButton2
        Friend WithEvents bcbContracts As APIPlus.BetterCheckboxButton2
        Friend WithEvents bcbExchanges As APIPlus.BetterCheckboxButton2
        Friend WithEvents mnuSeparator7 As System.Windows.Forms.ToolStripSeparator
        Friend WithEvents mnuCheck1All As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuUncheck1All As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuCheck2All As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents mnuUncheck2All As APIPlus.ToolStripBetterMenuItem
        Friend WithEvents bldlContract As APIPlus.BetterLeftDocLabel
        Friend WithEvents bldlExchange As APIPlus.BetterLeftDocLabel
        Friend WithEvents bldlChk As APIPlus.BetterLeftDocLabel
        Friend WithEvents bldlFirm As APIPlus.BetterLeftDocLabel
        Friend WithEvents mnuAcctActivity As APIPlus.ToolStripBetterMenuItem

#End Region

#Region "  Class Header  "

        Private Const HIGHLIGHTSECONDS As Integer = 1

        Public Event RequestStatusOrder As RequestStatusOrderEventHandler
        Public Event ViewDescription As ViewDescriptionEventHandler

#End Region

#Region " Declarations "

        Private moAccountSpecific As Account
        Private moPositionSpecific As Position
        Private moOrderRevise As OrderRevise
        Private mstrTradeChecked As String
        Private mstrFirm As String 'for keeping track of temporary group from Account 
        Private mstrExchangeID As String
        Private mstrChecked As String

        Private moBestFitController As MenuControllerBestFitColumns


#End Region

    End Class

End Namespace
