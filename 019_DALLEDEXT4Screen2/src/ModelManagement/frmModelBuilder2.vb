' Declares the controls and private state of a configurable form (marked Configurable and
' implementing IConfigurable) that works on volatility model series. The controls are panels, a
' split container, three ConfigEditor2 editors, tool strips, two series combo boxes and a
' volatility chart. The state holds the profile, the market, the contract and several config
' objects. Series being edited are held in per-key working copies, and the original float vols are
' kept beside them under string keys. The left top, left bottom and right areas each have their
' own config context, host and init flag.
Imports System.Collections.Concurrent

Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.APIPlus

Namespace ModelManagement
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
<Configurable("Model Builder", "User configurable settings.")>
Partial Friend Class frmModelBuilder2
    Inherits frmCore
    Implements IConfigurable

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because these fields are WithEvents, assigning a new control to one moves any Handles-bound
    ''' handlers from the old instance to the new one.
    ''' </summary>
    Friend WithEvents pnlBottom As System.Windows.Forms.Panel
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents volChart As VolatiltyChart
    Friend WithEvents bbCancel As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents bbAccept As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents pnlChart As System.Windows.Forms.Panel
    Friend WithEvents pnlLeft As System.Windows.Forms.Panel
    Friend WithEvents bbApply As DALLEDEX.APIPlus.BetterButton2
    Friend WithEvents moRightConfigEditor As DALLEDEX.T4Grid.Configuration.ConfigEditor2
    Friend WithEvents scLeft As System.Windows.Forms.SplitContainer
    Friend WithEvents moLeftTopConfigEditor As DALLEDEX.T4Grid.Configuration.ConfigEditor2
    Friend WithEvents tsSeriesControls As DALLEDEX.T4Chart.Controls.ToolStripEx
    Friend WithEvents lblSpacer As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cboSelectSeries As DALLEDEX.APIPlus.ToolStripBetterComboHost
    Friend WithEvents btnSeriesAdd As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents btnPublicSeriesAdd As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents btnSeriesRemove As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents moLeftBottomConfigEditor As DALLEDEX.T4Grid.Configuration.ConfigEditor2
    Friend WithEvents tsMonthPanelControls As DALLEDEX.T4Chart.Controls.ToolStripEx
    Friend WithEvents tsVolChart As DALLEDEX.T4Chart.Controls.ToolStripEx
    Friend WithEvents lblVolChart As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cbCollapseLeftConfig As DALLEDEX.APIPlus.ToolStripBetterCheckButton
    Friend WithEvents cbCollapseRightConfig As DALLEDEX.APIPlus.ToolStripBetterCheckButton
    Friend WithEvents tsSeriesPanelControls As DALLEDEX.T4Chart.Controls.ToolStripEx
    Friend WithEvents cbSeries As DALLEDEX.APIPlus.ToolStripBetterCheckButton
    Friend WithEvents cbMonths As DALLEDEX.APIPlus.ToolStripBetterCheckButton
    Friend WithEvents btnExportSeriesToExcel As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents btnImportSeriesFromExcel As DALLEDEX.APIPlus.ToolStripBetterButton
    Friend WithEvents ddTabs As DropDownTabStrip2
    Friend WithEvents pnlLeftTop As Panel
    Friend WithEvents cboSelectTradeSeries As APIPlus.BetterCombo2
    Friend WithEvents cboSelectAnalyzerSeries As APIPlus.BetterCombo2
    Friend WithEvents lblAnalyzerSeries As Label
    Friend WithEvents lblTradeSeries As Label
    Friend WithEvents ttTips As APIPlus.BetterTip

    ''' <summary>
    ''' As a Const, the value 35 is compiled into each place that uses it, so changing it here takes
    ''' effect only after recompiling.
    ''' </summary>
    Private Const conCharactersPerLine As Integer = 35

#Region "Private Data"

    Private moProfile As VolatilityProfileBase
    Private moUnderlyingMarket As APIPlus.Market
    Private moProfileConfigEx As OptionSheet.Config.ProfileConfig
    Private moSeriesConfigEx As OptionSheet.Config.SeriesConfig
    ''' <summary>
    ''' Records whether the form has been disposed; this field starts False like any Boolean field.
    ''' </summary>
    Private mbIsDisposed As Boolean

    'represents private copies of the series that are being worked on while this form is active
    Private moWorkingSeriesCopies As ConcurrentDictionary(Of String, ModelSeriesBase)
    ''' <summary>
    ''' Each value is a SortedList keyed by Double, so its VolatilityItem entries stay in ascending
    ''' key order. The ConcurrentDictionary lets several threads read and add entries without an
    ''' outside lock.
    ''' </summary>
    Private moOriginalFloatVols As ConcurrentDictionary(Of String, SortedList(Of Double, VolatilityItem))

    Private moUserData As ContractUserData
    Private moContract As Contract

    ''' <summary>
    ''' ReadOnly means these three references can be set only in a declaration or a constructor,
    ''' although the contexts they point to can still change.
    ''' </summary>
    Private ReadOnly moContextLeftTop As ConfigContext
    Private ReadOnly moContextLeftBottom As ConfigContext
    Private ReadOnly moContextRight As ConfigContext

    ''' <summary>
    ''' The three hosts, unlike the contexts, are not ReadOnly and can be replaced at any time.
    ''' </summary>
    Private moLeftTopConfigHost As ModelBuilderConfigHost
    Private moLeftBottomConfigHost As ModelBuilderConfigHost
    Private moRightConfigHost As ModelBuilderConfigHost

    ''' <summary>
    ''' Each flag starts False and belongs to one of the three config areas, matching the three
    ''' contexts and hosts above.
    ''' </summary>
    Private mblnLeftTopInitHasRun As Boolean
    Private mblnLeftBottomInitHasRun As Boolean
    Private mblnRightInitHasRun As Boolean
    Private moNewUnderlyingUserData As ContractUserData

    ''' <summary>
    ''' Nine ButtonValue fields; the Shift and Fit names come in pairs, one with "All" in the name
    ''' and one without.
    ''' </summary>
    Private moRefreshMarketDataButton As ButtonValue
    Private moShiftAllATMButton As ButtonValue
    Private moFitAllElectronicButton As ButtonValue
    Private moFitAllSettlementButton As ButtonValue
    Private moShiftATMButton As ButtonValue
    Private moFitElectronicButton As ButtonValue
    Private moFitSettlementButton As ButtonValue
    Private moAdaptElectronicButton As ButtonValue
    Private moAdaptsettlementButton As ButtonValue

    ''' <summary>
    ''' These have the same ModelSeriesBase type as the values in moWorkingSeriesCopies.
    ''' </summary>
    Private moTradeSeries As APIPlus.ModelSeriesBase
    Private moAnalyzeSeries As APIPlus.ModelSeriesBase

    ''' <summary>
    ''' Used for saving/loading config
    ''' </summary>
    Private mConfigId As Guid

#End Region 'Private Data

End Class
End Namespace
