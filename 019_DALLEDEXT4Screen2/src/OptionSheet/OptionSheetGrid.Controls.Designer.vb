Imports DALLEDEX.T4Grid
Imports DALLEDEX.APIPlus

Namespace OptionSheet
    Partial Class OptionSheetGrid
        Inherits ctlCoreBase
        Implements DALLEDEX.APIPlus.ISettings

        Friend WithEvents OptionsGrid As DALLEDEX.T4Grid.T4Grid
        Friend WithEvents tsOptionSheetControls As ToolStripEX
        Friend WithEvents btnIncreaseSheetFutures As ToolStripBetterButton
        Friend WithEvents btnDecreaseSheetFutures As ToolStripBetterButton
        Friend WithEvents btnCruxVolatility As ToolStripBetterButton
        Friend WithEvents btnATMStraddlePrice As ToolStripBetterButton
        Friend WithEvents tsFutures As APIPlus.ToolStripEX
        Friend WithEvents btnFutBestBidSize As APIPlus.MinWidthToolStripBetterButton
        Friend WithEvents btnFutBestOfferPrice As APIPlus.MinWidthToolStripBetterButton
        Friend WithEvents btnFutBestOfferSize As APIPlus.MinWidthToolStripBetterButton
        Friend WithEvents btnFutBestBidPrice As APIPlus.MinWidthToolStripBetterButton
        Friend WithEvents btnSheetFuturesDataType As APIPlus.ToolStripBetterButton
        Friend WithEvents btnSheetPrice As APIPlus.ToolStripBetterButton
        Friend WithEvents lblFutNetChange As APIPlus.MinWidthToolStripLabel
        Friend WithEvents lblFutMode As APIPlus.ToolStripBetterLabel
        Friend WithEvents flpToolstripPanel As System.Windows.Forms.FlowLayoutPanel
        Friend WithEvents btnVolByIncrTickUp As APIPlus.ToolStripBetterButton
        Friend WithEvents btnVolByIncrTickDown As APIPlus.ToolStripBetterButton
        Friend WithEvents btnFutMonth As APIPlus.ToolStripBetterButton
        Friend WithEvents lblRealExpiryDate As APIPlus.ToolStripBetterLabel
        Friend WithEvents tsControls As APIPlus.ToolStripEX
        Friend WithEvents btnExpandAllToolstrips As APIPlus.ToolStripBetterCheckButton
        Friend WithEvents btnProperties As APIPlus.ToolStripBetterButton
        Friend WithEvents wsbNew As DALLEDEX.T4Screen2.WindowSplitButton2
        Friend WithEvents lblSeries As APIPlus.ToolStripBetterLabel
        Friend WithEvents lblDTE As APIPlus.ToolStripBetterLabel
        Friend WithEvents lblFutSettle As APIPlus.ToolStripBetterLabel
        Friend WithEvents lblShortDescription As APIPlus.ToolStripBetterLabel
        Friend WithEvents btnRemoveSheet As APIPlus.ToolStripBetterButton
        Friend WithEvents btnMoveSheetUp As APIPlus.ToolStripBetterButton
        Friend WithEvents btnMoveSheetDown As APIPlus.ToolStripBetterButton
        Friend WithEvents lblFailed As System.Windows.Forms.Label
        Friend WithEvents btnCenterSheet As APIPlus.ToolStripBetterButton
        Friend WithEvents btnModelManagement As APIPlus.ToolStripBetterButton
        Private WithEvents ttTips As BetterTip
        Friend WithEvents tsMonths As APIPlus.ToolStripEX

        Public Event CaptionChanged As CaptionChangedEventHandler
        Public Event LayoutChangeFinished As LayoutChangeFinishedEventHandler
        Public Event ManualMove As ManualMoveEventHandler
        Public Event RemoveSheet As RemoveSheetEventHandler
        Public Event FitAndCenterComplete As FitAndCenterCompleteEventHandler

    End Class
End Namespace
