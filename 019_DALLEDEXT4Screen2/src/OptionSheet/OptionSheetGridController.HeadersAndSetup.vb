' Builds and maintains the column headers, styling and sizing of an option-sheet grid, and tears
' down its timers, event subscriptions and market data on disposal. The constructor needs a
' non-null grid, wires up drag sorting and grid initialization, and subscribes to the settings and
' theme change events, which Dispose later unsubscribes. DisplayRefresh is the main entry: it
' moves itself onto the grid's UI thread, refreshes the border colors, filters and sorts, rebuilds
' headers, and then decides between a full centered best fit and a header-only fit. The flags
' mbIsDisposed, mbIsBuilt and meHeaderType, shared across these methods, decide which of those
' steps run.
Option Strict On
Option Explicit On
Option Infer On

Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Matrix
Imports DALLEDEX.T4Screen2.OptionSheet.Config

Namespace OptionSheet

Partial Friend Class OptionSheetGridController
    Implements IDisposable

    ''' <summary>
    ''' Each header field holds three resource-looked-up labels, ordered from the most abbreviated
    ''' to the fullest wording of the same column. The same initializer pattern is used for every
    ''' column header below.
    ''' </summary>
    Private hInventoryCP As String() = {ResourceManager.GetResourceString(Me.GetType(), "Inv"), ResourceManager.GetResourceString(Me.GetType(), "Inventory"), ResourceManager.GetResourceString(Me.GetType(), "Inventory")}
    Private hInventoryNet As String() = {ResourceManager.GetResourceString(Me.GetType(), "NInv"), ResourceManager.GetResourceString(Me.GetType(), "Net Inventory"), ResourceManager.GetResourceString(Me.GetType(), "Net Inventory")}
    Private hVol As String() = {ResourceManager.GetResourceString(Me.GetType(), "TVol"), ResourceManager.GetResourceString(Me.GetType(), "Theo Volatility"), ResourceManager.GetResourceString(Me.GetType(), "Theoretical Volatility")}
    Private hVega As String() = {ResourceManager.GetResourceString(Me.GetType(), "V"), ResourceManager.GetResourceString(Me.GetType(), "Vega"), ResourceManager.GetResourceString(Me.GetType(), "Vega")}
    Private hVegaCash As String() = {ResourceManager.GetResourceString(Me.GetType(), "V$"), ResourceManager.GetResourceString(Me.GetType(), "Vega $"), ResourceManager.GetResourceString(Me.GetType(), "Vega Dollars")}
    Private hOEV As String() = {ResourceManager.GetResourceString(Me.GetType(), "OEV"), ResourceManager.GetResourceString(Me.GetType(), "OEV"), ResourceManager.GetResourceString(Me.GetType(), "OEV")}
    Private hGamma As String() = {ResourceManager.GetResourceString(Me.GetType(), "G"), ResourceManager.GetResourceString(Me.GetType(), "Gamma"), ResourceManager.GetResourceString(Me.GetType(), "Gamma")}
    Private hOEG As String() = {ResourceManager.GetResourceString(Me.GetType(), "OEG"), ResourceManager.GetResourceString(Me.GetType(), "OEG"), ResourceManager.GetResourceString(Me.GetType(), "OEG")}
    Private hTheta As String() = {ResourceManager.GetResourceString(Me.GetType(), "Th"), ResourceManager.GetResourceString(Me.GetType(), "Theta"), ResourceManager.GetResourceString(Me.GetType(), "Theta")}
    Private hThetaCash As String() = {ResourceManager.GetResourceString(Me.GetType(), "Th$"), ResourceManager.GetResourceString(Me.GetType(), "Theta $"), ResourceManager.GetResourceString(Me.GetType(), "Theta Dollars")}
    Private hOET As String() = {ResourceManager.GetResourceString(Me.GetType(), "OET"), ResourceManager.GetResourceString(Me.GetType(), "OET"), ResourceManager.GetResourceString(Me.GetType(), "OET")}
    Private hSlopePremium As String() = {ResourceManager.GetResourceString(Me.GetType(), "SP"), ResourceManager.GetResourceString(Me.GetType(), "SlpPrem"), ResourceManager.GetResourceString(Me.GetType(), "Slope Premium")}
    Private hStrikeDistPerc As String() = {ResourceManager.GetResourceString(Me.GetType(), "KDist%"), ResourceManager.GetResourceString(Me.GetType(), "Strike Dist %"), ResourceManager.GetResourceString(Me.GetType(), "Strike Distance %")}
    Private hStrikeStDevDTE As String() = {ResourceManager.GetResourceString(Me.GetType(), "K StDevDTE"), ResourceManager.GetResourceString(Me.GetType(), "K StDev DTE"), ResourceManager.GetResourceString(Me.GetType(), "Strike StDev DTE")}
    Private hStrikeStDev As String() = {ResourceManager.GetResourceString(Me.GetType(), "K StDev"), ResourceManager.GetResourceString(Me.GetType(), "K StDev"), ResourceManager.GetResourceString(Me.GetType(), "Strike StDev")}
    Private hStrikeRent As String() = {ResourceManager.GetResourceString(Me.GetType(), "K Rent"), ResourceManager.GetResourceString(Me.GetType(), "K Rent"), ResourceManager.GetResourceString(Me.GetType(), "Strike Rent")}
    Private hStrike As String() = {ResourceManager.GetResourceString(Me.GetType(), "K"), ResourceManager.GetResourceString(Me.GetType(), "Strike"), ResourceManager.GetResourceString(Me.GetType(), "Strike")}
    Private hStrikeTwo As String() = {ResourceManager.GetResourceString(Me.GetType(), "K2"), ResourceManager.GetResourceString(Me.GetType(), "Strike2"), ResourceManager.GetResourceString(Me.GetType(), "Strike 2")}
    Private hTheo As String() = {ResourceManager.GetResourceString(Me.GetType(), "T"), ResourceManager.GetResourceString(Me.GetType(), "Theo"), ResourceManager.GetResourceString(Me.GetType(), "Theoretical Price")}
    Private hDelta As String() = {ResourceManager.GetResourceString(Me.GetType(), "D"), ResourceManager.GetResourceString(Me.GetType(), "Delta"), ResourceManager.GetResourceString(Me.GetType(), "Theoretical Delta")}
    Private hSeparatorOne As String() = {ResourceManager.GetResourceString(Me.GetType(), "sep"), ResourceManager.GetResourceString(Me.GetType(), "seperate"), ResourceManager.GetResourceString(Me.GetType(), "separator 1")}
    Private hBidPrice As String() = {ResourceManager.GetResourceString(Me.GetType(), "B"), ResourceManager.GetResourceString(Me.GetType(), "Bid"), ResourceManager.GetResourceString(Me.GetType(), "Bid Price")}
    Private hBidVol As String() = {ResourceManager.GetResourceString(Me.GetType(), "BVol"), ResourceManager.GetResourceString(Me.GetType(), "Bid Vol"), ResourceManager.GetResourceString(Me.GetType(), "Bid Volatility")}
    ''' <summary>
    ''' hBidSize and hOfferSize share their first two keys, as do hBidEdge and hOfferEdge; only the
    ''' third, fullest label tells bid and offer apart.
    ''' </summary>
    Private hBidSize As String() = {ResourceManager.GetResourceString(Me.GetType(), "S"), ResourceManager.GetResourceString(Me.GetType(), "Size"), ResourceManager.GetResourceString(Me.GetType(), "Bid Size")}
    Private hBidEdge As String() = {ResourceManager.GetResourceString(Me.GetType(), "E"), ResourceManager.GetResourceString(Me.GetType(), "Edge"), ResourceManager.GetResourceString(Me.GetType(), "Bid Edge")}
    Private hOfferPrice As String() = {ResourceManager.GetResourceString(Me.GetType(), "O"), ResourceManager.GetResourceString(Me.GetType(), "Offer"), ResourceManager.GetResourceString(Me.GetType(), "Offer Price")}
    Private hOfferVol As String() = {ResourceManager.GetResourceString(Me.GetType(), "OVol"), ResourceManager.GetResourceString(Me.GetType(), "Offer Vol"), ResourceManager.GetResourceString(Me.GetType(), "Offer Volatility")}
    Private hOfferEdge As String() = {ResourceManager.GetResourceString(Me.GetType(), "E"), ResourceManager.GetResourceString(Me.GetType(), "Edge"), ResourceManager.GetResourceString(Me.GetType(), "Offer Edge")}
    Private hOfferSize As String() = {ResourceManager.GetResourceString(Me.GetType(), "S"), ResourceManager.GetResourceString(Me.GetType(), "Size"), ResourceManager.GetResourceString(Me.GetType(), "Offer Size")}
    Private hStraddle As String() = {ResourceManager.GetResourceString(Me.GetType(), "Strd"), ResourceManager.GetResourceString(Me.GetType(), "Stradd"), ResourceManager.GetResourceString(Me.GetType(), "Straddle Price")}
    Private hLastTradePrice As String() = {ResourceManager.GetResourceString(Me.GetType(), "LT"), ResourceManager.GetResourceString(Me.GetType(), "L Trade"), ResourceManager.GetResourceString(Me.GetType(), "Last Trade")}
    Private hLastTradeVolume As String() = {ResourceManager.GetResourceString(Me.GetType(), "LV"), ResourceManager.GetResourceString(Me.GetType(), "L Volu"), ResourceManager.GetResourceString(Me.GetType(), "Last Volume")}
    Private hTheoAtFutSettle As String() = {ResourceManager.GetResourceString(Me.GetType(), "TaFS"), ResourceManager.GetResourceString(Me.GetType(), "Theo at Set"), ResourceManager.GetResourceString(Me.GetType(), "Theo Price At Future Settle")}
    Private hTheoVolAtFutSettle As String() = {ResourceManager.GetResourceString(Me.GetType(), "TVaFS"), ResourceManager.GetResourceString(Me.GetType(), "Theo Vol at Fut Set"), ResourceManager.GetResourceString(Me.GetType(), "Theo Volatility At Future Settle")}
    Private hSettlementVolatility As String() = {ResourceManager.GetResourceString(Me.GetType(), "MSV"), ResourceManager.GetResourceString(Me.GetType(), "Mkt Sett Vol"), ResourceManager.GetResourceString(Me.GetType(), "Market's Settlement Volatility")}
    Private hSettleVolLessTheoVolAtFutSettle As String() = {ResourceManager.GetResourceString(Me.GetType(), "MSV-TVaFS"), ResourceManager.GetResourceString(Me.GetType(), "Mkt Sett Vol-Theo Vol At Fut Sett"), ResourceManager.GetResourceString(Me.GetType(), "Mkt Settle Vol- Theo Vol At Fut Settle")}
    Private hSettleLessTheoAtFutSettleOverTheoAtFutSettle As String() = {ResourceManager.GetResourceString(Me.GetType(), "S-TaFS (O)"), ResourceManager.GetResourceString(Me.GetType(), "Settle-TaFS (Over)"), ResourceManager.GetResourceString(Me.GetType(), "Settle - Theo At Future Settle (Over)")}
    Private hSettleLessTheoAtFutSettleUnderTheoAtFutSettle As String() = {ResourceManager.GetResourceString(Me.GetType(), "S-TaFS (U)"), ResourceManager.GetResourceString(Me.GetType(), "Settle- TaFS (Under)"), ResourceManager.GetResourceString(Me.GetType(), "Settle - Theo At Future Settle (Under)")}
    Private hSlopeDiffSettleVolLessVolAtFutSettle As String() = {ResourceManager.GetResourceString(Me.GetType(), "Slp SV-VS"), ResourceManager.GetResourceString(Me.GetType(), "Slp Chg Sett Vol- Vol At Sett"), ResourceManager.GetResourceString(Me.GetType(), "Slope Change: Settle Vol-Vol At Future Settle")}
    Private hSlopeDiffEMVolLessVol As String() = {ResourceManager.GetResourceString(Me.GetType(), "Slp EMV-Vol"), ResourceManager.GetResourceString(Me.GetType(), "Slope EM Vol-Vol"), ResourceManager.GetResourceString(Me.GetType(), "Slope Change: Elec Market Vol-Vol")}
    Private hSettleVolLessVol As String() = {ResourceManager.GetResourceString(Me.GetType(), "MSV-TVol"), ResourceManager.GetResourceString(Me.GetType(), "Mkt Sett Vol-Theo Vol"), ResourceManager.GetResourceString(Me.GetType(), "Markets Settle Vol-Theo Vol")}
    Private hEMVolLessVol As String() = {ResourceManager.GetResourceString(Me.GetType(), "MV-TVol"), ResourceManager.GetResourceString(Me.GetType(), "Mkt Vol-Theo Vol"), ResourceManager.GetResourceString(Me.GetType(), "Market Vol- Theo Vol")}
    Private hSettlement As String() = {ResourceManager.GetResourceString(Me.GetType(), "S"), ResourceManager.GetResourceString(Me.GetType(), "Sett"), ResourceManager.GetResourceString(Me.GetType(), "Settlement")}
    Private hNetChange As String() = {ResourceManager.GetResourceString(Me.GetType(), "NC"), ResourceManager.GetResourceString(Me.GetType(), "Net Chg"), ResourceManager.GetResourceString(Me.GetType(), "Net Change")}
    Private hTTV As String() = {ResourceManager.GetResourceString(Me.GetType(), "TTV"), ResourceManager.GetResourceString(Me.GetType(), "Tot Traded"), ResourceManager.GetResourceString(Me.GetType(), "Total Traded Volume")}
    Private hOI As String() = {ResourceManager.GetResourceString(Me.GetType(), "OI"), ResourceManager.GetResourceString(Me.GetType(), "Open Int"), ResourceManager.GetResourceString(Me.GetType(), "Open Interest")}
    Private hOINC As String() = {ResourceManager.GetResourceString(Me.GetType(), "OI NC"), ResourceManager.GetResourceString(Me.GetType(), "OI Net Chg"), ResourceManager.GetResourceString(Me.GetType(), "Open Interest Net Change")}
    Private hWorkingOrders As String() = {ResourceManager.GetResourceString(Me.GetType(), "WO"), ResourceManager.GetResourceString(Me.GetType(), "Orders"), ResourceManager.GetResourceString(Me.GetType(), "Working Orders")}
    Private hSettleLessTheoOverTheo As String() = {ResourceManager.GetResourceString(Me.GetType(), "S-T (O)"), ResourceManager.GetResourceString(Me.GetType(), "Settle-Theo (Over)"), ResourceManager.GetResourceString(Me.GetType(), "Settle - Theo (Over Theo)")}
    Private hSettleLessTheoUnderTheo As String() = {ResourceManager.GetResourceString(Me.GetType(), "S-T (U)"), ResourceManager.GetResourceString(Me.GetType(), "Settle-Theo (Under)"), ResourceManager.GetResourceString(Me.GetType(), "Settle - Theo (Under Theo)")}
    Private hLastPriceOverTheo As String() = {ResourceManager.GetResourceString(Me.GetType(), "LT(O)"), ResourceManager.GetResourceString(Me.GetType(), "LT (Over)"), ResourceManager.GetResourceString(Me.GetType(), "Last Trade (Over Theo)")}
    Private hLastPriceUnderTheo As String() = {ResourceManager.GetResourceString(Me.GetType(), "LT(U)"), ResourceManager.GetResourceString(Me.GetType(), "LT (Under)"), ResourceManager.GetResourceString(Me.GetType(), "Last Trade (Under Theo)")}
    Private hLastDiffOverTheo As String() = {ResourceManager.GetResourceString(Me.GetType(), "LTD(O)"), ResourceManager.GetResourceString(Me.GetType(), "LT Diff (Over)"), ResourceManager.GetResourceString(Me.GetType(), "Last Trade Diff (Over Theo)")}
    Private hLastDiffUnderTheo As String() = {ResourceManager.GetResourceString(Me.GetType(), "LTD(U)"), ResourceManager.GetResourceString(Me.GetType(), "LT Diff (Under)"), ResourceManager.GetResourceString(Me.GetType(), "Last Trade Diff (Under Theo)")}
    Private mblnContractWindowEntry As Boolean = False
    ''' <summary>
    ''' Both check times start at Date.MinValue until a real time is stored in them.
    ''' </summary>
    Private mdtLastSubscriptionCheckTime As Date = Date.MinValue
    Private mdtLastGridCheckTime As Date = Date.MinValue

#Region "Dispose"
    ''' <summary>
    ''' Set at the start of Dispose, before any cleanup, so a repeated or re-entrant Dispose returns
    ''' at once; BestFit and DisplayRefresh also check it and do nothing once disposal has begun.
    ''' </summary>
    Private mbIsDisposed As Boolean = False

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second call exits here, so the handlers are never removed twice and the markets are
        ' never queued for disposal twice.
        If mbIsDisposed Then Exit Sub

        mbIsDisposed = True
        Try
            ' Runs while the calculation timer still exists; the timer is disposed only after this
            ' call returns.
            Me.UpdateCellCalculation()
            If Not moCalculationTimer Is Nothing Then
                moCalculationTimer.Dispose()
            End If

            ' The grid is cleared before the dynamic data handler is released.
            Me.ClearGrid()

            If Not moDynamicDataHandler Is Nothing Then
                ' The three handlers are detached before the data handler is disposed, so no
                ' Changed, depth or settlement event reaches this controller during or after that
                ' disposal.
                RemoveHandler moDynamicDataHandler.Changed, AddressOf moDynamicDataHandler_Changed
                RemoveHandler moDynamicDataHandler.UnderlyingMarketDepthUpdate, AddressOf moDynamicDataHandler_UnderlyingMarketDepthUpdate
                RemoveHandler moDynamicDataHandler.UnderlyingMarketSettlement, AddressOf moDynamicDataHandler_UnderlyingMarketSettlement
                moDynamicDataHandler.Dispose()
                moDynamicDataHandler = Nothing
            End If

            If Not moCheckTimer Is Nothing Then
                ' The Windows Forms timer is stopped before it is disposed, so no further Tick is
                ' queued, and the field is then set to Nothing.
                moCheckTimer.Stop()
                moCheckTimer.Dispose()
                moCheckTimer = Nothing
            End If

            If Not moContractExpiry Is Nothing Then
                ' Only the contract event handlers are detached here; the moContractExpiry
                ' reference itself is kept.
                RemoveHandler moContractExpiry.Contract.ContractSeriesUpdate, AddressOf ContractSeriesUpdateHandler
                RemoveHandler moContractExpiry.Contract.ContractSeriesChanged, AddressOf ContractSeriesChanged
            End If

            ' HasInstance is tested first so that shutdown never touches a settings host or theme
            ' that does not exist, while the constructor uses Instance directly.
            If Settings.SharedSettingsHost.HasInstance Then
                RemoveHandler Settings.SharedSettingsHost.Instance.SettingsChanged, AddressOf SharedSettingsHost_SettingsChanged
            End If
            If APIPlus.Theme.HasInstance Then
                RemoveHandler APIPlus.Theme.Instance.ThemeChanged, AddressOf OnThemeChanged
            End If
        Catch ex As Exception
            ' An exception in any step is traced and the remaining steps inside the Try are
            ' skipped; the two lines after End Try still run in every case.
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

        moGrid = Nothing
        ' The markets object is passed to the global core for delayed disposal rather than being
        ' disposed here; the Contract property reads through this same reference.
        modMain.GlobalCore.DelayedDispose(moMarkets)
    End Sub

#End Region 'Dispose


#Region "Config, Events, Initialization, etc"

#Region "sheet configuration"
    ''' <summary>
    ''' Created at construction, so it is not Nothing unless something assigns Nothing to it; the
    ''' Layout property relies on that check.
    ''' </summary>
    Private moConfig As New Config.SheetConfig

#End Region 'sheet configuration

    Private mstrSheetName As String = ""
    Private miGrowOnlyCharCount As Integer = 0
    Private mstrLastBestFitTemplate As String = ""
    ''' <summary>
    ''' This field initializer reads Settings.SharedSettingsHost.Instance, so the shared settings
    ''' host must already exist when the controller is constructed; the initializer runs before the
    ''' constructor body.
    ''' </summary>
    Private moCalculationTimer As New CalculationTimer(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.SheetCalculationTimer)
    ''' <summary>
    ''' Stays Undefined until BestFit copies the header description type from the settings;
    ''' DisplayRefresh skips the header-only fit while it is Undefined.
    ''' </summary>
    Private meHeaderType As modOptions.SheetHeadersDescriptionType = modOptions.SheetHeadersDescriptionType.Undefined
    ''' <summary>
    ''' While this is False, DisplayRefresh still filters, sorts and sets headers but performs no
    ''' fitting at all.
    ''' </summary>
    Private mbIsBuilt As Boolean = False
    Private mbFitAndCenterSheet As Boolean = False
    ''' <summary>
    ''' The three border styles start with fixed colors. OnThemeChanged and DisplayRefresh then
    ''' change their Color in place, so any grid style holding these same objects picks up the new
    ''' color.
    ''' </summary>
    Private moLightBorderStyle As New BorderStyle(1, System.Drawing.Color.DarkGray)
    Private moDarkBorderStyle As New BorderStyle(1, System.Drawing.Color.Black)
    Private moAccentBorderStyle As New BorderStyle(1, System.Drawing.Color.Orange)

    ''' <summary>
    ''' The grid is mandatory: a Nothing grid throws before any field is touched. moGrid is assigned
    ''' before the drag-sort controller and InitializeGrid are set up, so both can use it.
    ''' </summary>
    Public Sub New(ByVal poGrid As T4Grid.T4Grid)
        If poGrid Is Nothing Then
            Throw New Exception("OptionSheetGridController::New grid cannot be nothing")
        End If

        moGrid = poGrid
        moDragSortGridController = New T4Grid.Controllers.DragSort.DragSortController(moGrid)
        Me.InitializeGrid()

        ' The check timer gets a 100 ms interval but is not started here.
        moCheckTimer = New System.Windows.Forms.Timer()
        moCheckTimer.Interval = 100

        ' Uses Instance directly, so both the settings host and the theme must exist when the
        ' controller is created; Dispose removes these same handlers.
        AddHandler Settings.SharedSettingsHost.Instance.SettingsChanged, AddressOf SharedSettingsHost_SettingsChanged
        AddHandler APIPlus.Theme.Instance.ThemeChanged, AddressOf OnThemeChanged
    End Sub

    ''' <summary>
    ''' Takes the three border colors from the current sheet format settings and reapplies the grid
    ''' styles, so a theme change updates border colors without a full refresh.
    ''' </summary>
    Private Sub OnThemeChanged(ByVal sendsender As System.Object,
                               ByVal e As System.EventArgs)
        moLightBorderStyle.Color = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.LightBorderColor
        moDarkBorderStyle.Color = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.DarkBorderColor
        moAccentBorderStyle.Color = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.AccentBorderColor
        Me.UpdateGridStyles()
    End Sub

#Region "T4 properties"

    Public ReadOnly Property Grid As T4Grid.T4Grid
        Get
            Return moGrid
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no markets object is set; otherwise returns the contract of that
    ''' markets object.
    ''' </summary>
    Public ReadOnly Property Contract As APIPlus.Contract
        Get
            If moMarkets Is Nothing Then
                Return Nothing
            End If
            Return moMarkets.Contract
        End Get
    End Property

    Public ReadOnly Property ContractExpiry As APIPlus.ContractExpiry
        Get
            Return moContractExpiry
        End Get
    End Property

    Public ReadOnly Property DynamicDataHandler As DynamicDataHandler
        Get
            Return moDynamicDataHandler
        End Get
    End Property
    ''' <summary>
    ''' Returns meLayout whenever the config object exists and Undefined otherwise. BestFitHeaders
    ''' switches on moConfig.Layout instead, so the two values can differ if they are set
    ''' independently.
    ''' </summary>
    Public ReadOnly Property Layout As OptionSheetLayoutType
        Get
            If Not moConfig Is Nothing Then
                Return meLayout
            End If
            Return OptionSheetLayoutType.Undefined
        End Get
    End Property

#End Region 'Base T4 properties

#End Region 'Config, Events, Initialization, etc


#Region "methods"
    Friend ReadOnly Property Config As SheetConfig
        Get
            Return moConfig
        End Get
    End Property

#Region "scrolling"
    ''' <summary>
    ''' Full resize pass. It records the header description type, refreshes value templates and
    ''' styles, sets every row to one zoomed height, fits columns and rows without headers, and then
    ''' sizes the headers. BeginUpdate and EndUpdate sit in an outer Try/Finally, so drawing resumes
    ''' even when the inner catch has traced an error.
    ''' </summary>
    Private Sub BestFit()
        If mbIsDisposed Then Exit Sub
        Me.Grid.BeginUpdate()
        Try
            Try
                ' Once this copy is no longer Undefined, DisplayRefresh can run a header-only fit.
                Me.meHeaderType = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.Header.Descriptions
                Me.UpdateColumnsValueTemplate()
                UpdateGridStyles()

                ' set uniform row heights bigger for resing
                Dim lngHeight As Integer = CInt(
                        Me.Grid.DefaultRowHeight * (Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom))
                ' CInt rounds to the nearest integer. For example, a default row height of 20 with
                ' zoom 1.25 gives 25 for every row, and zoom 1.1 gives 22.
                For Each row As GridRow In Me.Grid.Rows
                    row.Height = lngHeight
                Next

                ' Headers are left out here because BestFitHeaders sizes them separately, in a
                ' layout-specific way.
                Me.moGrid.BestFit(BestFitType.ColumnRowExcludeHeaders)

                BestFitHeaders()

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        Finally
            Me.Grid.EndUpdate()
        End Try
    End Sub
    ''' <summary>
    ''' In the vertical layout, the header height becomes the tallest preferred height among the
    ''' first-row text cells of the visible columns. For example, cells of 18, 24 and 20 give 24. In
    ''' the horizontal layout, only the column at index 2 is refitted. Any other layout does
    ''' nothing. Nothing is done when the grid has no rows.
    ''' </summary>
    Private Sub BestFitHeaders()
        Try
            Select Case moConfig.Layout
                Case OptionSheetLayoutType.Vertical
                    Dim lngHeight As Integer = 0

                    ' BestFit each column header
                    If moGrid.Rows.Count > 0 Then
                        ' BestFit Will use the first row of data (first cell)
                        Dim row As GridRow = moGrid.Rows.Item(0)

                        ' The Graphics object comes from the grid, so preferred sizes are measured
                        ' with the grid's own device context; Using disposes it after the loop.
                        Using g As System.Drawing.Graphics =
                            moGrid.CreateGraphics()

                            For Each column As GridColumn In moGrid.Columns
                                If column.Visible Then
                                    ' TryCast skips any first-row cell that is not a
                                    ' CellBSCPTextItem, so other cell types and hidden columns
                                    ' never affect the height.
                                    Dim item As CellItems.CellBSCPTextItem = TryCast(row.RowData(column.DataIndex), CellItems.CellBSCPTextItem)
                                    If Not item Is Nothing Then
                                        lngHeight = Math.Max(lngHeight, item.PreferedSize(g, moGrid.DefaultGridStyles.Grid).Height)
                                    End If
                                End If
                            Next
                        End Using

                        ' If no visible column has a matching text item, lngHeight stays 0 and the
                        ' header height is set to 0.
                        moGrid.ColumnHeaderHeight = lngHeight
                    End If

                Case OptionSheetLayoutType.Horizontal
                    If moGrid.Rows.Count > 0 Then
                        ' Index 2 is fixed, so the horizontal layout needs at least three columns
                        ' here.
                        moGrid.Columns(2).BestFitWidth()
                    End If
            End Select
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region ' Scrolling

    ''' <summary>
    ''' Entry point for refreshing the sheet from any thread. A call from another thread is
    ''' re-posted to the grid through GUIInvoke with the same bestfit argument and returns. On the
    ''' UI thread it runs the steps below and raises DisplayRefreshed in Finally, even after an
    ''' error, but not when the controller is disposed.
    ''' </summary>
    Public Sub DisplayRefresh(Optional ByVal bestfit As Boolean = False)

        If mbIsDisposed Then Exit Sub

        If Me.Grid.InvokeRequired Then
            modGlobal.GUIInvoke(Me.Grid, New DisplayRefreshDelegate(AddressOf DisplayRefresh), New Object() {bestfit}, True)
            Exit Sub
        End If
        Me.Grid.BeginUpdate()
        Try
            Dim bBestFit As Boolean = bestfit

            ' Border colors are taken from the settings on every refresh, so the borders follow
            ' the current settings even if no theme event was received.
            Me.moLightBorderStyle.Color = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.LightBorderColor
            Me.moDarkBorderStyle.Color = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.DarkBorderColor
            Me.moAccentBorderStyle.Color = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.AccentBorderColor
            ' Set Filter and Sort data before headers
            Me.FilterAndSortView()

            ' SetGridHeaders returning True means the headers changed, which forces a best fit no
            ' matter what the caller asked for.
            If Me.SetGridHeaders Then
                If Me.meLayout = OptionSheetLayoutType.Horizontal Then
                    Me.ColumnHideUnHide() 'needs to happen before the BestFit check
                End If
                bBestFit = True
            End If

            ' mdblLastZoom is nullable and GetValueOrDefault gives 0 before any zoom is stored. So
            ' the first refresh forces a best fit unless the zoom setting is 0, and later
            ' refreshes force one only when the zoom or the margins differ from the stored values.
            If (Not Me.mdblLastZoom.GetValueOrDefault() = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom) OrElse
               (Not Me.mintLastMargins = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.AllMargins) Then

                ' Zoom or margins have changed so a best fit is needed
                Me.mdblLastZoom = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom
                Me.mintLastMargins = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.AllMargins
                bBestFit = True

            End If

            ' Fitting happens only once the sheet is built. A forced fit also sets
            ' mbFitAndCenterSheet before CenterAndBestFit runs.
            If Me.mbIsBuilt Then
                If bBestFit Then
                    Me.mbFitAndCenterSheet = True
                    Me.CenterAndBestFit()
                Else
                    ' Without a forced fit, the headers alone are refitted, but only after BestFit
                    ' has set a header description type at least once.
                    If Not Me.meHeaderType = SheetHeadersDescriptionType.Undefined Then
                        Me.BestFitHeaders()
                    End If
                End If
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        Finally
            Me.Grid.EndUpdate()
            ' Raised in Finally, so listeners are told of the refresh even when a step above threw
            ' and was traced.
            RaiseEvent DisplayRefreshed()
        End Try
    End Sub

#End Region 'methods

End Class

End Namespace
