' Builds and tears down the quote board's market grid control. The constructor creates designer
' controls, starts a one-second subscription timer, runs the grid, tool, ticket and account-picker
' setup, and then calls CreateColumns to define every column of the "Contracts" grid layout.
' SetView selects that layout, hands its columns to the column configuration and sorts by the
' Index column when the layout has no sort of its own. SetView relies on CreateColumns having
' already added the "Contracts" layout and its Index column. Dispose undoes handler wiring on tab
' buttons, tools and each market row. OnThemeChanged recolours the ticket and row buttons after a
' theme switch.
#Region "Imports"

Option Strict Off
Option Explicit On

Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.ApplicationContext
Imports DALLEDEX.APIPlus.ApplicationContext.MOnitorContext
Imports DALLEDEX.APIPlus.CorrelatedOrders
Imports DALLEDEX.APIPlus.Initialization
Imports DALLEDEX.APIPlus.WindowInfoShare
Imports T4.Common.DragDrop
Imports T4.Common.Preferences
Imports T4.Common.Preferences.Diagnostics
Imports T4.Common.Properties
Imports T4.Common.Services
Imports T4.Common.UI
Imports T4.Common.Utilities
Imports T4.Common.Yield
Imports T4.Help
Imports T4.MarketData.DDE
Imports T4.T4ControlHost
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Common.IntegratedActions
Imports DALLEDEX.T4Screen2.ContractTicket
Imports DALLEDEX.T4Screen2.QuoteBoard.Config
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Drawing
Imports System.Windows.Forms
Imports T4.Common.MarketHours
Imports T4.Common.AltSymbol
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.UserEdit.Editors

#End Region

Namespace QuoteBoard

Partial Public Class QuoteBoardGrid : Inherits ctlCoreBase : Implements IConfigHost, ISettings

#Region "Constants"

#End Region

#Region "Private memebers"

    ''' <summary>
    ''' Guards the managed cleanup in Dispose so that handler removal and row disposal run only
    ''' once, however many times Dispose is called.
    ''' </summary>
    Private mbIsDisposed As Boolean = False

    ''' <summary>
    ''' Initial settings for the price-history display. This part sets them and never checks them.
    ''' </summary>
    Private miHistoryDotWidth As Integer = 2
    Private miHistoryDotHeight As Integer = 2
    Private mbHistoryLeftToRight As Boolean = false
    Private miTotalFadeMinutes As Integer = 30

    ''' <summary>
    ''' Starts at 30. Nothing in this part limits or validates it.
    ''' </summary>
    Private miMaxHistory As Integer = 30

    ''' <summary>
    ''' Volume cell editor, created with the control and shared by the Volume column. CreateColumns
    ''' sets its range to 0 through 99999 and gives it the grid's font.
    ''' </summary>
    Private moVolEditor As New NumPicker2
    ''' <summary>
    ''' Display configuration bound to this control at construction; the second constructor argument
    ''' is False.
    ''' </summary>
    Private moDisplayConfig As New DALLEDEX.T4Screen2.Properties.Config.DisplayConfig(Me, False)
    Private moColumnConfig As New Config.ColumnConfig
    Private moKeyboardTicketConfig As New Config.KeyboardTicketConfig
    ''' <summary>
    ''' Held under its declared AccountsConfig type, even though the field name refers to the quote
    ''' board.
    ''' </summary>
    Private moQuoteboardConfig As Config.AccountsConfig = New Config.AccountsConfig
    Private moWindowInfoShareConfig As New WindowInfoShareConfig


    ''' <summary>
    ''' Starts False; nothing in this part sets it.
    ''' </summary>
    Private mblnHasAlternateAccount As Boolean = False

    Private moGridPT As New PerformanceTimer
    Private mblnIgnoreChecked As Boolean = False

    ''' <summary>
    ''' Starts at -1, which no real control height can be.
    ''' </summary>
    Private miChartHeight As Integer = -1

    ''' <summary>
    ''' Starts empty, with integer keys mapping to RowGroup definitions.
    ''' </summary>
    Private moGroupDefinitions As New Dictionary(Of Integer, RowGroup)

#End Region

#Region "Construction, destruction and configuration"

    ''' <summary>
    ''' InitializeComponent must run first, because every later step uses designer-created controls
    ''' such as pgMarkets, mnuContext and acctSearch.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Layout is suspended for the whole setup. ResumeLayout(False) sits after the Try block,
        ' so layout resumes even when a step throws; False skips an immediate layout pass.
        Me.SuspendLayout()
        Try
            InitializeScreenText()
            ' 1000 ms means the subscription timer ticks once a second. It starts here, so ticks
            ' can arrive as soon as the message loop runs, and Dispose stops it first.
            tmrUpdateSubscriptions.Interval = 1000
            tmrUpdateSubscriptions.Start()
            ' Setup steps run in a fixed order. CreateColumns comes last of them; it reads
            ' pgMarkets.Font for the volume editor and registers the "Contracts" layout that
            ' SetView later selects.
            InitGrid()
            InitTools()
            InitTicket()
            aaAltAccountPicker.Init()
            CreateColumns()

            ' The chart panel and its splitter start hidden, so the grid fills the control until
            ' they are shown.
            pnlChart.Visible = False
            Splitter1.Visible = False

            ' Context menu uses the standard renderer with no check or image margin, leaving only
            ' item text.
            mnuContext.Renderer = StandardRenderer.DefaultRenderer
            mnuContext.ShowCheckMargin = False
            mnuContext.ShowImageMargin = False

            ' Search box starts with empty text, a search image and drop-down image behaviour.
            acctSearch.Text = ""
            acctSearch.ImageResource = PngResource.Search
            acctSearch.DynamicImageMode = DynamicImageMode.DropDown


        Catch ex As Exception
            ' Any exception is traced and swallowed, so the control still gets built. Steps after
            ' the failing one are skipped, and layout is still resumed below.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Me.ResumeLayout(False)
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Cleans up when destroyed
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed cleanup happens only when disposing is True. On the finalizer path, only the
        ' base class Dispose runs.
        If disposing Then
            ' The flag is set before any work. A second call therefore skips the handler and row
            ' cleanup, but components and the base class are disposed again.
            If Not mbIsDisposed Then
                mbIsDisposed = True

                ' The timer is stopped before anything else is released, so no tick can fire while
                ' the controller and rows are being torn down.
                If Not tmrUpdateSubscriptions Is Nothing Then tmrUpdateSubscriptions.Stop()
                ' The controller is disposed and its reference cleared, so later code that tests
                ' it for Nothing sees it as gone.
                If Not moTktAccountComboController Is Nothing Then
                    moTktAccountComboController.Dispose()
                    moTktAccountComboController = Nothing
                End If
                ' Only ToolStripBetterButton items had OnCheckedChanged attached, so other tab
                ' item types are skipped. Disposed tab strips are skipped because their Items may
                ' no longer be usable.
                If tsTabs IsNot Nothing AndAlso Not tsTabs.IsDisposed Then
                    Dim btn As ToolStripItem
                    For Each btn In tsTabs.Items
                        If TypeOf btn Is ToolStripBetterButton Then
                            With CType(btn, ToolStripBetterButton)
                                RemoveHandler .CheckedChanged, AddressOf OnCheckedChanged
                            End With
                        End If
                    Next
                End If
                ' The tool menu shares one ToolClick handler between each drop-down item's Click
                ' and the split button's own ButtonClick. All of them are detached here.
                If tssbTools IsNot Nothing AndAlso Not tssbTools.IsDisposed Then
                    Dim oTool As ToolStripItem
                    For Each oTool In tssbTools.DropDownItems
                        RemoveHandler oTool.Click, AddressOf ToolClick
                    Next
                    RemoveHandler tssbTools.ButtonClick, AddressOf ToolClick
                End If
                ' Each grid row keeps its MarketGridRow in cell 2; Option Strict Off lets the cell
                ' value convert implicitly. Rows whose cell is empty are skipped. Each row's four
                ' handlers are removed before the row is disposed, so a disposing row cannot call
                ' back into this control.
                If pgMarkets IsNot Nothing AndAlso pgMarkets.Rows IsNot Nothing AndAlso pgMarkets.Rows.Count > 0 Then
                    Dim row As MarketGridRow
                    For Each gridrow As T4Grid.GridRow In pgMarkets.Rows
                        row = gridrow(2)
                        If row Is Nothing Then Continue For
                        RemoveHandler row.MarketUpdate, AddressOf OnMarketUpdate
                        RemoveHandler row.PositionUpdate, AddressOf OnPositionUpdate
                        RemoveHandler row.MarketLoaded, AddressOf OnMarketLoaded
                        RemoveHandler row.ContractTradeDateChanged, AddressOf OnContractTradeDateChanged
                        row.Dispose()
                    Next
                End If
            End If
            ' Designer components are disposed on every disposing call, whether or not the guard
            ' above has already run.
            If components IsNot Nothing Then components.Dispose()
        End If
        ' The base Dispose always runs last, for both the disposing and finalizer paths.
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Refreshes theme-dependent colours after the base class has handled the change.
    ''' </summary>
    Protected Overrides Sub OnThemeChanged(sendsender As Object, e As EventArgs)
        MyBase.OnThemeChanged(sendsender, e)
        ' Disposing is the Control property, and it is True while the control is being torn down.
        ' The refresh is skipped then, because the rows and ticket may already be released.
        If Disposing Then Exit Sub

        Try
            ' The ticket colour follows the BuySell of the first submit action only. An empty or
            ' Nothing list leaves the current ticket colour unchanged.
            If moOrderTicketSubmit IsNot Nothing AndAlso moOrderTicketSubmit.Count > 0 Then
                Dim tkt As OrderSubmitAction = moOrderTicketSubmit(0)
                SetTicketColor(tkt.BuySell)
            End If

            ' The pull and flatten buttons on each row draw with theme colours, so every
            ' MarketGridRow rebuilds them. Rows with no MarketGridRow in cell 2 are skipped.
            If pgMarkets IsNot Nothing Then
                For Each gridrow As T4Grid.GridRow In pgMarkets.Rows
                    Dim row As MarketGridRow = gridrow(2)
                    If row IsNot Nothing Then
                        row.UpdatePullButton()
                        row.UpdateFlattenButton()
                    End If
                Next
            End If

            ' True invalidates the child controls as well, so the grid and ticket repaint in the
            ' new theme.
            Invalidate(True)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the "Contracts" layout and gives it a stable default order. Call it only after
    ''' CreateColumns, because the layout name and the Index column lookup both depend on it.
    ''' </summary>
    Private Sub SetView()
        Me.SuspendLayout()
        ' Update and sort batching brackets all layout changes, so the grid redraws and re-sorts
        ' once at the end. The matching EndSort and EndUpdate sit outside the Try, so each Begin
        ' call is closed even when a step throws.
        pgMarkets.BeginUpdate()
        pgMarkets.BeginSort()
        Try
            pgMarkets.SetGridLayout("Contracts")
            ' The column configuration is handed the live column collection of the newly selected
            ' layout, not a copy made here.
            moColumnConfig.SetLayoutColumns(pgMarkets.SelectedGridLayout.Columns)

            ' A sort is applied only when the layout has no sorted columns, so a saved user sort
            ' always wins. For example, a fresh layout lists rows by Index ascending (0, 1, 2...),
            ' while a layout saved sorted by Contract stays as it is.
            If pgMarkets.SelectedGridLayout IsNot Nothing AndAlso pgMarkets.SelectedGridLayout.SortedColumns.Count = 0 Then
                Dim oColumn As PerfGridColumn = pgMarkets.SelectedGridLayout.Columns.Item(MColDataIndex.Index.ToString)
                If oColumn IsNot Nothing Then pgMarkets.SortColumn(oColumn, T4Grid.SortDirection.Ascending, False)
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        pgMarkets.EndSort()
        pgMarkets.EndUpdate()
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Defines every column of the "Contracts" layout in one pass. Each call passes the layout
    ''' name, the MColDataIndex name as key, the MColIndex position, a localized caption, a flag,
    ''' alignment, format, width, two more flags, and optionally a tooltip and an editor.
    ''' </summary>
    Private Sub CreateColumns()
        Try
            ' The Market column's editor is a list-only combo, so values must come from its items
            ' and free text cannot be typed. Its 200-pixel drop-down is wider than the 60-pixel
            ' column.
            Dim order As ComboBoxEditor = New ComboBoxEditor()
            order.DropDownStyle = ComboBoxStyle.DropDownList
            order.DropDownWidth = 200

            ' The 0 to 99999 range bounds what the Volume cell editor accepts. Using the grid's
            ' font keeps the editor's text the same size as the cells around it.
            With moVolEditor
                .Maximum = 99999
                .Minimum = 0
                .Font = pgMarkets.Font
                .ReadOnly = False
                .EnableDropDown = True
                .BackColor = System.Drawing.SystemColors.Control
            End With

            ' Exchange, Contract and Market are the only columns given a Tag, each naming a
            ' description property. The flag after the caption is False for Exchange and True for
            ' Contract and Market.
            Dim oColumnExchange As GridColumn = pgMarkets.AddColumn("Contracts", MColDataIndex.Exchange.ToString, MColIndex.Exchange, ResourceManager.GetResourceString(Me.GetType, "Exchange"), False, TextAlignment.MiddleLeft, FormatType.None, , 72, False, False)
            oColumnExchange.Tag = "ExchangeDescription"
            Dim oColumnContract As GridColumn = pgMarkets.AddColumn("Contracts", MColDataIndex.Contract.ToString, MColIndex.Contract, ResourceManager.GetResourceString(Me.GetType, "Contract"), True, TextAlignment.MiddleLeft, FormatType.None, , 120, False, True)
            oColumnContract.Tag = "ContractDescription"
            Dim oColumnMarket As GridColumn = pgMarkets.AddColumn("Contracts", MColDataIndex.Market.ToString, MColIndex.Market, ResourceManager.GetResourceString(Me.GetType, "Market"), True, TextAlignment.MiddleLeft, FormatType.None, , 60, False, True)
            oColumnMarket.Tag = "ShortDescription"

            ' The combo editor is attached after the Market column exists, because AddEditor takes
            ' the column object that AddColumn returned.
            pgMarkets.AddEditor(oColumnMarket, order)

            pgMarkets.AddColumn("Contracts", MColDataIndex.MarketMode.ToString, MColIndex.MarketMode, ResourceManager.GetResourceString(Me.GetType, "Market Mode"), _
                                True, TextAlignment.MiddleLeft, FormatType.None, , 20, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.NetChange.ToString, MColIndex.NetChange, ResourceManager.GetResourceString(Me.GetType, "Net Change"), True, TextAlignment.MiddleRight, FormatType.None, , 40, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.Range.ToString, MColIndex.Range, ResourceManager.GetResourceString(Me.GetType, "Range"), False, TextAlignment.MiddleLeft, FormatType.None, , 40, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.History.ToString, MColIndex.History, ResourceManager.GetResourceString(Me.GetType, "History"), True, TextAlignment.MiddleLeft, FormatType.None, , 50, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.LastTradePrice.ToString, MColIndex.LastTradePrice, ResourceManager.GetResourceString(Me.GetType, "Last Trade Price"), True, TextAlignment.MiddleRight, FormatType.None, , 60, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.LastTradeVolume.ToString, MColIndex.LastTradeVolume, ResourceManager.GetResourceString(Me.GetType, "Last Trade Vol"), True, TextAlignment.MiddleRight, FormatType.Integer, , 40, False, False)
            ' The bid and offer price and volume columns carry tooltips that describe their click
            ' actions: join the bid or offer, or hit it.
            pgMarkets.AddColumn("Contracts", MColDataIndex.BestBidPrice.ToString, MColIndex.BestBidPrice, ResourceManager.GetResourceString(Me.GetType, "Bid Price"), True, TextAlignment.MiddleRight, FormatType.None, , 90, False, False, ResourceManager.GetResourceString(Me.GetType, "Best Bid Price (Click To Join Bid)"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.BestBidVolume.ToString, MColIndex.BestBidVolume, ResourceManager.GetResourceString(Me.GetType, "Bid Vol"), True, TextAlignment.MiddleRight, FormatType.Integer, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Best Bid Volume (Click To Hit Bid)"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.BestOfferPrice.ToString, MColIndex.BestOfferPrice, ResourceManager.GetResourceString(Me.GetType, "Offer Price"), True, TextAlignment.MiddleRight, FormatType.None, , 90, False, False, ResourceManager.GetResourceString(Me.GetType, "Best Offer Price (Click To Join Offer)"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.BestOfferVolume.ToString, MColIndex.BestOfferVolume, ResourceManager.GetResourceString(Me.GetType, "Offer Vol"), True, TextAlignment.MiddleRight, FormatType.Integer, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Best Offer Volume (Click To Hit Offer)"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.LastSettlement.ToString, MColIndex.LastSettlement, ResourceManager.GetResourceString(Me.GetType, "Settlement"), False, TextAlignment.MiddleRight, FormatType.Integer, , 90, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.Currency.ToString, MColIndex.Currency, ResourceManager.GetResourceString(Me.GetType, "Currency"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.ExpiryDate.ToString, MColIndex.ExpiryDate, ResourceManager.GetResourceString(Me.GetType, "Expiry Date"), False, TextAlignment.MiddleLeft, FormatType.None, , 90, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.Open.ToString, MColIndex.Open, ResourceManager.GetResourceString(Me.GetType, "Open"), False, TextAlignment.MiddleRight, FormatType.Integer, , 60, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.High.ToString, MColIndex.High, ResourceManager.GetResourceString(Me.GetType, "High"), False, TextAlignment.MiddleRight, FormatType.Integer, , 60, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.Low.ToString, MColIndex.Low, ResourceManager.GetResourceString(Me.GetType, "Low"), False, TextAlignment.MiddleRight, FormatType.Integer, , 60, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.TotalTradedVolume.ToString, MColIndex.TotalTradedVolume, ResourceManager.GetResourceString(Me.GetType, "Total Traded"), False, TextAlignment.MiddleRight, FormatType.Integer, , 70, False, False)
            ' Volume is the only column here given the shared moVolEditor. The empty argument
            ' before it leaves the column without a tooltip.
            pgMarkets.AddColumn("Contracts", MColDataIndex.Volume.ToString, MColIndex.Volume, ResourceManager.GetResourceString(Me.GetType, "Volume"), False, TextAlignment.MiddleRight, FormatType.Integer, , 60, False, False, , moVolEditor)
            pgMarkets.AddColumn("Contracts", MColDataIndex.LastTradingDate.ToString, MColIndex.LastTradingDate, ResourceManager.GetResourceString(Me.GetType, "Last Trading Date"), False, TextAlignment.MiddleLeft, FormatType.[Date], , 100, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.DelistDate.ToString, MColIndex.DelistDate, ResourceManager.GetResourceString(Me.GetType, "Delist Date"), False, TextAlignment.MiddleLeft, FormatType.[Date], , 100, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.TradeDate.ToString, MColIndex.TradeDate, ResourceManager.GetResourceString(Me.GetType, "Trade Date"), False, TextAlignment.MiddleLeft, FormatType.[Date], , 100, False, False)
            ' From here on the flag after the caption is False, so none of the remaining columns
            ' is marked like the core quote columns above.
            pgMarkets.AddColumn("Contracts", MColDataIndex.OpenInterest.ToString, MColIndex.OpenInterest, ResourceManager.GetResourceString(Me.GetType, "Open Interest"), False, TextAlignment.MiddleRight, FormatType.Integer, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Open Interest"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.ClearedVolume.ToString, MColIndex.ClearedVolume, ResourceManager.GetResourceString(Me.GetType, "Cleared Volume"), False, TextAlignment.MiddleRight, FormatType.Integer, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Cleared volume (Previous day official TTV)"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.VWAP.ToString, MColIndex.VWAP, ResourceManager.GetResourceString(Me.GetType, "VWAP"), False, TextAlignment.MiddleRight, FormatType.Integer, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "VWAP"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.NetChangePercent.ToString, MColIndex.NetChangePercent, ResourceManager.GetResourceString(Me.GetType, "Net Change %"), False, TextAlignment.MiddleRight, FormatType.Integer, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Net Change Percent"))

            pgMarkets.AddColumn("Contracts", MColDataIndex.LastSettlementTicks.ToString, MColIndex.LastSettlementTicks, ResourceManager.GetResourceString(Me.GetType, "Settlement Ticks"), False, TextAlignment.MiddleRight, FormatType.None, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Settlement Ticks"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.LastSettlementDecimal.ToString, MColIndex.LastSettlementDecimal, ResourceManager.GetResourceString(Me.GetType, "Settlement Decimal"), False, TextAlignment.MiddleRight, FormatType.None, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Settlement Decimal"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.Numerator.ToString, MColIndex.Numerator, ResourceManager.GetResourceString(Me.GetType, "Numerator"), False, TextAlignment.MiddleRight, FormatType.None, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Numerator"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.Denominator.ToString, MColIndex.Denominator, ResourceManager.GetResourceString(Me.GetType, "Denominator"), False, TextAlignment.MiddleRight, FormatType.None, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Denominator"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.PriceCode.ToString, MColIndex.PriceCode, ResourceManager.GetResourceString(Me.GetType, "Price Code"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Price Code"))


            pgMarkets.AddColumn("Contracts", MColDataIndex.ExchangeID.ToString, MColIndex.ExchangeID, ResourceManager.GetResourceString(Me.GetType, "Exchange ID"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.ContractID.ToString, MColIndex.ContractID, ResourceManager.GetResourceString(Me.GetType, "Contract ID"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.MarketID.ToString, MColIndex.MarketID, ResourceManager.GetResourceString(Me.GetType, "Market ID"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.UnderlyingMarketID.ToString, MColIndex.UnderlyingMarketID, ResourceManager.GetResourceString(Me.GetType, "Underlying Market ID"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False)
            ' GroupIndex and Index use literal captions rather than resource strings. They are
            ' also the only columns after Market whose last flag is True.
            pgMarkets.AddColumn("Contracts", MColDataIndex.GroupIndex.ToString, MColIndex.GroupIndex, "GroupIndex", False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, True)
            ' SetView looks up the Index column by this key to apply its default ascending sort.
            pgMarkets.AddColumn("Contracts", MColDataIndex.Index.ToString, MColIndex.Index, "Index", False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, True)
            ' Position and working-order columns follow. Pull and Flatten match the buttons that
            ' OnThemeChanged refreshes on each MarketGridRow.
            pgMarkets.AddColumn("Contracts", MColDataIndex.NetPosition.ToString, MColIndex.NetPosition, ResourceManager.GetResourceString(Me.GetType, "Net"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.WorkingBuys.ToString, MColIndex.WorkingBuys, ResourceManager.GetResourceString(Me.GetType, "Working Buys"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.WorkingSells.ToString, MColIndex.WorkingSells, ResourceManager.GetResourceString(Me.GetType, "Working Sells"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.PullWorking.ToString, MColIndex.PullWorking, ResourceManager.GetResourceString(Me.GetType, "Pull"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.Flatten.ToString, MColIndex.Flatten, ResourceManager.GetResourceString(Me.GetType, "Flatten"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False)


            ' Held and session variants of net change and settlement sit beside the plain columns
            ' defined earlier, each with its own key and index.
            pgMarkets.AddColumn("Contracts", MColDataIndex.NetChangeHeld.ToString, MColIndex.NetChangeHeld, ResourceManager.GetResourceString(Me.GetType, "Held Net Change"), False, TextAlignment.MiddleRight, FormatType.None, , 40, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.NetChangeHeldPercent.ToString, MColIndex.NetChangeHeldPercent, ResourceManager.GetResourceString(Me.GetType, "Held Net Change %"), False, TextAlignment.MiddleRight, FormatType.None, , 40, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.NetChangeSession.ToString, MColIndex.NetChangeSession, ResourceManager.GetResourceString(Me.GetType, "Session Net Change"), False, TextAlignment.MiddleRight, FormatType.None, , 40, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.NetChangeSessionPercent.ToString, MColIndex.NetChangeSessionPercent, ResourceManager.GetResourceString(Me.GetType, "Session Net Change %"), False, TextAlignment.MiddleRight, FormatType.None, , 40, False, False)

            pgMarkets.AddColumn("Contracts", MColDataIndex.HeldSettlementTicks.ToString, MColIndex.HeldSettlementTicks, ResourceManager.GetResourceString(Me.GetType, "Held Settlement Ticks"), False, TextAlignment.MiddleRight, FormatType.None, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Held Settlement Ticks"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.HeldSettlementDecimal.ToString, MColIndex.HeldSettlementDecimal, ResourceManager.GetResourceString(Me.GetType, "Held Settlement Decimal"), False, TextAlignment.MiddleRight, FormatType.None, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Held Settlement Decimal"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.SessionSettlementTicks.ToString, MColIndex.SessionSettlementTicks, ResourceManager.GetResourceString(Me.GetType, "Session Settlement Ticks"), False, TextAlignment.MiddleRight, FormatType.None, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Session Settlement Ticks"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.SessionSettlementDecimal.ToString, MColIndex.SessionSettlementDecimal, ResourceManager.GetResourceString(Me.GetType, "Session Settlement Decimal"), False, TextAlignment.MiddleRight, FormatType.None, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Session Settlement Decimal"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.SessionSettlementAllFormats.ToString, MColIndex.SessionSettlementAllFormats, ResourceManager.GetResourceString(Me.GetType, "Session Settlement All Formats"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False, ResourceManager.GetResourceString(Me.GetType, "Session Settlement All Formats"))

            pgMarkets.AddColumn("Contracts", MColDataIndex.HeldSettlement.ToString, MColIndex.HeldSettlement, ResourceManager.GetResourceString(Me.GetType, "Held Settlement"), False, TextAlignment.MiddleRight, FormatType.Integer, , 90, False, False, ResourceManager.GetResourceString(Me.GetType, "Held Settlement"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.SessionSettlement.ToString, MColIndex.SessionSettlement, ResourceManager.GetResourceString(Me.GetType, "Session Settlement"), False, TextAlignment.MiddleRight, FormatType.Integer, , 90, False, False, ResourceManager.GetResourceString(Me.GetType, "Session Settlement"))
            pgMarkets.AddColumn("Contracts", MColDataIndex.SettlementChange.ToString, MColIndex.SettlementChange, ResourceManager.GetResourceString(Me.GetType, "Settlement Change"), False, TextAlignment.MiddleRight, FormatType.None, , 40, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.SettlementChangePercent.ToString, MColIndex.SettlementChangePercent, ResourceManager.GetResourceString(Me.GetType, "Settlement Change %"), False, TextAlignment.MiddleRight, FormatType.None, , 40, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.StrikeDetails.ToString, MColIndex.StrikeDetails, ResourceManager.GetResourceString(Me.GetType, "Strike Details"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False)
            pgMarkets.AddColumn("Contracts", MColDataIndex.StrikePriceValue.ToString, MColIndex.StrikePriceValue, ResourceManager.GetResourceString(Me.GetType, "Strike Price Value"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False)

            ' The continuation editor is built with True and attached only to the Continuation
            ' Type column.
            Dim continuationEditor As New T4Chart.Configuration.GridEditors.ContinuationSettingsEditor(True)

            pgMarkets.AddColumn("Contracts", MColDataIndex.ContinuationSettings.ToString, MColIndex.ContinuationSettings, ResourceManager.GetResourceString(Me.GetType, "Continuation Type"), False, TextAlignment.MiddleLeft, FormatType.None, , 80, False, False, , continuationEditor)

            ' Grouping comes from the data source rather than the user, and groups are drawn
            ' without indentation.
            pgMarkets.GroupMode = T4Grid.GroupMode.DatasourceDefined
            pgMarkets.GroupSelectionMode = GroupSelectionMode.DataSource
            pgMarkets.IndentGroups = False
            ' The grid's indexer returns the "Contracts" layout just populated. SaveGrouped is set
            ' on that layout so its grouping is saved with it.
            Dim layout As PerfGridLayout = pgMarkets("Contracts")
            layout.SaveGrouped = True


        Catch ex As Exception
            ' Any failure is traced and swallowed, so the columns added before it remain and the
            ' later ones, including the grouping settings, are missing.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region


 End Class

End Namespace
