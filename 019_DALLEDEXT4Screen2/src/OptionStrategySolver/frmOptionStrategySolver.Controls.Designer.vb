Namespace OptionStrategySolver
Partial Class frmOptionStrategySolver
  Inherits frmCore
  Implements DALLEDEX.T4Grid.Configuration.IConfigHost

  Friend WithEvents pnlLegs As System.Windows.Forms.Panel
  Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
  Friend WithEvents NotifyIcon2 As System.Windows.Forms.NotifyIcon
  Friend WithEvents tsTools As APIPlus.ToolStripEX
  Friend WithEvents btnClear As APIPlus.ToolStripBetterButton
  Friend WithEvents tsResults As APIPlus.ToolStripEX
  Friend WithEvents lblTheoVega As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoOEV As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoGamma As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoTheta As APIPlus.ToolStripBetterLabel
  Friend WithEvents btnProperties As APIPlus.ToolStripBetterButton
  Friend WithEvents btnStrategyTemplate1 As APIPlus.ToolStripBetterButton
  Friend WithEvents btnStrategyTemplate2 As APIPlus.ToolStripBetterButton
  Friend WithEvents tsSolvedName As APIPlus.ToolStripEX
  Friend WithEvents lblTheoDeltaLabel As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoVegaLabel As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoOEVLabel As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoGammaLabel As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoThetaLabel As APIPlus.ToolStripBetterLabel
  Friend WithEvents btnBuySell As APIPlus.ToolStripBetterButton
  Friend WithEvents btnStrip As APIPlus.ToolStripBetterButton
  Friend WithEvents btnSave As APIPlus.ToolStripBetterButton
  Friend WithEvents btnControlFutures As APIPlus.ToolStripBetterButton
  Friend WithEvents lblNote As APIPlus.ToolStripBetterLabel
  Friend WithEvents btnPitTrade As APIPlus.ToolStripBetterButton
  Friend WithEvents lblTheoWeightedDeltaLabel As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoVegaDollarsLabel As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoVegaDollars As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoThetaDollarsLabel As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoThetaDollars As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoOEGLabel As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoOEG As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoOETLabel As APIPlus.ToolStripBetterLabel
  Friend WithEvents lblTheoOET As APIPlus.ToolStripBetterLabel
  Friend WithEvents tsMarket As APIPlus.ToolStripEX
  Friend WithEvents btnRFQ As APIPlus.ToolStripBetterButton
  Friend WithEvents lblMessages As APIPlus.ToolStripBetterLabel
  Friend WithEvents scSplitter As System.Windows.Forms.SplitContainer
  Friend WithEvents btnBidSize As APIPlus.MinWidthToolStripBetterButton
  Friend WithEvents btnBidPrice As APIPlus.MinWidthToolStripBetterButton
  Friend WithEvents btnTheoPrice As APIPlus.MinWidthToolStripBetterButton
  Friend WithEvents btnOfferPrice As APIPlus.MinWidthToolStripBetterButton
  Friend WithEvents btnOfferSize As APIPlus.MinWidthToolStripBetterButton
  Friend WithEvents btnTheoDelta As APIPlus.ToolStripBetterButton
  Friend WithEvents btnTheoWeightedDelta As APIPlus.ToolStripBetterButton
  Friend WithEvents lblStrategyName As APIPlus.ToolStripBetterLabel
  Friend WithEvents btnBidEdge As APIPlus.MinWidthToolStripBetterButton
  Friend WithEvents btnOfferEdge As APIPlus.MinWidthToolStripBetterButton
  Private WithEvents ttTips As APIPlus.BetterTip
  Friend WithEvents btnSendToQuoteboard As APIPlus.ToolStripBetterButton

End Class
End Namespace
