' Hosts a window where the user builds an option strategy leg by leg in one grid, with the
' combined strategy shown on a summary row above the legs. The constructor sets up the grid, adds
' its columns and creates three fixed rows: the summary row, a blank spacer and an Add Leg button.
' Each Add Leg click adds StrategyLegGridRow objects to moStrategyLegGridRows. Every change to
' that list or to a leg passes the built legs to the summary row through UpdateStrategyItem. Row
' events queue their grid work onto the window's thread with BeginInvoke, and layout, display and
' general settings go to and from an XML node.
Imports T4.API
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.UserEdit
Imports DALLEDEX.T4Grid.UserEdit.Editors
Imports DALLEDEX.T4Screen2.OptionStrategies
Imports DALLEDEX.T4Screen2.OptionStrategySolver2.Config

Namespace OptionStrategySolver2

    ''' <summary>
    ''' Implements IConfigHost so the properties popup can read this window's parameters through the
    ''' shared CContext and call PostConfig after an edit.
    ''' </summary>
    Friend Class frmOptionStrategySolver2
        Inherits frmCore
        Implements IConfigHost

        Private moCContext As DALLEDEX.T4Grid.Configuration.ConfigContext
        ''' <summary>
        ''' General settings, written by SaveSettings and read back by LoadSettings after the view
        ''' has been set.
        ''' </summary>
        Private moConfigGeneral As New Config.GeneralConfig
        ''' <summary>
        ''' Display settings. SetView reads their SharedLayout flag to force the "Shared" layout,
        ''' and the properties callback compares edits against their ObjectId to pick the edits it
        ''' reacts to.
        ''' </summary>
        Private moDisplayConfig As New Properties.Config.DisplayConfig(Me, False)
        ''' <summary>
        ''' Column configuration handed to the properties popup; SetView points it at the columns of
        ''' whichever layout it makes active.
        ''' </summary>
        Private moColumnConfig As New ColumnConfig

        Private moGridRowSelected As GridRow
        Private mobuttoncontroller As ButtonController

        Private mnuContextMenu As New ContextMenuStrip
        ''' <summary>
        ''' The context menu's only item, declared WithEvents so mnutrade_click can handle it; its
        ''' caption comes localized from the resource manager.
        ''' </summary>
        Private WithEvents mnuTradeContract As New ToolStripMenuItem(ResourceManager.GetResourceString(Me.GetType, "Trade Contract"))

        Private mbIsDisposed As Boolean = False

        ''' <summary>
        ''' Created and started in Init with a 500 ms interval; each tick repaints the grid only
        ''' when drawing code has set mblnRefreshRequired.
        ''' </summary>
        Private WithEvents moCheckTimer As Timer
        ''' <summary>
        ''' Set by the cell drawing code while a time-based highlight is still showing, and cleared
        ''' by moCheckTimer_Tick when it repaints.
        ''' </summary>
        Private mblnRefreshRequired As Boolean = False
        ''' <summary>
        ''' The summary row for the whole strategy; UpdateStrategyItem feeds it the built legs, and
        ''' its Updated event redraws it.
        ''' </summary>
        Private moStrategyItemGridRow As StrategyItemGridRow
        ''' <summary>
        ''' Leg rows in the order they were added. The order matters: OnAddLeg builds the next leg
        ''' from the last entry's NextMarket, and UpdateStrategyItem passes the legs on in this
        ''' order.
        ''' </summary>
        Private moStrategyLegGridRows As New List(Of StrategyLegGridRow)
        ''' <summary>
        ''' A single calculation timer shared by the summary row and every leg row, built from the
        ''' global StrategyCalculationTimer setting; OnAddLeg starts it on each click.
        ''' </summary>
        Private moCalculationTimer As New OptionSheet.CalculationTimer(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.StrategyCalculationTimer)


        ''' <summary>
        ''' Selected-row variants of the heat map and theme colors, each passed through
        ''' GetHighlightBackColor with the same amount, 40. They are computed here and again in
        ''' OnThemeChanged, and DrawGridCellTheme uses them in place of the plain colors when a row
        ''' is selected.
        ''' </summary>
        Private moHeatMapPriceOfferUnderSelectedBackColor As Color = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.BackColor, 40)
        Private moHeatMapPriceOfferUnderSelectedFontColor As Color = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.FontColor, 40)

        Private moHeatMapPriceBidOverSelectedBackColor As Color = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.BackColor, 40)
        Private moHeatMapPriceBidOverSelectedFontColor As Color = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.FontColor, 40)

        Private moLastTradeBuyerAggressorSelectedBackColor As Color = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeBuyerAggressor.BackColor, 40)
        Private moLastTradeBuyerAggressorSelectedFontColor As Color = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeBuyerAggressor.FontColor, 40)

        Private moLastTradeSellerAggressorSelectedBackColor As Color = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeSellerAggressor.BackColor, 40)
        Private moLastTradeSellerAggressorSelectedFontColor As Color = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeSellerAggressor.FontColor, 40)

        Private moTradeSelectedBackcolor As Color = T4Controls.Util.Drawing.GetHighlightBackColor(Theme.Instance.Styles.TradeDisplay.BackColor, 40)
        Private moPriceSelectedBackcolor As Color = T4Controls.Util.Drawing.GetHighlightBackColor(Theme.Instance.Styles.PriceDisplay.BackColor, 40)
        Private moBidOfferEdgeSelectedBackcolor As Color = T4Controls.Util.Drawing.GetHighlightBackColor(Theme.Instance.Styles.BidOfferEdgeDisplay.BackColor, 40)

        ''' <summary>
        ''' Time window, in milliseconds, in which a row counts as newly entered. The drawing code
        ''' compares a millisecond difference in time of day against it, so 5000 means five seconds.
        ''' </summary>
        Private Const conHightlightMaxTime As Integer = 5000



        ''' <summary>
        ''' Builds the window in a fixed order. InitializeComponent must run first, because every
        ''' later step uses designer controls such as pgStrategies and tsStrategies. Screen text is
        ''' set later, in OnLoad.
        ''' </summary>
        Public Sub New(ByVal poParams As WindowStartupParams)
            MyBase.New(poParams, T4ClientWindow.OptionStrategySolver2, IcoResource.Solver)

            'This call is required by the Windows Form Designer.
            InitializeComponent()


            'Do not call InitializeScreenText in new - this prevents window exit crash
            Init()
            ' InitGrid sets the grid modes and creates mobuttoncontroller before any column
            ' exists. CreateColumns then adds every column into the "Shared" layout, and
            ' CreateInitialRows fills rows whose array positions match those columns.
            InitGrid()
            CreateColumns(ColumnConfig.ViewType.Shared)
            CreateInitialRows()

            ' The menu is drawn with the standard renderer, with no check or image margin, because
            ' its only item has neither.
            mnuContextMenu.Renderer = StandardRenderer.DefaultRenderer()
            mnuContextMenu.ShowCheckMargin = False
            mnuContextMenu.ShowImageMargin = False


        End Sub


        ''' <summary>
        ''' Everything is guarded by DesignMode, so the designer never starts the timer, subscribes
        ''' to shared settings or touches runtime resources.
        ''' </summary>
        Private Sub Init()
            Try
                If Not Me.DesignMode Then
                    tsStrategies.ShowItemToolTips = False
                    tsStrategies.Renderer = StandardRenderer.DefaultBorderlessLabelRenderer


                    Me.btnProperties.ImageResource = PngResource.Settings
                    Me.btnClearAll.ImageResource = PngResource.DeleteSmall
                    Me.btnClearAll.DynamicImageMode = DynamicImageMode.None

                    Me.btnProperties.Visible = True
                    Me.wsbNew.Visible = True
                    Me.btnClearAll.Visible = True


                    mnuContextMenu.Items.Add(mnuTradeContract)

                    ' The New split button offers both a saved-strategy window and another solver
                    ' window, with no default entry; wsbNew_WindowClick opens whichever one is
                    ' picked.
                    ShowWindowMenus(T4ClientWindow.OptionSavedStrategy Or T4ClientWindow.OptionStrategySolver2, T4ClientWindow.Undefined)

                    ' Subscribes to the shared settings host. Only SheetFormats changes get
                    ' through SharedSettingsHost_SettingsChanged to DisplayRefresh.
                    AddHandler Settings.SharedSettingsHost.Instance.SettingsChanged, AddressOf SharedSettingsHost_SettingsChanged

                    ' A 500 ms timer that keeps repainting time-based highlights while
                    ' mblnRefreshRequired keeps being set.
                    moCheckTimer = New Timer
                    moCheckTimer.Interval = 500
                    moCheckTimer.Start()

                    SetAllToolTips()

                    btnProperties.Visible = True

                End If
            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub

        ''' <summary>
        ''' Runs the base theme handling first, then recomputes the cached selected-row colors,
        ''' because they come from theme and shared display settings that may now differ. This is
        ''' skipped while the form is disposing, and Invalidate repaints with the new colors.
        ''' </summary>
        Public Overrides Sub OnThemeChanged(ByVal sender As Object, ByVal e As EventArgs)

            MyBase.OnThemeChanged(sender, e)

            If Not Me.Disposing Then

                Try
                    moHeatMapPriceOfferUnderSelectedBackColor = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.BackColor, 40)
                    moHeatMapPriceOfferUnderSelectedFontColor = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.FontColor, 40)

                    moHeatMapPriceBidOverSelectedBackColor = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.BackColor, 40)
                    moHeatMapPriceBidOverSelectedFontColor = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.FontColor, 40)

                    moLastTradeBuyerAggressorSelectedBackColor = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeBuyerAggressor.BackColor, 40)
                    moLastTradeBuyerAggressorSelectedFontColor = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeBuyerAggressor.FontColor, 40)

                    moLastTradeSellerAggressorSelectedBackColor = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeSellerAggressor.BackColor, 40)
                    moLastTradeSellerAggressorSelectedFontColor = T4Controls.Util.Drawing.GetHighlightBackColor(Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeSellerAggressor.FontColor, 40)

                    moTradeSelectedBackcolor = T4Controls.Util.Drawing.GetHighlightBackColor(Theme.Instance.Styles.TradeDisplay.BackColor, 40)
                    moPriceSelectedBackcolor = T4Controls.Util.Drawing.GetHighlightBackColor(Theme.Instance.Styles.PriceDisplay.BackColor, 40)
                    moBidOfferEdgeSelectedBackcolor = T4Controls.Util.Drawing.GetHighlightBackColor(Theme.Instance.Styles.BidOfferEdgeDisplay.BackColor, 40)

                    Invalidate()

                Catch ex As Exception

                    TraceException(TraceLevel.Error, ex, "", "")

                End Try


            End If

        End Sub


        ''' <summary>
        ''' Sets the localized title and the icon. It is called from OnLoad rather than from the
        ''' constructor, as the constructor's note requires.
        ''' </summary>
        Private Sub InitializeScreenText()
            Try

                Text = ResourceManager.GetResourceString(Me.GetType, "Solver 2")
                Me.Icon = APIPlus.Resources.GetIcon(IcoResource.Solver)

            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub

        ''' <summary>
        ''' Configures the grid: one selected row at a time, focus per cell, every row grouped with
        ''' indentation, and editing on the first click.
        ''' </summary>
        Private Sub InitGrid()
            Try

                pgStrategies.AsyncMode = AsyncMode.None
                pgStrategies.SelectionMode = SelectionMode.One
                pgStrategies.FocusMode = FocusMode.Cell
                ' All rows are grouped and indented; the empty prefix keeps group header rows free
                ' of extra text.
                pgStrategies.GroupMode = GroupMode.AllGroups
                pgStrategies.IndentGroups = True
                pgStrategies.GroupRowPrefix = ""
                pgStrategies.GroupSelectionMode = GroupSelectionMode.PressGroupHeader
                ' Together with AutoOpenComboEditors, a single click on an editable cell opens its
                ' dropdown (Buy/Sell, expiry, strike or type) at once.
                pgStrategies.EditMode = EditMode.FirstClick
                pgStrategies.AutoOpenComboEditors = True
                pgStrategies.AllowUserSorting = True
                pgStrategies.GridLines = GridLines.Both
                pgStrategies.BestFitAllColumns()
                pgStrategies.BestFitMaxRows = 10
                ' Element 0 of each row array, the ID column, becomes the lookup key, which is how
                ' FindRow(r.ID) locates leg rows in the row event handlers.
                pgStrategies.SetFindDataIndex(0) 'strategy ID


                mobuttoncontroller = New ButtonController(pgStrategies)

            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub

        ''' <summary>
        ''' Adds every column into the layout named by viewtype. The third argument is the column's
        ''' position, from 0 to 37, in each row array passed to SetRowData. The handlers also read
        ''' element 38 of a row and treat it as the leg row object when it is one.
        ''' </summary>
        Private Sub CreateColumns(ByVal viewtype As ColumnConfig.ViewType)
            Try

                ' Expiry and strike use separate combo instances because CustomGridCellEditor
                ' clears and refills an editor's items for each cell. With one shared instance,
                ' the expiry and strike lists would overwrite each other.
                Dim ComboEdit As New ComboBoxEditor
                ComboEdit.DropDownStyle = ComboBoxStyle.DropDownList
                Dim ComboEditStrike As New ComboBoxEditor
                ComboEditStrike.DropDownStyle = ComboBoxStyle.DropDownList
                ' The enum editors return BuySell and CallPutType values, which
                ' pgStrategies_EditValueCommitted casts back from e.NewValue.
                Dim EnumEditCallPut As New EnumEditor(Of OptionsMath.CallPutType)
                Dim EnumEditBuySell As New EnumEditor(Of BuySell)

                Dim oColumn As PerfGridColumn


                ' The ID column is both not visible and hidden, so it stays out of view and out of
                ' the user's column choices while still serving as the row key.
                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.ID.ToString, 0, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "ID")
                oColumn.Visible = False
                oColumn.Hidden = True 'set to invisible for tester (grouping)
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter


                ' Buy/Sell is editable through the enum editor; a committed change rebuilds the
                ' leg on the same market with the new side.
                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.BuySell.ToString, 1, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "BuySell")
                oColumn.Visible = True
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter
                oColumn.Editable = True
                pgStrategies.AddEditor(oColumn, EnumEditBuySell)


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.Ratio.ToString, 2, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Ratio")
                oColumn.Visible = True


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.Quantity.ToString, 3, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Quantity")
                oColumn.Style.TextAlignment = TextAlignment.MiddleRight
                oColumn.Visible = True

                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.Contract.ToString, 4, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Contract")
                oColumn.Visible = True


                ' The editable expiry column. Its dropdown holds mkt.Display.ExpiryDate strings,
                ' and the committed string is matched against those same strings to find the new
                ' market.
                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.Expiration.ToString, 5, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Expiration")
                oColumn.Visible = True
                oColumn.Editable = True
                pgStrategies.AddEditor(oColumn, ComboEdit)


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.Expiration.ToString, 6, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Last Trading Date")
                oColumn.Visible = False


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.Expiration.ToString, 7, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "DTE")
                oColumn.Visible = False


                ' The editable strike column. Its dropdown holds Price.ToStrikeDisplay strings,
                ' which EditValueCommitted compares against the same formatting, so both places
                ' must keep formatting strikes the same way.
                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.Strike.ToString, 8, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Strike")
                oColumn.Visible = True
                oColumn.Editable = True
                pgStrategies.AddEditor(oColumn, ComboEditStrike)

                ' The editable call/put column. Changing it looks for the market in the same
                ' contract with the same strategy type, expiry and strike but the chosen call/put.
                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.CallPutFuture.ToString, 9, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Type")
                oColumn.Visible = True
                oColumn.Editable = True
                pgStrategies.AddEditor(oColumn, EnumEditCallPut)


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.MarketDescription.ToString, 10, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Market Description")
                oColumn.Visible = False


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.BidVolume.ToString, 11, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Bid Volume")
                oColumn.Visible = True
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.BidPrice.ToString, 12, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Bid Price")
                oColumn.Visible = True
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter

                ' A column's position comes from the third argument, not from the order of the
                ' AddColumn calls, so Offer Volume reads element 14 even though it is added before
                ' Offer Price at 13.
                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.OfferVolume.ToString, 14, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Offer Volume")
                oColumn.Visible = True
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.OfferPrice.ToString, 13, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Offer Price")
                oColumn.Visible = True
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter

                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.BidEdge.ToString, 15, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Bid Edge")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter


                ' The theo column is shaded Gainsboro by default; the classic drawing path
                ' switches to light green when the item is tradeable.
                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.Theo.ToString, 16, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Theo Price")
                oColumn.Visible = True
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter
                oColumn.Style.BackColor = Color.Gainsboro


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.OfferEdge.ToString, 17, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Offer Edge")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.NetEdge.ToString, 18, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Net Edge")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter


                ' Delta takes its format from the global precision setting; UpdateColumnFormats
                ' applies it again when sheet formats change.
                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.Delta.ToString, 19, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Delta")
                oColumn.Visible = True
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter
                oColumn.FormatString = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.DeltaPrecisionFullFormat
                oColumn.FormatType = FormatType.Custom


                ' Vega uses a fixed format that UpdateColumnFormats never changes; for example
                ' 1.23456 shows as "1.2346".
                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.Vega.ToString, 20, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Vega")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter
                oColumn.FormatString = "{0:#.0000}"
                oColumn.FormatType = FormatType.Custom


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.Gamma.ToString, 21, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Gamma")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter
                oColumn.FormatString = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.GammaPrecisionFullFormat
                oColumn.FormatType = FormatType.Custom


                ' Theta uses a fixed two-decimal format; for example -3.456 shows as "-3.46".
                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.Theta.ToString, 22, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Theta")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter
                oColumn.FormatString = "{0:#.00}"
                oColumn.FormatType = FormatType.Custom


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.WeightedDelta.ToString, 23, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Weighted Delta")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter
                oColumn.FormatString = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.DeltaPrecisionFullFormat
                oColumn.FormatType = FormatType.Custom

                ' Dollar vega uses grouped digits with no decimals; for example 12345.6 shows as
                ' "$12,346".
                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.VegaDollars.ToString, 24, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Vega $")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter
                oColumn.FormatString = "${0:###,###,###}"
                oColumn.FormatType = FormatType.Custom

                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.ThetaDollars.ToString, 25, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Theta $")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter
                oColumn.FormatString = "${0:###,###,###}"
                oColumn.FormatType = FormatType.Custom


                ' OEV, OEG and OET share the OE precision format from global settings, and
                ' UpdateColumnFormats keeps them in step with it.
                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.OEV.ToString, 26, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "OEV")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter
                oColumn.FormatString = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat
                oColumn.FormatType = FormatType.Custom


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.OEG.ToString, 27, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "OEG")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter
                oColumn.FormatString = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat
                oColumn.FormatType = FormatType.Custom

                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.OET.ToString, 28, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "OET")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter
                oColumn.FormatString = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat
                oColumn.FormatType = FormatType.Custom


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.LastTradePrice.ToString, 29, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Last Trade Price")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.LastTradeVolume.ToString, 30, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Last Trade Volume")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.TTV.ToString, 31, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "TTV")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.LastTradeTime.ToString, 32, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Last Trade Time")
                oColumn.Visible = False
                oColumn.Style.TextAlignment = TextAlignment.MiddleCenter


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.DebitCredit.ToString, 33, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Dr Cr")
                oColumn.Visible = False

                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.StrategyName.ToString, 34, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Strategy Name")
                oColumn.Visible = False


                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.ExchangeStrategyName.ToString, 35, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Exchange Strategy Name")
                oColumn.Visible = False


                ' Contract Window is one of the columns visible by default in the shared layout.
                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.ContractWindow.ToString, 36, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "")
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Contract Window")
                oColumn.Visible = True

                ' The Remove column's cells act as a delete control: a left click on one in
                ' pgStrategies_MouseUp removes that leg row.
                oColumn = pgStrategies.AddColumn(viewtype.ToString, ColumnConfig.DataIndex.Remove.ToString, 37, "", True, TextAlignment.MiddleRight, FormatType.Standard, "", 80, False, False, "", Nothing, "") 'removeBtn
                oColumn.Caption = ResourceManager.GetResourceString(Me.GetType, "Remove")
                oColumn.Visible = True


                Dim oLayout As PerfGridLayout = pgStrategies(viewtype.ToString)


            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub

        ''' <summary>
        ''' Creates the three fixed rows: the strategy summary, a spacer keyed "Blank Row", and a
        ''' row keyed "Add Leg" whose second element is a button cell wired to OnAddLeg. Leg rows
        ''' added later are set into the grid after these.
        ''' </summary>
        Private Sub CreateInitialRows()
            Try

                moStrategyItemGridRow = New StrategyItemGridRow(moCalculationTimer)
                ' The summary row's Updated event redraws it, and every leg row still in the grid,
                ' on the window's thread.
                AddHandler moStrategyItemGridRow.Updated, AddressOf StrategyItemGridRow_Updated
                pgStrategies.SetRowData(moStrategyItemGridRow.ToArray)
                pgStrategies.SetRowData(New Object() {"Blank Row", Nothing})
                ' The button cell calls OnAddLeg with this form as its state argument; the handler
                ' does not read that argument.
                pgStrategies.SetRowData(New Object() {"Add Leg", New DALLEDEX.T4Grid.ButtonValue(" + Add Leg", New DALLEDEX.T4Grid.ButtonValue.ButtonClickEventHandler(AddressOf OnAddLeg), Me)})


            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub

        ''' <summary>
        ''' Lets the base class save first, then writes general settings, grid layout settings and
        ''' display settings into the same node. Without a node, only the base settings are saved.
        ''' </summary>
        Public Overrides Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False)
            Try


                MyBase.SaveSettings(poNode, pblnMinimum)

                If poNode IsNot Nothing Then

                    ConfigUtil.SaveConfigSettings(moConfigGeneral, poNode, False, False, DALLEDEX.T4Grid.Configuration.ConfigContext.Default, True)

                    'Save Grid Settings
                    pgStrategies.SaveSettings(poNode, False)

                    'Save Display Settings
                    ConfigUtil.SaveConfigSettings(moDisplayConfig, poNode, False, False, DALLEDEX.T4Grid.Configuration.ConfigContext.Default, True)

                End If


            Catch ex As Exception
                Tracing.ErrorTrace("frmOptionStrategySolver2.SaveSettings(), Error: {0}", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Restores settings in a set order: base, grid layouts, display config, view, general
        ''' config. Core display settings are then applied so fonts and column widths match the
        ''' restored state.
        ''' </summary>
        Public Overrides Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing)
            Try


                MyBase.LoadSettings(poNode)


                pgStrategies.LoadSettings(poNode)

                'Do before setting the view otherwise the config doesn't display correct
                ConfigUtil.RestoreConfigSettings(moDisplayConfig, poNode, False, DALLEDEX.T4Grid.Configuration.ConfigContext.Default)
                ' Reapplies the layout that was saved as selected, or falls back to "Shared" when
                ' no name was saved. SetView still forces "Shared" whenever the display config's
                ' SharedLayout flag is on.
                If Not String.IsNullOrWhiteSpace(pgStrategies.SelectedGridLayoutName) Then
                    SetView(pgStrategies.SelectedGridLayoutName)
                Else
                    SetView("Shared")
                End If

                ' General config is restored only after the view is in place;
                ' OnCoreSettingsChanged with the Display flag then resets the tab font and refits
                ' the columns.
                ConfigUtil.RestoreConfigSettings(moConfigGeneral, poNode, False, DALLEDEX.T4Grid.Configuration.ConfigContext.Default)
                OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Display)


            Catch ex As Exception
                Tracing.ErrorTrace("frmOptionStrategySolver2.LoadSettings(), Error: {0}", ex)
            End Try
        End Sub


        ''' <summary>
        ''' Loads the startup settings before setting the screen text, then tells the global core
        ''' that this form has loaded, but only if a core exists.
        ''' </summary>
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)


            Try
                MyBase.OnLoad(e)

                LoadSettings(StartupParams.Settings)
                InitializeScreenText()

                If GlobalCore IsNot Nothing Then
                    GlobalCore.Forms.FormLoaded(Me)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub


        ''' <summary>
        ''' Runs the base handling first. SettingType is treated as bit flags, so any value that
        ''' includes the Display bit, alone or combined with others, updates the tab font and refits
        ''' the columns.
        ''' </summary>
        Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As Settings.DefaultSettings.SettingType)
            MyBase.OnCoreSettingsChanged(SettingType)
            Try


                If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then

                    ' Builds a font in the strip's current family, with the size and style of the
                    ' shared tab display style.
                    Dim oFont As New System.Drawing.Font(Me.tsStrategies.Font.FontFamily, Settings.SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize, Settings.SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)
                    Me.tsStrategies.Font = oFont
                    pgStrategies.BestFit(BestFitType.Columns)
                End If


            Catch ex As Exception
                Tracing.ErrorTrace("frmOptionStrategySolver2.OnCoreSettingsChanged(), Error: {0}", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Reacts only to the SheetFormats category; other shared-settings changes leave this
        ''' window as it is.
        ''' </summary>
        Private Sub SharedSettingsHost_SettingsChanged(ByVal sender As Object, ByVal e As OptionSheet.EventArgs.SharedSettingsChangedEventArgs)
            If e.Category = Settings.SharedSettingsChangedCategory.SheetFormats Then
                DisplayRefresh()
            End If
        End Sub

        ''' <summary>
        ''' The strategy's data changed: on the window's thread, the summary row and the legs still in the grid
        ''' show their data again.
        ''' </summary>
        Private Sub StrategyItemGridRow_Updated(ByVal sender As Object, ByVal e As System.EventArgs)
            ' BeginInvoke needs a window handle, so nothing is queued before the handle exists or
            ' after disposal; inside the queued action the check runs again, because the form can
            ' close between queuing and running.
            If mbIsDisposed OrElse IsDisposed OrElse Not IsHandleCreated Then Return
            BeginInvoke(New Action(Sub()
                                       If mbIsDisposed OrElse IsDisposed Then Return
                                       pgStrategies.SetRowData(moStrategyItemGridRow.ToArray)
                                       ' Only legs that already have a grid row are rewritten.
                                       ' ToList takes a snapshot first, so the loop never runs
                                       ' over the live list while it might change.
                                       For Each loRow As StrategyLegGridRow In moStrategyLegGridRows.Where(Function(r) pgStrategies.FindRow(r.ID) IsNot Nothing).ToList()
                                           pgStrategies.SetRowData(loRow.ToArray)
                                       Next
                                   End Sub))
        End Sub

        ''' <summary>
        ''' A leg row's leg was built (its contract's markets loaded, or the editors changed it): on the
        ''' window's thread, the strategy takes the legs again and the row shows its leg.
        ''' </summary>
        Private Sub StrategyLegGridRow_LegChanged(ByVal sender As Object, ByVal e As System.EventArgs)
            If mbIsDisposed OrElse IsDisposed OrElse Not IsHandleCreated Then Return
            BeginInvoke(New Action(Sub()
                                       If mbIsDisposed OrElse IsDisposed Then Return
                                       ' The strategy is recomputed before the leg's row is
                                       ' redrawn, so the summary row already includes the newly
                                       ' built leg.
                                       UpdateStrategyItem()
                                       If pgStrategies.FindRow(CType(sender, StrategyLegGridRow).ID) IsNot Nothing Then pgStrategies.SetRowData(CType(sender, StrategyLegGridRow).ToArray)
                                   End Sub))
        End Sub

        ''' <summary>
        ''' A leg's Buy/Sell, expiry, strike or type chosen in the grid's editors: the leg is built again
        ''' on that side, or on the market of that choice (the same strike, expiry and type otherwise);
        ''' a choice no market fits leaves the leg, and the row shows the leg again.
        ''' </summary>
        Private Sub pgStrategies_EditValueCommitted(ByVal sender As Object, ByVal e As GridEditorEventArgs) Handles pgStrategies.EditValueCommitted
            Try
                ' Element 38 of a row holds its row object; TryCast yields Nothing for the
                ' summary, spacer and Add Leg rows, which then fall out at the next check.
                Dim loRow As StrategyLegGridRow = TryCast(e.Row(38), StrategyLegGridRow)
                If loRow Is Nothing OrElse loRow.Leg Is Nothing Then Return
                Dim loLeg As OptionStrategies.StrategyLegBase = loRow.Leg
                ' Dispatches on the edited column's data index; columns not listed here change
                ' nothing, though the row is still redrawn below.
                Select Case e.Column.DataIndex
                    Case ColumnConfig.DataIndex.BuySell
                        ' A side change keeps the leg's current market.
                        loRow.ChangeLeg(CType(e.NewValue, BuySell), loLeg.Market)
                    Case ColumnConfig.DataIndex.Expiration
                        ' Picks the first market in the row's expiry list whose displayed expiry
                        ' text equals the chosen string, which is one of the strings
                        ' CustomGridCellEditor put in the dropdown.
                        loRow.ChangeLeg(loLeg.BuySell, loRow.GetMarketsByExpiration().FirstOrDefault(Function(mkt) mkt.Display.ExpiryDate = CStr(e.NewValue)))
                    Case ColumnConfig.DataIndex.Strike
                        ' Does the same for strikes, matching the ToStrikeDisplay text of each
                        ' candidate market against the chosen value.
                        loRow.ChangeLeg(loLeg.BuySell, loRow.GetMarketsByStrike().FirstOrDefault(Function(mkt) Price.ToStrikeDisplay(mkt.GetUnderlyingOrSelf(), mkt.StrikePrice) = CStr(e.NewValue)))
                    Case ColumnConfig.DataIndex.CallPutFuture
                        ' Example: for a leg on a call at strike 100 in a given expiry, choosing
                        ' Put picks the contract's market with the same strategy type, the same
                        ' expiry, strike 100 and Put. GetValueOrDefault lets markets without a
                        ' strike match each other.
                        loRow.ChangeLeg(loLeg.BuySell, loLeg.Market.Contract.Markets.FirstOrDefault(Function(mkt) mkt.StrategyType = loLeg.Market.StrategyType AndAlso mkt.ExpiryDate = loLeg.Market.ExpiryDate AndAlso
                                                                                                            mkt.StrikePrice.GetValueOrDefault = loLeg.Market.StrikePrice.GetValueOrDefault AndAlso mkt.CallPut = CType(e.NewValue, OptionsMath.CallPutType)))
                End Select
                ' Redraws the row at once with the leg as rebuilt; the LegChanged handler may
                ' redraw it again later.
                pgStrategies.SetRowData(loRow.ToArray)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' The first Add Leg opens the contract picker, and each picked contract becomes a leg. If
        ''' nothing is picked, nothing is added.
        ''' Later clicks build one new leg from the last leg's NextMarket, so the list order decides
        ''' what gets added.
        ''' </summary>
        Private Sub OnAddLeg(ByVal state As Object)
            Try

                ' The shared calculation timer is started on every click, including one where the
                ' picker is then cancelled.
                moCalculationTimer.Start()
                ' Records how many rows existed before this click, so only the rows added now get
                ' a LegChanged handler. For example, with two existing rows and one added, Skip(2)
                ' yields just the third, and no earlier row is subscribed twice.
                Dim liRowsBefore As Integer = moStrategyLegGridRows.Count

                If moStrategyLegGridRows.Count = 0 Then

                    'Choose Market
                    Dim oTypes As New List(Of ContractType)
                    ' The picker offers options, futures and underlying futures.
                    oTypes.Add(ContractType.Option)
                    oTypes.Add(ContractType.Future)
                    oTypes.Add(ContractType.UnderlyingFuture)

                    Dim oNewMarketList As New List(Of Contract)

                    ' When the picker returns False, the method leaves before any row is added.
                    If Not GlobalCore.Host.MarketData.ContractMultiPicker(oNewMarketList, ResourceManager.GetResourceString(Me.GetType, "Add Contract"), ResourceManager.GetResourceString(Me.GetType, "Select contract(s)"), Nothing, oTypes, Nothing) Then Exit Sub

                    ' Each picked contract becomes its own leg row, in the order the picker filled
                    ' the list.
                    oNewMarketList.ForEach(Sub(ByVal oContract As Contract)
                                               moStrategyLegGridRows.Add(New StrategyLegGridRow(oContract, moCalculationTimer))
                                           End Sub)

                Else

                    ' With legs present, one leg is built from the last leg's NextMarket, so after
                    ' a leg is removed the new leg follows whichever leg is now last.
                    moStrategyLegGridRows.Add(New StrategyLegGridRow(moStrategyLegGridRows.Last.NextMarket, moCalculationTimer))

                End If

                ' Each new row says when its leg is built: when its contract's markets load (later, if they
                ' are still loading) and when the grid's editors change it.
                moStrategyLegGridRows.Skip(liRowsBefore).ToList().ForEach(Sub(oSLGR) AddHandler oSLGR.LegChanged, AddressOf StrategyLegGridRow_LegChanged)


                ' Every leg row, old and new, is written again, so new rows appear and existing
                ' ones show their current data.
                moStrategyLegGridRows.ForEach(Sub(ByVal oSLGR As StrategyLegGridRow)
                                                  pgStrategies.SetRowData(oSLGR.ToArray)
                                              End Sub)

                ' Recomputes the strategy from the legs that are already built; legs still waiting
                ' for markets join later, through LegChanged.
                UpdateStrategyItem()

            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub

        ''' <summary>
        ''' Records the clicked row, or the selected row when the click hit no row. It then shows
        ''' the context menu on a right click, or removes a leg on a left click in the Remove
        ''' column.
        ''' </summary>
        Private Sub pgStrategies_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pgStrategies.MouseUp
            Try

                Dim hi As HitInfo = pgStrategies.ComputeHitInfo(e.X, e.Y)


                If hi.Row IsNot Nothing Then
                    moGridRowSelected = hi.Row
                Else
                    moGridRowSelected = GetRowSelected()
                End If


                ' Right clicks on group headers or on empty space are ignored; on a data row the
                ' menu opens at the cursor, converted to form coordinates.
                If hi IsNot Nothing AndAlso hi.InGroupHeader = False AndAlso hi.Row IsNot Nothing Then
                    If e.Button = System.Windows.Forms.MouseButtons.Right Then
                        ShowContextMenu(Me.PointToClient(MousePosition))
                    End If
                End If


                If hi IsNot Nothing AndAlso hi.InGroupHeader = False AndAlso hi.Row IsNot Nothing Then

                    If e.Button = System.Windows.Forms.MouseButtons.Left Then

                        If hi.Column IsNot Nothing Then

                            Select Case hi.Column.DataIndex
                                ' A left click on a Remove cell removes the row only if it is a
                                ' leg row; RemoveStrategyLegGridRow checks that.
                                Case ColumnConfig.DataIndex.Remove
                                    RemoveStrategyLegGridRow(hi.Row)
                            End Select

                        End If

                    End If
                End If

            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub

        ''' <summary>
        ''' Keeps moGridRowSelected in step with keyboard or programmatic selection changes, not
        ''' just mouse clicks.
        ''' </summary>
        Private Sub pgStrategies_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles pgStrategies.SelectionChanged
            Try

                moGridRowSelected = GetRowSelected()

            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub

        Private Sub ShowContextMenu(ByVal pos As Point)
            Try

                mnuContextMenu.Show(Me, pos)

            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub

        ''' <summary>
        ''' The Trade Contract item recomputes the strategy from the built legs and redraws the
        ''' summary row at once, without waiting for its Updated event.
        ''' </summary>
        Private Sub mnutrade_click() Handles mnuTradeContract.Click
            UpdateStrategyItem()

            Me.pgStrategies.SetRowData(moStrategyItemGridRow.ToArray())
        End Sub


        ''' <summary>
        ''' Opens a new window of the kind picked from the New split button; other window kinds are
        ''' ignored.
        ''' </summary>
        Private Sub wsbNew_WindowClick(ByVal sender As Object, ByVal e As WindowSplitButtonEventArgs) Handles wsbNew.WindowClick
            Try
                Select Case e.Window
                    Case T4ClientWindow.OptionSavedStrategy
                        GlobalCore.NewOptionSavedStrategyWindow(Nothing)
                    Case T4ClientWindow.OptionStrategySolver2
                        GlobalCore.NewOptionStrategySolver2(Nothing)
                End Select

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        '''Show window menus based on the Future Tree design that cache does not possess
        ''' </summary>
        Private Sub ShowWindowMenus(ByVal peWindows As T4ClientWindow, Optional ByVal peDefaultWindow As T4ClientWindow = T4ClientWindow.Undefined)

            Try
                ' Called off the window's thread, it throws into its own Catch, so the menus are
                ' not set and the error is only traced.
                If InvokeRequired Then
                    Throw New ApplicationException("**** NOT ON GUI THREAD. ****")
                End If

                ' Shows the menu entries for the window kinds in peWindows and sets the default
                ' entry; Init passes both kinds with no default.
                wsbNew.ShowWindowMenus(peWindows, Nothing, Nothing)
                wsbNew.DefaultWindowMenu = peDefaultWindow


            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Opens the properties popup just below the Properties button, editing the display and
        ''' column configs. The callback reacts only to display-config parameters: font changes
        ''' refit the columns, and a SharedLayout change reapplies the view.
        ''' </summary>
        Private Sub tsbtnProperties_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnProperties.Click

            DisplayProperties(
            Sub(a As PostConfigArgs)
                If a.ObjectID = Me.moDisplayConfig.ObjectId Then
                    Select Case a.Parameter.ParamId
                        Case "FontSize", "LocalFont"
                            Me.pgStrategies.BestFit(BestFitType.Columns)
                        Case "SharedLayout"
                            ' SetView chooses "Shared" when SharedLayout is on; otherwise the name
                            ' passed here is used.
                            SetView("")
                    End Select
                End If
            End Sub,
            Me.PointToScreen(New System.Drawing.Point(Me.btnProperties.Bounds.X, Me.btnProperties.Bounds.Y + Me.btnProperties.Bounds.Height)), Me.pgStrategies, moDisplayConfig, moColumnConfig)

        End Sub

        ''' <summary>
        ''' Chooses the drawing path by theme: the classic theme uses fixed system colors, and other
        ''' themes use theme styles with their selected-row variants.
        ''' </summary>
        Private Sub pgStrategies_CustomDrawGridCell(ByVal sender As Object, ByVal e As CustomDrawGridCellEventArgs)
            If Theme.Instance.IsClassicTheme Then
                DrawGridCellClassic(sender, e)
            Else
                DrawGridCellTheme(sender, e)
            End If
        End Sub

        ''' <summary>
        ''' Colors cells in layers: a base color for unselected rows, selection colors on top, and
        ''' then heat-map or last-trade colors for matching columns, which override both.
        ''' </summary>
        Private Sub DrawGridCellClassic(ByVal sender As Object, ByVal e As CustomDrawGridCellEventArgs)
            Try
                Dim oItem As StrategyItem = CType(Nothing, StrategyItem)
                If oItem IsNot Nothing Then

                    Dim dtMessage As DateTime


                    'dates
                    If e.Row.IsSelected = False Then
                        If DateTime.TryParse(oItem.DateTimeCreatedDisplay, dtMessage) AndAlso DateTime.Compare(dtMessage.Date, HighResolutionDateTime.Now.Date) = 0 AndAlso HighResolutionDateTime.Now.TimeOfDay.TotalMilliseconds - dtMessage.TimeOfDay.TotalMilliseconds < conHightlightMaxTime Then 'Highlight "newly entered" rows
                            e.Style.BackColor = Color.Yellow
                            e.Style.ForeColor = Color.Black
                            mblnRefreshRequired = True

                        ElseIf e.Column.DataIndex = ColumnConfig.DataIndex.Theo Then

                            If oItem IsNot Nothing AndAlso oItem.IsTradeable Then

                                e.Style.BackColor = Color.LightGreen

                            Else

                                e.Style.BackColor = Color.Gainsboro

                            End If

                        ElseIf e.Column.DataIndex = ColumnConfig.DataIndex.OfferPrice OrElse e.Column.DataIndex = ColumnConfig.DataIndex.OfferVolume OrElse e.Column.DataIndex = ColumnConfig.DataIndex.OfferEdge OrElse e.Column.DataIndex = ColumnConfig.DataIndex.BidPrice OrElse e.Column.DataIndex = ColumnConfig.DataIndex.BidVolume OrElse e.Column.DataIndex = ColumnConfig.DataIndex.BidEdge Then 'Bid / Offer
                            e.Style.BackColor = Color.Cornsilk
                            e.Style.ForeColor = Color.Black
                        Else
                            e.Style.BackColor = Color.White
                            e.Style.ForeColor = Color.Black
                        End If

                    End If

                    'selected hightlighting
                    If e.Row.IsSelected Then
                        ' On selected rows the theo cell turns green with white text when the item
                        ' is tradeable, and silver otherwise; every other cell turns silver.
                        If e.Column.DataIndex = ColumnConfig.DataIndex.Theo Then

                            If oItem IsNot Nothing AndAlso oItem.IsTradeable Then

                                e.Style.BackColor = Color.Green
                                e.Style.ForeColor = Color.White

                            Else

                                e.Style.BackColor = Color.Silver
                                e.Style.ForeColor = Color.Black

                            End If

                        Else
                            e.Style.BackColor = Color.Silver
                            e.Style.ForeColor = Color.Black
                        End If
                    End If

                    'highlight option theo - offer   (color is drastically different for option theo)
                    If e.Column.DataIndex = ColumnConfig.DataIndex.OfferPrice OrElse e.Column.DataIndex = ColumnConfig.DataIndex.OfferVolume OrElse ColumnConfig.DataIndex.OfferEdge = e.Column.DataIndex Then
                        If oItem IsNot Nothing AndAlso oItem.IsTradeable AndAlso oItem.Theo IsNot Nothing AndAlso Not oItem.Market.GetDepth().DisplayBestOffer.IsEmpty AndAlso oItem.Market.GetDepth().DisplayBestOffer.Price < oItem.Theo Then

                            e.Style.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.BackColor
                            e.Style.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.FontColor
                        End If

                    ElseIf e.Column.DataIndex = ColumnConfig.DataIndex.BidPrice OrElse e.Column.DataIndex = ColumnConfig.DataIndex.BidVolume OrElse ColumnConfig.DataIndex.BidEdge = e.Column.DataIndex Then

                        If oItem IsNot Nothing AndAlso oItem.IsTradeable AndAlso oItem.Theo IsNot Nothing AndAlso Not oItem.Market.GetDepth().DisplayBestBid.IsEmpty AndAlso oItem.Market.GetDepth().DisplayBestBid.Price > oItem.Theo Then

                            e.Style.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.BackColor
                            e.Style.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.FontColor
                        End If

                    ElseIf e.Column.DataIndex = ColumnConfig.DataIndex.LastTradePrice OrElse e.Column.DataIndex = ColumnConfig.DataIndex.LastTradeVolume OrElse e.Column.DataIndex = ColumnConfig.DataIndex.TTV OrElse ColumnConfig.DataIndex.LastTradeTime = e.Column.DataIndex Then
                        If oItem IsNot Nothing AndAlso oItem.IsTradeable AndAlso Not oItem.Market.GetTrade().LastTrade.IsEmpty Then
                            ' The delay setting is in seconds and is scaled to milliseconds, so a
                            ' setting of 2 colors trades up to 2000 ms old. While it applies, the
                            ' refresh flag keeps the timer repainting until the trade ages out.
                            If HighResolutionDateTime.Now.Subtract(oItem.Market.GetTrade().Time).Duration().TotalMilliseconds <= (Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeConditionalFormattingDelayAmount * 1000.0R) Then
                                mblnRefreshRequired = True

                                ' A trade at the bid gets the buyer-aggressor colors, and a trade
                                ' at the offer gets the seller-aggressor colors; any other value
                                ' leaves the cell as it was.
                                If oItem.Market.GetTrade().AtBidOrOffer = BidOffer.Bid Then
                                    e.Style.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeBuyerAggressor.BackColor
                                    e.Style.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeBuyerAggressor.FontColor

                                ElseIf oItem.Market.GetTrade().AtBidOrOffer = BidOffer.Offer Then
                                    e.Style.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeSellerAggressor.BackColor
                                    e.Style.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeSellerAggressor.FontColor

                                End If
                            End If
                        End If
                    ElseIf e.Column.DataIndex = ColumnConfig.DataIndex.NetEdge Then
                        ' For net edge, bid-over is tested first, so when both conditions hold the
                        ' cell shows the bid-over colors.
                        If oItem IsNot Nothing AndAlso oItem.IsTradeable AndAlso oItem.Theo IsNot Nothing AndAlso Not oItem.Market.GetDepth().DisplayBestBid.IsEmpty AndAlso oItem.Market.GetDepth().DisplayBestBid.Price > oItem.Theo Then
                            e.Style.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.BackColor
                            e.Style.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.FontColor

                        ElseIf oItem IsNot Nothing AndAlso oItem.IsTradeable AndAlso oItem.Theo IsNot Nothing AndAlso Not oItem.Market.GetDepth().DisplayBestOffer.IsEmpty AndAlso oItem.Market.GetDepth().DisplayBestOffer.Price < oItem.Theo Then
                            e.Style.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.BackColor
                            e.Style.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.FontColor

                        End If


                    End If

                End If
            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub

        ''' <summary>
        ''' Starts every color from the plain theme and heat-map settings, then swaps in the cached
        ''' selected-row variants when the row is selected, so the rules below paint with the right
        ''' set.
        ''' </summary>
        Private Sub DrawGridCellTheme(ByVal sender As Object, ByVal e As CustomDrawGridCellEventArgs)
            Try
                Dim oItem As StrategyItem = CType(Nothing, StrategyItem)

                Dim oHeatMapPriceOfferUnderBackColor As Color = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.BackColor
                Dim oHeatMapPriceOfferUnderFontColor As Color = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.FontColor

                Dim oHeatMapPriceBidOverBackColor As Color = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.BackColor
                Dim oHeatMapPriceBidOverFontColor As Color = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.FontColor

                Dim oLastTradeBuyerAggressorBackColor As Color = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeBuyerAggressor.BackColor
                Dim oLastTradeBuyerAggressorFontColor As Color = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeBuyerAggressor.FontColor

                Dim oLastTradeSellerAggressorBackColor As Color = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeSellerAggressor.BackColor
                Dim oLastTradeSellerAggressorFontColor As Color = Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeSellerAggressor.FontColor

                Dim oTradeSelectedBackcolor As Color = APIPlus.Theme.Instance.Styles.TradeDisplay.BackColor
                Dim oPriceSelectedBackcolor As Color = APIPlus.Theme.Instance.Styles.PriceDisplay.BackColor
                Dim oBidOfferEdgeSelectedBackcolor As Color = APIPlus.Theme.Instance.Styles.BidOfferEdgeDisplay.BackColor

                Dim oTradeBackcolor As Color = APIPlus.Theme.Instance.Styles.GridDisplay.BackColor
                Dim oTradeForecolor As Color = APIPlus.Theme.Instance.Styles.GridDisplay.FontColor


                If oItem IsNot Nothing Then

                    If e.Row.IsSelected Then

                        oHeatMapPriceOfferUnderBackColor = moHeatMapPriceOfferUnderSelectedBackColor
                        oHeatMapPriceOfferUnderFontColor = moHeatMapPriceOfferUnderSelectedFontColor

                        oHeatMapPriceBidOverBackColor = moHeatMapPriceBidOverSelectedBackColor
                        oHeatMapPriceBidOverFontColor = moHeatMapPriceBidOverSelectedFontColor

                        oLastTradeBuyerAggressorBackColor = moLastTradeBuyerAggressorSelectedBackColor
                        oLastTradeBuyerAggressorFontColor = moLastTradeBuyerAggressorSelectedFontColor

                        oLastTradeSellerAggressorBackColor = moLastTradeSellerAggressorSelectedBackColor
                        oLastTradeSellerAggressorFontColor = moLastTradeSellerAggressorSelectedFontColor

                        oTradeSelectedBackcolor = moTradeSelectedBackcolor
                        oPriceSelectedBackcolor = moPriceSelectedBackcolor
                        oBidOfferEdgeSelectedBackcolor = moBidOfferEdgeSelectedBackcolor

                        oTradeBackcolor = APIPlus.Theme.Instance.Styles.GridRowSelectedDisplay.BackColor
                        oTradeForecolor = APIPlus.Theme.Instance.Styles.GridRowSelectedDisplay.FontColor

                    End If

                    Dim dtMessage As DateTime


                    'dates
                    If oItem.DateTimeCreated.Date = HighResolutionDateTime.Now.Date AndAlso HighResolutionDateTime.Now.TimeOfDay.TotalMilliseconds - dtMessage.TimeOfDay.TotalMilliseconds < conHightlightMaxTime Then 'Highlight "newly entered" rows
                        e.Style.BackColor = Theme.Instance.Styles.ImportantDisplay.BackColor
                        e.Style.ForeColor = Theme.Instance.Styles.ImportantDisplay.FontColor
                        mblnRefreshRequired = True

                    Else 'set forecast colors for all cells
                        ' Sets base colors by column: theo in the trade or price display color
                        ' depending on tradeability, bid/offer/edge cells in the bid-offer-edge
                        ' color, and everything else in the grid colors.
                        Select Case e.Column.DataIndex
                            'STRATEGY

                            Case ColumnConfig.DataIndex.Theo

                                If oItem IsNot Nothing AndAlso oItem.IsTradeable Then

                                    e.Style.BackColor = oTradeSelectedBackcolor
                                    e.Style.ForeColor = APIPlus.Theme.Instance.Styles.SharedBidOfferDisplay.FontColor

                                Else

                                    e.Style.BackColor = oPriceSelectedBackcolor
                                    e.Style.ForeColor = APIPlus.Theme.Instance.Styles.SharedBidOfferDisplay.FontColor

                                End If


                            Case ColumnConfig.DataIndex.BidPrice, ColumnConfig.DataIndex.OfferPrice, ColumnConfig.DataIndex.OfferEdge, ColumnConfig.DataIndex.BidEdge, ColumnConfig.DataIndex.BidVolume, ColumnConfig.DataIndex.OfferVolume

                                e.Style.BackColor = oBidOfferEdgeSelectedBackcolor
                                e.Style.ForeColor = APIPlus.Theme.Instance.Styles.BidOfferEdgeDisplay.FontColor


                            Case Else

                                e.Style.BackColor = oTradeBackcolor
                                e.Style.ForeColor = oTradeForecolor

                        End Select


                    End If

                End If

                'highlight option theo - offer   (color is drastically different for option theo)
                If e.Column.DataIndex = ColumnConfig.DataIndex.OfferPrice OrElse e.Column.DataIndex = ColumnConfig.DataIndex.OfferVolume OrElse ColumnConfig.DataIndex.OfferEdge = e.Column.DataIndex Then
                    If oItem IsNot Nothing AndAlso oItem.IsTradeable AndAlso oItem.Theo IsNot Nothing AndAlso Not oItem.Market.GetDepth().DisplayBestOffer.IsEmpty AndAlso oItem.Market.GetDepth().DisplayBestOffer.Price < oItem.Theo Then

                        e.Style.BackColor = oHeatMapPriceOfferUnderBackColor
                        e.Style.ForeColor = oHeatMapPriceOfferUnderFontColor
                    End If

                ElseIf e.Column.DataIndex = ColumnConfig.DataIndex.BidPrice OrElse e.Column.DataIndex = ColumnConfig.DataIndex.BidVolume OrElse ColumnConfig.DataIndex.BidEdge = e.Column.DataIndex Then

                    If oItem IsNot Nothing AndAlso oItem.IsTradeable AndAlso oItem.Theo IsNot Nothing AndAlso Not oItem.Market.GetDepth().DisplayBestBid.IsEmpty AndAlso oItem.Market.GetDepth().DisplayBestBid.Price > oItem.Theo Then

                        e.Style.BackColor = oHeatMapPriceBidOverBackColor
                        e.Style.ForeColor = oHeatMapPriceBidOverFontColor
                    End If

                ElseIf e.Column.DataIndex = ColumnConfig.DataIndex.LastTradePrice OrElse e.Column.DataIndex = ColumnConfig.DataIndex.LastTradeVolume OrElse e.Column.DataIndex = ColumnConfig.DataIndex.TTV OrElse ColumnConfig.DataIndex.LastTradeTime = e.Column.DataIndex Then

                    If oItem IsNot Nothing AndAlso oItem.IsTradeable AndAlso Not oItem.Market.GetTrade().LastTrade.IsEmpty Then

                        Dim oTimeDifference As TimeSpan = HighResolutionDateTime.Now.Subtract(oItem.Market.GetTrade().Time)

                        If oTimeDifference.Duration().TotalMilliseconds <= (Settings.SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeConditionalFormattingDelayAmount * 1000.0R) Then
                            mblnRefreshRequired = True

                            If oItem.Market.GetTrade().AtBidOrOffer = BidOffer.Bid Then
                                e.Style.BackColor = oLastTradeBuyerAggressorBackColor
                                e.Style.ForeColor = oLastTradeBuyerAggressorFontColor

                            ElseIf oItem.Market.GetTrade().AtBidOrOffer = BidOffer.Offer Then
                                e.Style.BackColor = oLastTradeSellerAggressorBackColor
                                e.Style.ForeColor = oLastTradeSellerAggressorFontColor

                            End If
                        End If

                    End If
                ElseIf e.Column.DataIndex = ColumnConfig.DataIndex.NetEdge Then
                    ' Bid-over takes precedence over offer-under for the net edge cell, as in the
                    ' classic path.
                    If oItem IsNot Nothing AndAlso oItem.IsTradeable AndAlso oItem.Theo IsNot Nothing AndAlso Not oItem.Market.GetDepth().DisplayBestBid.IsEmpty AndAlso oItem.Market.GetDepth().DisplayBestBid.Price > oItem.Theo Then

                        e.Style.BackColor = oHeatMapPriceBidOverBackColor
                        e.Style.ForeColor = oHeatMapPriceBidOverFontColor

                    ElseIf oItem IsNot Nothing AndAlso oItem.IsTradeable AndAlso oItem.Theo IsNot Nothing AndAlso Not oItem.Market.GetDepth().DisplayBestOffer.IsEmpty AndAlso oItem.Market.GetDepth().DisplayBestOffer.Price < oItem.Theo Then

                        e.Style.BackColor = oHeatMapPriceOfferUnderBackColor
                        e.Style.ForeColor = oHeatMapPriceOfferUnderFontColor


                    End If
                End If


            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub

        ''' <summary>
        ''' Fills the dropdowns for a leg row's expiry and strike cells with that row's current
        ''' candidate markets. Rows that are not leg rows get no editor, so the summary, spacer and
        ''' Add Leg rows cannot be edited.
        ''' </summary>
        Private Sub pgStrategies_CustomGridCellEditor(ByVal sender As Object, ByVal e As CustomGridCellEditorEventArgs) Handles pgStrategies.CustomGridCellEditor
            If TypeOf e.Row(38) Is StrategyLegGridRow Then
                Dim oStrategyLegRow As StrategyLegGridRow = CType(e.Row(38), StrategyLegGridRow)
                Select Case e.Column.Name
                    Case ColumnConfig.DataIndex.Expiration.ToString
                        Dim editorCombo As ComboBoxEditor = TryCast(e.Editor, ComboBoxEditor)
                        If editorCombo IsNot Nothing Then
                            ' The list is cleared first because the same editor instance serves
                            ' every leg row, and the items have to match the row being edited.
                            editorCombo.Items.Clear()
                            oStrategyLegRow.GetMarketsByExpiration().ForEach(Sub(mkt As Market) editorCombo.Items.Add(mkt.Display.ExpiryDate))
                        End If

                    Case ColumnConfig.DataIndex.Strike.ToString
                        Dim editorCombo As ComboBoxEditor = TryCast(e.Editor, ComboBoxEditor)
                        If editorCombo IsNot Nothing Then
                            editorCombo.Items.Clear()
                            oStrategyLegRow.GetMarketsByStrike().ForEach(Sub(mkt As Market) editorCombo.Items.Add(Price.ToStrikeDisplay(mkt.GetUnderlyingOrSelf(), mkt.StrikePrice)))
                        End If

                End Select
            Else
                e.Editor = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Repaints only when drawing code has asked for it, and skips any work once the grid is
        ''' gone.
        ''' </summary>
        Private Sub moCheckTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles moCheckTimer.Tick
            If pgStrategies IsNot Nothing AndAlso Not pgStrategies.IsDisposed Then
                If mblnRefreshRequired = True Then
                    ' The flag is cleared before Refresh, so drawing during this refresh can set
                    ' it again and request another repaint on the next tick.
                    mblnRefreshRequired = False
                    pgStrategies.Refresh()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Applies sheet-format changes: clears any row filter, reapplies the precision-based
        ''' column formats and updates the tooltips.
        ''' </summary>
        Private Sub DisplayRefresh()
            Try

                pgStrategies.SetRowFilter(Nothing)
                UpdateColumnFormats()
                SetAllToolTips()

            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub


        ''' <summary>
        ''' Only delta, weighted delta, gamma and the three OE columns follow global precision
        ''' settings; every other column keeps the format given in CreateColumns.
        ''' </summary>
        Private Sub UpdateColumnFormats()
            Try

                For Each oColumn As GridColumn In pgStrategies.Columns
                    Select Case oColumn.DataIndex
                        Case ColumnConfig.DataIndex.Delta, ColumnConfig.DataIndex.WeightedDelta
                            oColumn.FormatString = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.DeltaPrecisionFullFormat
                        Case ColumnConfig.DataIndex.OEG, ColumnConfig.DataIndex.OEV, ColumnConfig.DataIndex.OET
                            oColumn.FormatString = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat
                        Case ColumnConfig.DataIndex.Gamma
                            oColumn.FormatString = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.GammaPrecisionFullFormat
                    End Select
                Next

            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub

        ''' <summary>
        ''' Clears every grid row inside BeginUpdate/EndUpdate; the Finally block commits and ends
        ''' the update even if clearing fails, so the grid does not stay frozen.
        ''' </summary>
        Private Sub RebuildGrid(ByVal strategyitems As IEnumerable(Of StrategyItem))
            Me.pgStrategies.BeginUpdate()
            Try
                Me.pgStrategies.ClearRows()
            Catch ex As Exception
                Tracing.ErrorTrace("frmStrategySolver2.RebuildGrid(), Error: {0}", ex)
            Finally
                Me.pgStrategies.CommitChanges()
                Me.pgStrategies.EndUpdate()
            End Try
        End Sub


        ''' <summary>
        ''' Returns the first selected row in grid order, or Nothing when no row is selected; with
        ''' SelectionMode.One there is at most one.
        ''' </summary>
        Private Function GetRowSelected() As GridRow
            Dim row As GridRow

            'get the selected row
            For Each row In Me.pgStrategies.Rows
                If row.IsSelected Then
                    GetRowSelected = row
                    Exit Function
                End If
            Next row

            GetRowSelected = Nothing
        End Function


        ''' <summary>
        ''' The global ShowTooltips setting switches the form's tooltip component on or off, and the
        ''' toolbar buttons' tooltip text is set again to match.
        ''' </summary>
        Private Sub SetAllToolTips()
            Try

                ttTips.Active = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips

                tsStrategies.ShowItemToolTips = False
                SetToolTipTextStrategies()

            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub


        ''' <summary>
        ''' Each toolbar button shows its own tooltip only when the global setting allows it; the
        ''' text is localized through the resource manager.
        ''' </summary>
        Private Sub SetToolTipTextStrategies()
            Try

                Me.btnProperties.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
                Me.btnProperties.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Properties: Press to configure.")

                Me.wsbNew.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
                Me.wsbNew.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Create New Windows.")

                Me.btnClearAll.AutoToolTip = Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
                Me.btnClearAll.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Clear all strategies from the selected tab.")


            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub

        ''' <summary>
        ''' Switches the grid layout with layout, update and sort all suspended; the Finally block
        ''' resumes them in reverse order even if switching fails.
        ''' </summary>
        Private Sub SetView(ByVal sLayoutName As String)
            Me.SuspendLayout()
            Me.pgStrategies.BeginUpdate()
            Me.pgStrategies.BeginSort()
            Try
                ' A shared-layout display config overrides the requested name, so every view goes
                ' to "Shared" while that flag is on.
                If moDisplayConfig IsNot Nothing AndAlso moDisplayConfig.SharedLayout Then
                    Me.pgStrategies.SetGridLayout("Shared")
                Else
                    Me.pgStrategies.SetGridLayout(sLayoutName)
                End If

                ' Points the column config at the new layout's columns, so the properties popup
                ' edits the columns that are actually shown.
                moColumnConfig.SetLayoutColumns(Me.pgStrategies.SelectedGridLayout.Columns)

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            Finally
                Me.pgStrategies.EndSort()
                Me.pgStrategies.EndUpdate()
                Me.ResumeLayout()
            End Try
        End Sub

        ''' <summary>
        ''' Hands the summary row the legs of every row that has a built leg, in list order; rows
        ''' whose leg is still Nothing are left out until they are built.
        ''' </summary>
        Private Sub UpdateStrategyItem()
            Try

                moStrategyItemGridRow.UpdateStrategyItem(moStrategyLegGridRows.Where(Function(row) row.Leg IsNot Nothing).Select(Function(row) row.Leg).ToList)

            Catch ex As Exception

                TraceException(TraceLevel.Error, ex, "", "")

            End Try
        End Sub

        ''' <summary>
        ''' Only leg rows can be removed. The row leaves the list before it is disposed and removed
        ''' from the grid, so the recomputed strategy and later row-update loops no longer see it.
        ''' </summary>
        Private Sub RemoveStrategyLegGridRow(oRow As GridRow)
            If TypeOf oRow(38) Is StrategyLegGridRow Then
                moStrategyLegGridRows.Remove(CType(oRow(38), StrategyLegGridRow))
                CType(oRow(38), StrategyLegGridRow).Dispose()
                pgStrategies.RemoveRow(oRow, False)
                UpdateStrategyItem()
            End If
        End Sub

        ''' <summary>
        ''' One configuration context shared by every instance of this window; ConfigContext returns
        ''' it and GetConfigurationParameters builds on it.
        ''' </summary>
        Private Shared ReadOnly CContext As DALLEDEX.T4Grid.Configuration.ConfigContext

        ''' <summary>
        ''' Sets up the shared context once: text is localized through this form's resources, a
        ''' numeric editor is registered, and a formatter is added for nullable prices.
        ''' </summary>
        Shared Sub New()

            CContext = New DALLEDEX.T4Grid.Configuration.ConfigContext
            CContext.Localize = Function(s) ResourceManager.GetResourceString(GetType(frmOptionStrategySolver2), s)

            ' Values keyed "T4.APIPlus.Ticks" are edited with a number picker limited to -999
            ' through 999, with no dropdown and left-aligned text.
            CContext.RegisterEditor("T4.APIPlus.Ticks", Function() As IGridEditor
                                                            Return New NumPicker2 With {.Minimum = -999, .Maximum = 999, .EnableDropDown = False, .TextAlign = HorizontalAlignment.Left}
                                                        End Function)

            ' A nullable price is shown through its own ToString when it has a value, and as an
            ' empty string when it is Nothing.
            CContext.RegisterTypeFormatter(GetType(Price?), Function(oVal) If(oVal IsNot Nothing, CType(oVal, Price?).ToString(), String.Empty))

        End Sub

        ''' <summary>
        ''' Exposes the window's custom name as a configuration parameter with an empty default;
        ''' reading and writing go straight through to the base class.
        ''' </summary>
        <PropertyConfig("Name", "Custom name for the window."), ComponentModel.DefaultValue("")>
        Public Overrides Property CustomText As String
            Get
                Return MyBase.CustomText
            End Get
            Set(value As String)
                MyBase.CustomText = value
            End Set
        End Property

        #Region "IConfigHost Members"
        ''' <summary>
        ''' Builds the parameter list from this form, using the shared context; if adding the
        ''' component fails, the error is traced and the builder is still returned.
        ''' </summary>
        Public Function GetConfigurationParameters() As System.Collections.Generic.IEnumerable(Of DALLEDEX.T4Grid.Configuration.ConfigParameter) Implements DALLEDEX.T4Grid.Configuration.IConfigHost.GetConfigurationParameters
            Dim oBuilder As New DALLEDEX.T4Grid.Configuration.ConfigBuilder(Me, CContext)
            Try
                oBuilder.AddComponent(Me)
            Catch ex As Exception
                Tracing.ErrorTrace("frmOptionStrategySolver2.GetConfigurationParameters(), Error: {0}", ex)
            End Try
            Return oBuilder
        End Function

        ''' <summary>
        ''' After any configuration edit, sheet formats and tooltips are refreshed.
        ''' </summary>
        Public Sub PostConfig(e As DALLEDEX.T4Grid.Configuration.PostConfigArgs) Implements DALLEDEX.T4Grid.Configuration.IConfigHost.PostConfig
            Me.DisplayRefresh()
        End Sub

        ''' <summary>
        ''' Raises ConfigurationChanged with empty arguments, so listeners know that something
        ''' changed but not what.
        ''' </summary>
        Public Sub RaiseConfigChanged() Implements DALLEDEX.T4Grid.Configuration.IConfigHost.RaiseConfigChanged
            RaiseEvent ConfigurationChanged(Me, DALLEDEX.T4Grid.Configuration.ConfigChangedEventArgs.Empty)
        End Sub

        Public Event ConfigurationChanged As _
        System.EventHandler(Of DALLEDEX.T4Grid.Configuration.ConfigChangedEventArgs) _
        Implements DALLEDEX.T4Grid.Configuration.IConfigHost.ConfigurationChanged


        ''' <summary>
        ''' Returns the shared context built in the shared constructor, so every instance reports
        ''' the same one.
        ''' </summary>
        Public ReadOnly Property ConfigContext As DALLEDEX.T4Grid.Configuration.ConfigContext Implements DALLEDEX.T4Grid.Configuration.IConfigHost.ConfigContext
            Get
                Return CContext
            End Get
        End Property

        #End Region

    End Class


End Namespace
