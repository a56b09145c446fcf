' Shows one order's fills and its change history in two grids, and lets the user copy them to the
' clipboard or save them as an Excel workbook. The constructor builds the Trades/Trade Legs tab
' strip, configures both grids, adds their columns and then loads saved settings; Display must be
' called afterwards to attach an order and show the form. Trades are drawn at once from the order.
' History is requested from the order and arrives later through the HistoryLoaded event, which
' only stores the list in moHistory; the tick of tmrLoadHistory draws it once it is present. Tab
' changes and the By Price and Current Day toggles rebuild only the trade grid, and closing writes
' the form's settings back to GlobalCore.
Imports System.ComponentModel
Imports System.Xml

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Imports DALLEDEX.T4Grid.Scroll
Imports DALLEDEX.APIPlus
Imports T4.Drawing

Partial Friend Class frmOrderDetails
    Inherits frmCore

    ''' <summary>
    ''' Order Details History Column Data Index
    ''' </summary>
    ''' <remarks>
    ''' 
    ''' PLEASE NOTE: 
    ''' This Data Index MUST stay in sync with the OrderHistoryList.HistoryDataIndex enumeration
    ''' 
    ''' Because of the fact this this grid can show history for a basket order inforamtion about
    ''' the subtype (if any) is included.
    ''' 
    ''' </remarks>
    Public Enum HColDataIndex
        ''' <summary>
        ''' Members take implicit values from 0 upward (Date = 0, Time = 1, ExchangeTime = 2 and so
        ''' on). CreateColumns passes each member's name and value when adding a history column, and
        ''' DisplayHistory hands AddRow its values in this same order, so inserting or moving a
        ''' member shifts every later value and needs matching changes in both places.
        ''' </summary>
        [Date]
        Time
        ''' <summary>
        ''' Exchange time is listed separately from the local Time column; both use the same
        ''' millisecond time format in CreateColumns.
        ''' </summary>
        ExchangeTime
        TradeDate
        Market
        BuySell
        ''' <summary>
        ''' The Summary_ members are shown as text columns, unlike the numeric CurrentVolume and
        ''' NewVolume columns further down.
        ''' </summary>
        Summary_Volume
        Summary_OrderType
        Summary_Status
        Summary_Activation
        ''' <summary>
        ''' Current/New pairs run from CurrentVolume = 10 through NewMaxShow = 17, each Current
        ''' member directly followed by its New partner.
        ''' </summary>
        CurrentVolume
        NewVolume
        CurrentLimitPrice
        NewLimitPrice
        CurrentStopPrice
        NewStopPrice
        CurrentMaxShow
        NewMaxShow
        TrailPrice
        TrailRevisionInterval
        TrailRevisionChange
        PriceType
        TimeType
        ResponsePending
        Change
        ExchangeOrderID
        ''' <summary>
        ''' Account and AccountNumber get the headers "Account Name" and "Account" respectively in
        ''' CreateColumns, so the member names and the displayed headers do not line up one to one.
        ''' </summary>
        ExecutingLoginID
        Account
        AccountNumber
        CTI
        Origin
        AccountCode
        BillingFee
        MemberAllocation
        TraderAllocation
        OmnibusAccount
        CustomerReference
        OpenClose
        Username
        UserAddress
        ExchangeLoginID
        ExchangeLocation
        PrimaryUser
        MasterType
        RoutingUsername
        AppName
        AppType
        OrderSource
        OrderSourceMethod
        FirstExchangeTag
        LastExchangeTag
        Tag
        TagClOrdId
        TagOrigClOrdID
        TagRelationID
        UserSvr
        AccountSvr
        ExchangeSvr
        OrderLink
        OrdersLinked
        ActivationType
        ActivationValue
        WorkingVolume
        TotalFillVolume
        SMPID
        ATSRegulatoryID
        ''' <summary>
        ''' HostedAt and ControlledBy are fed from the display fields OrderHostedAt and
        ''' OrderControlledBy, the only members whose names differ from the property that supplies
        ''' them in DisplayHistory.
        ''' </summary>
        HostedAt
        ControlledBy
        AuthorizedTraderID
        ''' <summary>
        ''' Last member, value 69, so the enum has 70 members and each history row carries 70
        ''' values.
        ''' </summary>
        InstructionExtra
    End Enum

    ''' <summary>
    ''' Order Details Trade (and Trade Leg) Column Data Index
    ''' </summary>
    Public Enum TColDataIndex
        ''' <summary>
        ''' Ten members, Date = 0 through ContraBroker = 9, used as the trade grid's column keys and
        ''' indexes. The grid is filled with TradeDetail objects through SetRowData rather than with
        ''' positional values, so TradeDetail supplies the values for these columns.
        ''' </summary>
        [Date]
        Time
        ExchangeTime
        Market
        BuySell
        Volume
        Price
        ExchangeTradeID
        ContraTrader
        ContraBroker
    End Enum

    ''' <summary>
    ''' Set by the HistoryLoaded handler and cleared by the Refresh button; the load timer treats a
    ''' non-Nothing value as the signal that history has arrived and can be drawn.
    ''' </summary>
    Dim moHistory As APIPlus.OrderHistoryList
    ''' <summary>
    ''' Best-fit menu controller for the trade grid, kept in a field for the form's lifetime; the
    ''' history grid has its own controller on the next line.
    ''' </summary>
    Dim moBestFitController As MenuControllerBestFitColumns
    ''' <summary>
    ''' Both controllers are created with the same context menu, mnuContext.
    ''' </summary>
    Dim moBestFitController2 As MenuControllerBestFitColumns

    ''' <summary>
    ''' poCore is only read here for its OrderDetailsSettings, while closing saves through
    ''' GlobalCore instead.
    ''' </summary>
    Public Sub New(ByVal poCore As Core)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Every setup step inside the With block runs in order; a failure in one is logged and
        ' skips the rest, but the form is still constructed.
        With Me

            ' Layout is suspended for all the control changes and resumed after the Try block, so
            ' ResumeLayout runs even when a setup step throws and is caught.
            .SuspendLayout()
            ' The catch block below only traces, so a partially configured form can still be
            ' returned to the caller.
            Try

                ' Add any initialization after the InitializeComponent() call.
                InitializeScreenText()

                ' The tabs must exist before SelectItem below, because selection is by the item
                ' name "Trades" that CreateTabs registers.
                Call CreateTabs()

                ' The selected item's Name ("Trades" or "TradeLegs") is what DisplayTrades and the
                ' copy handler test to choose between trades and trade legs, so the form starts on
                ' the Trades view.
                ddTabs.SelectItem("Trades", True)

                'Set any special grid properties
                Call InitGrid()

                'Add the columns to the grid
                Call CreateColumns()

                ' ==========================================================================================================
                ' Fix font sizing issues - VS.NET defaults to SIZE based rather than POINT based as VB6 did.
                ' Hence fonts on L784 render differently (too large) if we have the VS.NET default in place.
                ' 
                ' The solution here is to change the AutoscaleMode (AutoScaleMode) property of each form to 
                ' AUTOSCALEMODE.NONE. Point based sizing (like VB6) is then used.
                ' 
                ' We may need to remember this setting for any new forms in the future.
                ' ==========================================================================================================
                .AutoScaleMode = Windows.Forms.AutoScaleMode.None

                ' The icon comes from the shared application resources rather than from the form
                ' designer.
                .Icon = APIPlus.Resources.GetAppIcon()

                ' Toolbar images are set from the PNG resources here, after InitializeScreenText
                ' has set the matching tooltips.
                tsbCopy.ImageResource = PngResource.CopyBlue_png
                ' The Excel button's image, paired with the tsbExcel_Click export handler.
                tsbExcel.ImageResource = PngResource.ExcelBlue_png

                'The following code will prevent visual artifacts happening when scrolling.
                tsTools.Renderer = APIPlus.StandardRenderer.DefaultRenderer()

                ' Runs last, after both grids have all their columns; frmOrderDetails_Closing
                ' writes the same kind of node back through SaveSettings.
                Call .LoadSettings(poCore.OrderDetailsSettings)

            Catch ex As Exception
                ' Any failure during construction is traced at Error level and swallowed here.
                Call TraceException(TraceLevel.Error, ex, "", "")
            End Try

            'AFTER you complete all your control updates, resume the layout logic
            .ResumeLayout(False)

        End With
    End Sub

    ''' <summary>
    ''' Initializes the grid
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitGrid()
        ' Both grids get the same settings: row selection, a light grey selected row, no grouping,
        ' editing or focus, and best-fit on font change that considers column headers.
        Try

            ' History grid settings; the block for pgTrades below repeats them value for value, so
            ' a change meant for both grids has to be made twice.
            With pgHistory
                ' AsyncMode is turned off, so the grid is used synchronously from this form's
                ' code.
                .AsyncMode = DALLEDEX.T4Grid.AsyncMode.Off
                .SelectionMode = DALLEDEX.T4Grid.SelectionMode.Rows
                ' Xor toggles the DefaultSelectedBack flag: a set flag is cleared and a clear flag
                ' is set, so running this line twice would undo it.
                .DefaultGridStyles.SelectedRow.StyleFlags = .DefaultGridStyles.SelectedRow.StyleFlags Xor DALLEDEX.T4Grid.StyleFlags.DefaultSelectedBack
                ' Selected rows are painted LightGray instead of a default selection color.
                .DefaultGridStyles.SelectedRow.BackColor = System.Drawing.Color.LightGray
                ' A font change triggers a best fit that takes header text into account, the same
                ' mode DisplayHistory uses after loading rows.
                .AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.ConsiderColumnHeaders
                ' A 2-unit margin on all sides of each grid cell.
                .DefaultGridStyles.Grid.AllMargins = 2
                ' Best fit measures at most 10 rows.
                .BestFitMaxRows = 10
                ' Grouping, editing and focus are all disabled for this read-only view.
                .GroupMode = DALLEDEX.T4Grid.GroupMode.Disabled
                .EditMode = DALLEDEX.T4Grid.EditMode.Disabled
                .FocusMode = DALLEDEX.T4Grid.FocusMode.Disabled
                ' WrapRowFocus is set on both grids.
                .WrapRowFocus = True
            End With

            ' Trade grid settings, identical to the history grid block above.
            With pgTrades
                .AsyncMode = DALLEDEX.T4Grid.AsyncMode.Off
                .SelectionMode = DALLEDEX.T4Grid.SelectionMode.Rows
                ' Same Xor toggle of DefaultSelectedBack as for pgHistory.
                .DefaultGridStyles.SelectedRow.StyleFlags = .DefaultGridStyles.SelectedRow.StyleFlags Xor DALLEDEX.T4Grid.StyleFlags.DefaultSelectedBack
                .DefaultGridStyles.SelectedRow.BackColor = System.Drawing.Color.LightGray
                .AutoSizeOnFontChange = DALLEDEX.T4Grid.BestFitType.ConsiderColumnHeaders
                .DefaultGridStyles.Grid.AllMargins = 2
                .BestFitMaxRows = 10
                .GroupMode = DALLEDEX.T4Grid.GroupMode.Disabled
                .EditMode = DALLEDEX.T4Grid.EditMode.Disabled
                .FocusMode = DALLEDEX.T4Grid.FocusMode.Disabled
                ' Last shared setting, matching the history grid.
                .WrapRowFocus = True
            End With

            ' Attaches best-fit column commands for pgTrades to the shared context menu.
            moBestFitController = New MenuControllerBestFitColumns(pgTrades, mnuContext)
            ' The history grid's controller uses the same mnuContext, so both grids share one
            ' context menu.
            moBestFitController2 = New MenuControllerBestFitColumns(pgHistory, mnuContext)


        Catch ex As Exception
            Call TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Create the grid columns
    ''' </summary>
    Private Sub CreateColumns()
        ' Columns are added in HColDataIndex and TColDataIndex order; each call passes the layout
        ' group name, the enum member's name, its value, a localized header, alignment, format
        ' type, format string and an initial width.
        Try

            '=================================
            'History Grid

            With pgHistory
                ' "{0:d MMM yyyy}" gives the day without a leading zero, the abbreviated month
                ' name and a four-digit year.
                Call .AddColumn("History", HColDataIndex.Date.ToString, HColDataIndex.Date, ResourceManager.GetResourceString(Me.GetType, "Date"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.DateTime, "{0:d MMM yyyy}", 80, False, False, "", Nothing, "")
                ' "{0:h:mm:ss.fff tt}" is 12-hour time with milliseconds and an AM/PM designator;
                ' ExchangeTime on the next line uses the same format.
                Call .AddColumn("History", HColDataIndex.Time.ToString, HColDataIndex.Time, ResourceManager.GetResourceString(Me.GetType, "Time"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.DateTime, "{0:h:mm:ss.fff tt}", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.ExchangeTime.ToString, HColDataIndex.ExchangeTime, ResourceManager.GetResourceString(Me.GetType, "Exchange Time"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.DateTime, "{0:h:mm:ss.fff tt}", 80, False, False, "", Nothing, "")
                ' Trade Date uses the same day-month-year format as the Date column.
                Call .AddColumn("History", HColDataIndex.TradeDate.ToString, HColDataIndex.TradeDate, ResourceManager.GetResourceString(Me.GetType, "Trade Date"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.DateTime, "{0:d MMM yyyy}", 80, False, False, "", Nothing, "")
                ' Market is the only text column here wider than the default 80, at 104.
                Call .AddColumn("History", HColDataIndex.Market.ToString, HColDataIndex.Market, ResourceManager.GetResourceString(Me.GetType, "Market"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 104, False, False, "", Nothing, "")
                ' Buy/Sell is narrow (50) because it holds a short value.
                Call .AddColumn("History", HColDataIndex.BuySell.ToString, HColDataIndex.BuySell, ResourceManager.GetResourceString(Me.GetType, "Buy/Sell"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 50, False, False, "", Nothing, "")
                ' Summary volume is a centered String column at width 47, unlike the right-aligned
                ' Number columns for current and new volume.
                Call .AddColumn("History", HColDataIndex.Summary_Volume.ToString, HColDataIndex.Summary_Volume, ResourceManager.GetResourceString(Me.GetType, "Volume"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 47, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.Summary_OrderType.ToString, HColDataIndex.Summary_OrderType, ResourceManager.GetResourceString(Me.GetType, "Order Type"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 96, False, False, "", Nothing, "")
                ' Status gets the widest starting width, 239, likely for longer status text;
                ' BestFit later resizes to content anyway.
                Call .AddColumn("History", HColDataIndex.Summary_Status.ToString, HColDataIndex.Summary_Status, ResourceManager.GetResourceString(Me.GetType, "Status"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 239, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.Summary_Activation.ToString, HColDataIndex.Summary_Activation, ResourceManager.GetResourceString(Me.GetType, "Activation"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 96, False, False, "", Nothing, "")
                ' Numeric columns use FormatType.Number with Far (right) alignment and no format
                ' string, so digits line up on the right edge.
                Call .AddColumn("History", HColDataIndex.CurrentVolume.ToString, HColDataIndex.CurrentVolume, ResourceManager.GetResourceString(Me.GetType, "Current Volume"), True, DALLEDEX.T4Grid.TextAlignment.Far, DALLEDEX.T4Grid.FormatType.Number, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.NewVolume.ToString, HColDataIndex.NewVolume, ResourceManager.GetResourceString(Me.GetType, "New Volume"), True, DALLEDEX.T4Grid.TextAlignment.Far, DALLEDEX.T4Grid.FormatType.Number, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.CurrentLimitPrice.ToString, HColDataIndex.CurrentLimitPrice, ResourceManager.GetResourceString(Me.GetType, "Current Limit Price"), True, DALLEDEX.T4Grid.TextAlignment.Far, DALLEDEX.T4Grid.FormatType.Number, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.NewLimitPrice.ToString, HColDataIndex.NewLimitPrice, ResourceManager.GetResourceString(Me.GetType, "New Limit Price"), True, DALLEDEX.T4Grid.TextAlignment.Far, DALLEDEX.T4Grid.FormatType.Number, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.CurrentStopPrice.ToString, HColDataIndex.CurrentStopPrice, ResourceManager.GetResourceString(Me.GetType, "Current Stop Price"), True, DALLEDEX.T4Grid.TextAlignment.Far, DALLEDEX.T4Grid.FormatType.Number, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.NewStopPrice.ToString, HColDataIndex.NewStopPrice, ResourceManager.GetResourceString(Me.GetType, "New Stop Price"), True, DALLEDEX.T4Grid.TextAlignment.Far, DALLEDEX.T4Grid.FormatType.Number, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.CurrentMaxShow.ToString, HColDataIndex.CurrentMaxShow, ResourceManager.GetResourceString(Me.GetType, "Current Max Show"), True, DALLEDEX.T4Grid.TextAlignment.Far, DALLEDEX.T4Grid.FormatType.Number, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.NewMaxShow.ToString, HColDataIndex.NewMaxShow, ResourceManager.GetResourceString(Me.GetType, "New Max Show"), True, DALLEDEX.T4Grid.TextAlignment.Far, DALLEDEX.T4Grid.FormatType.Number, "", 80, False, False, "", Nothing, "")
                ' Trail Price is a centered String column, unlike the right-aligned numeric limit
                ' and stop price columns.
                Call .AddColumn("History", HColDataIndex.TrailPrice.ToString, HColDataIndex.TrailPrice, ResourceManager.GetResourceString(Me.GetType, "Trail Price"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                ' Trail interval and change are numeric, right aligned.
                Call .AddColumn("History", HColDataIndex.TrailRevisionInterval.ToString, HColDataIndex.TrailRevisionInterval, ResourceManager.GetResourceString(Me.GetType, "Trail Interval"), True, DALLEDEX.T4Grid.TextAlignment.Far, DALLEDEX.T4Grid.FormatType.Number, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.TrailRevisionChange.ToString, HColDataIndex.TrailRevisionChange, ResourceManager.GetResourceString(Me.GetType, "Trail Change"), True, DALLEDEX.T4Grid.TextAlignment.Far, DALLEDEX.T4Grid.FormatType.Number, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.PriceType.ToString, HColDataIndex.PriceType, ResourceManager.GetResourceString(Me.GetType, "Price Type"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.TimeType.ToString, HColDataIndex.TimeType, ResourceManager.GetResourceString(Me.GetType, "Time Type"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                ' The ResponsePending member is shown under the header "Pending".
                Call .AddColumn("History", HColDataIndex.ResponsePending.ToString, HColDataIndex.ResponsePending, ResourceManager.GetResourceString(Me.GetType, "Pending"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.Change.ToString, HColDataIndex.Change, ResourceManager.GetResourceString(Me.GetType, "Change"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.ExchangeOrderID.ToString, HColDataIndex.ExchangeOrderID, ResourceManager.GetResourceString(Me.GetType, "Exchange Order ID"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.ExecutingLoginID.ToString, HColDataIndex.ExecutingLoginID, ResourceManager.GetResourceString(Me.GetType, "Executing Login ID"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                ' The Account member carries the header "Account Name", while AccountNumber on the
                ' next line is labelled just "Account".
                Call .AddColumn("History", HColDataIndex.Account.ToString, HColDataIndex.Account, ResourceManager.GetResourceString(Me.GetType, "Account Name"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.AccountNumber.ToString, HColDataIndex.AccountNumber, ResourceManager.GetResourceString(Me.GetType, "Account"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.CTI.ToString, HColDataIndex.CTI, ResourceManager.GetResourceString(Me.GetType, "CTI"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.Origin.ToString, HColDataIndex.Origin, ResourceManager.GetResourceString(Me.GetType, "Origin"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.AccountCode.ToString, HColDataIndex.AccountCode, ResourceManager.GetResourceString(Me.GetType, "Account Code"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.BillingFee.ToString, HColDataIndex.BillingFee, ResourceManager.GetResourceString(Me.GetType, "Billing Fee"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.MemberAllocation.ToString, HColDataIndex.MemberAllocation, ResourceManager.GetResourceString(Me.GetType, "Member Allocation"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.TraderAllocation.ToString, HColDataIndex.TraderAllocation, ResourceManager.GetResourceString(Me.GetType, "Trader Allocation"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.OmnibusAccount.ToString, HColDataIndex.OmnibusAccount, ResourceManager.GetResourceString(Me.GetType, "Omnibus Account"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.CustomerReference.ToString, HColDataIndex.CustomerReference, ResourceManager.GetResourceString(Me.GetType, "Customer Reference"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.OpenClose.ToString, HColDataIndex.OpenClose, ResourceManager.GetResourceString(Me.GetType, "Open/Close"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.Username.ToString, HColDataIndex.Username, ResourceManager.GetResourceString(Me.GetType, "User Name"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.UserAddress.ToString, HColDataIndex.UserAddress, ResourceManager.GetResourceString(Me.GetType, "User Address"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.ExchangeLoginID.ToString, HColDataIndex.ExchangeLoginID, ResourceManager.GetResourceString(Me.GetType, "Exchange Login ID"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.ExchangeLocation.ToString, HColDataIndex.ExchangeLocation, ResourceManager.GetResourceString(Me.GetType, "Exchange Location"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.PrimaryUser.ToString, HColDataIndex.PrimaryUser, ResourceManager.GetResourceString(Me.GetType, "Primary User"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.MasterType.ToString, HColDataIndex.MasterType, ResourceManager.GetResourceString(Me.GetType, "Master Type"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.RoutingUsername.ToString, HColDataIndex.RoutingUsername, ResourceManager.GetResourceString(Me.GetType, "Routing User"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.AppName.ToString, HColDataIndex.AppName, ResourceManager.GetResourceString(Me.GetType, "App Name"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.AppType.ToString, HColDataIndex.AppType, ResourceManager.GetResourceString(Me.GetType, "App Type"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                ' OrderSource and OrderSourceMethod are labelled "Source" and "Source Method".
                Call .AddColumn("History", HColDataIndex.OrderSource.ToString, HColDataIndex.OrderSource, ResourceManager.GetResourceString(Me.GetType, "Source"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.OrderSourceMethod.ToString, HColDataIndex.OrderSourceMethod, ResourceManager.GetResourceString(Me.GetType, "Source Method"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.FirstExchangeTag.ToString, HColDataIndex.FirstExchangeTag, ResourceManager.GetResourceString(Me.GetType, "First Exchange Tag"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.LastExchangeTag.ToString, HColDataIndex.LastExchangeTag, ResourceManager.GetResourceString(Me.GetType, "Last Exchange Tag"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.Tag.ToString, HColDataIndex.Tag, ResourceManager.GetResourceString(Me.GetType, "Tag"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                ' The three tag ID headers use their raw identifiers as resource keys, so they
                ' appear as written unless the resource table has a translation.
                Call .AddColumn("History", HColDataIndex.TagClOrdId.ToString, HColDataIndex.TagClOrdId, ResourceManager.GetResourceString(Me.GetType, "TagClOrdId"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.TagOrigClOrdID.ToString, HColDataIndex.TagOrigClOrdID, ResourceManager.GetResourceString(Me.GetType, "TagOrigClOrdId"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.TagRelationID.ToString, HColDataIndex.TagRelationID, ResourceManager.GetResourceString(Me.GetType, "TagRelationID"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.UserSvr.ToString, HColDataIndex.UserSvr, ResourceManager.GetResourceString(Me.GetType, "User Svr"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.AccountSvr.ToString, HColDataIndex.AccountSvr, ResourceManager.GetResourceString(Me.GetType, "Account Svr"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.ExchangeSvr.ToString, HColDataIndex.ExchangeSvr, ResourceManager.GetResourceString(Me.GetType, "Exchange Svr"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                ' OrderLink and OrdersLinked are separate columns, one with a compact header and
                ' one spaced.
                Call .AddColumn("History", HColDataIndex.OrderLink.ToString, HColDataIndex.OrderLink, ResourceManager.GetResourceString(Me.GetType, "OrderLink"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.OrdersLinked.ToString, HColDataIndex.OrdersLinked, ResourceManager.GetResourceString(Me.GetType, "Orders Linked"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.ActivationType.ToString, HColDataIndex.ActivationType, ResourceManager.GetResourceString(Me.GetType, "Activation Type"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.ActivationValue.ToString, HColDataIndex.ActivationValue, ResourceManager.GetResourceString(Me.GetType, "Activation Value"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                ' Working and total fill volumes return to the right-aligned numeric style.
                Call .AddColumn("History", HColDataIndex.WorkingVolume.ToString, HColDataIndex.WorkingVolume, ResourceManager.GetResourceString(Me.GetType, "Working Volume"), True, DALLEDEX.T4Grid.TextAlignment.Far, DALLEDEX.T4Grid.FormatType.Number, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.TotalFillVolume.ToString, HColDataIndex.TotalFillVolume, ResourceManager.GetResourceString(Me.GetType, "Total Fill Volume"), True, DALLEDEX.T4Grid.TextAlignment.Far, DALLEDEX.T4Grid.FormatType.Number, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.SMPID.ToString, HColDataIndex.SMPID, ResourceManager.GetResourceString(Me.GetType, "SMP ID"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.ATSRegulatoryID.ToString, HColDataIndex.ATSRegulatoryID, ResourceManager.GetResourceString(Me.GetType, "ATS Regulatory ID"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                ' HostedAt and ControlledBy receive OrderHostedAt and OrderControlledBy in
                ' DisplayHistory.
                Call .AddColumn("History", HColDataIndex.HostedAt.ToString, HColDataIndex.HostedAt, ResourceManager.GetResourceString(Me.GetType, "Hosted At"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.ControlledBy.ToString, HColDataIndex.ControlledBy, ResourceManager.GetResourceString(Me.GetType, "Controlled By"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("History", HColDataIndex.AuthorizedTraderID.ToString, HColDataIndex.AuthorizedTraderID, ResourceManager.GetResourceString(Me.GetType, "Authorized Trader ID"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                ' InstructionExtra is the last column and the last enum member, keeping the column
                ' count at 70.
                Call .AddColumn("History", HColDataIndex.InstructionExtra.ToString, HColDataIndex.InstructionExtra, ResourceManager.GetResourceString(Me.GetType, "Extra Instruction Detail"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")

                ' Applied once after every history column is added; "History" matches the group
                ' name given in each AddColumn call above.
                Call .SetGridLayout("History")
            End With

            'Create trade detail grid
            With pgTrades

                Call .AddColumn("Trade", TColDataIndex.Date.ToString, TColDataIndex.Date, ResourceManager.GetResourceString(Me.GetType, "Date"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("Trade", TColDataIndex.Time.ToString, TColDataIndex.Time, ResourceManager.GetResourceString(Me.GetType, "Time"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("Trade", TColDataIndex.ExchangeTime.ToString, TColDataIndex.ExchangeTime, ResourceManager.GetResourceString(Me.GetType, "Exchange Time"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.DateTime, "{0:h:mm:ss.fff tt}", 80, False, False, "", Nothing, "")
                Call .AddColumn("Trade", TColDataIndex.Market.ToString, TColDataIndex.Market, ResourceManager.GetResourceString(Me.GetType, "Market"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                ' Buy/Sell width 50, as in the history grid.
                Call .AddColumn("Trade", TColDataIndex.BuySell.ToString, TColDataIndex.BuySell, ResourceManager.GetResourceString(Me.GetType, "Buy/Sell"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 50, False, False, "", Nothing, "")
                ' Volume and Price are the only right-aligned numeric columns in the trade grid.
                Call .AddColumn("Trade", TColDataIndex.Volume.ToString, TColDataIndex.Volume, ResourceManager.GetResourceString(Me.GetType, "Volume"), True, DALLEDEX.T4Grid.TextAlignment.Far, DALLEDEX.T4Grid.FormatType.Number, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("Trade", TColDataIndex.Price.ToString, TColDataIndex.Price, ResourceManager.GetResourceString(Me.GetType, "Price"), True, DALLEDEX.T4Grid.TextAlignment.Far, DALLEDEX.T4Grid.FormatType.Number, "", 80, False, False, "", Nothing, "")
                ' Exchange trade ID and the contra columns are centered text.
                Call .AddColumn("Trade", TColDataIndex.ExchangeTradeID.ToString, TColDataIndex.ExchangeTradeID, ResourceManager.GetResourceString(Me.GetType, "Exchange Trade ID"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("Trade", TColDataIndex.ContraTrader.ToString, TColDataIndex.ContraTrader, ResourceManager.GetResourceString(Me.GetType, "Contra Trader"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")
                Call .AddColumn("Trade", TColDataIndex.ContraBroker.ToString, TColDataIndex.ContraBroker, ResourceManager.GetResourceString(Me.GetType, "Contra Broker"), True, DALLEDEX.T4Grid.TextAlignment.Center, DALLEDEX.T4Grid.FormatType.String, "", 80, False, False, "", Nothing, "")

                ' "Trade" matches the group name used by every trade column above.
                Call .SetGridLayout("Trade")
            End With

        Catch cee As Exception
            ' A failure is traced and leaves whichever columns were already added.
            Call TraceException(TraceLevel.Error, cee, "", "")
        End Try
    End Sub

#Region " **** Public Methods **** "
    ''' <summary>
    ''' Display the order information
    ''' </summary>
    ''' <param name="poOrder"></param>
    Public Overloads Sub Display(ByVal poOrder As APIPlus.Order, Optional ByRef psTitle As String = "")
        ' Entry point after construction: stores the order, sets the title, starts the data load,
        ' applies the theme and shows the form; errors go to the trace log instead of
        ' TraceException.
        Try

            ' Assigning the WithEvents field moves the HistoryLoaded handler onto this order and
            ' detaches it from any previous one.
            moOrder = poOrder

            ' Under VB string comparison a Nothing title also equals "", so both fall through to
            ' the localized default title.
            If psTitle <> "" Then
                ' Specific Order Details title provided.
                Me.Text = psTitle
            Else
                ' Same default title that InitializeScreenText set; the export uses the final
                ' title as the worksheet name.
                Me.Text = ResourceManager.GetResourceString(Me.GetType, "Order Details")
            End If
            'display data
            Call DisplayOrderDetails()

            'Apply any current Theme settings
            Call APIPlus.ThemeController.ApplyThemeToTip(ttTips)

            ' The theme is applied to both grids after their rows are loaded.
            Call APIPlus.ThemeController.ApplyThemeToGrid(pgTrades)
            Call APIPlus.ThemeController.ApplyThemeToGrid(pgHistory)

            'Display the form
            Call Me.Show()

        Catch ex As Exception
            ' Writes straight to System.Diagnostics.Trace with its own prefix rather than using
            ' TraceException.
            System.Diagnostics.Trace.WriteLine("frmOrderDetails::Display Error: " + ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when no order is attached. Otherwise it asks the order for history, which comes
    ''' back later through HistoryLoaded, and fills the trade grid at once from data the order
    ''' already holds.
    ''' </summary>
    Private Sub DisplayOrderDetails()
        ' Guards both the history request and the trade refresh against a missing order.
        If Not moOrder Is Nothing Then

            'Request the order history
            moOrder.RequestHistory()

            ' Trades are drawn immediately; history waits for the timer.
            Call DisplayTrades()

        End If
    End Sub


    ''' <summary>
    ''' Declared WithEvents so that moOrder_HistoryLoaded follows whatever order is stored here.
    ''' </summary>
    Private WithEvents moOrder As APIPlus.Order
    ''' <summary>
    ''' Only keeps the delivered list; the grid is not touched here. The next tmrLoadHistory tick
    ''' that finds moHistory set draws it.
    ''' </summary>
    Private Sub moOrder_HistoryLoaded(ByVal poOrder As Order, ByVal poHistory As OrderHistoryList) Handles moOrder.HistoryLoaded
        ' Replaces any earlier list, so the most recent delivery is the one shown.
        moHistory = poHistory
    End Sub

    ''' <summary>
    ''' Rebuilds the history grid from moHistory: one row per OrderHistory entry, committed in one
    ''' step and then best-fitted. Nothing changes while moHistory is Nothing.
    ''' </summary>
    Private Sub DisplayHistory()
        Try
            ' An empty list still clears the grid and commits, leaving no rows.
            If Not moHistory Is Nothing Then

                'Remove previous history items for this order
                pgHistory.ClearRows()

                ' Rows are added in the list's own order; no sorting happens here.
                For Each orderHistory As OrderHistory In moHistory

                    With orderHistory.Display
                        ' Values are positional and follow HColDataIndex member by member, 70 in
                        ' all; adding or reordering a column means changing the enum,
                        ' CreateColumns and this call together.
                        pgHistory.AddRow(.Date, .Time, .ExchangeTime, .TradeDate, .Market, .BuySell, .Summary_Volume, .Summary_OrderType, .Summary_Status, .Summary_Activation, .CurrentVolume, .NewVolume, .CurrentLimitPrice, .NewLimitPrice, .CurrentStopPrice, .NewStopPrice, .CurrentMaxShow, .NewMaxShow, .TrailPrice, .TrailRevisionInterval, .TrailRevisionChange, .PriceType, .TimeType, .ResponsePending, .Change, .ExchangeOrderID, .ExecutingLoginID, .Account, .AccountNumber, .CTI, .Origin, .AccountCode, .BillingFee, .MemberAllocation, .TraderAllocation, .OmnibusAccount, .CustomerReference, .OpenClose, .Username, .UserAddress, .ExchangeLoginID, .ExchangeLocation, .PrimaryUser, .MasterType, .RoutingUsername, .AppName, .AppType, .OrderSource, .OrderSourceMethod, .FirstExchangeTag, .LastExchangeTag, .Tag, .TagClOrdId, .TagOrigClOrdId, .TagRelationID, .UserSvr, .AccountSvr, .ExchangeSvr, .OrderLink, .OrdersLinked, .ActivationType, .ActivationValue, .WorkingVolume, .TotalFillVolume, .SMPID, .ATSRegulatoryID, .OrderHostedAt, .OrderControlledBy, .AuthorizedTraderID, .InstructionExtra)
                    End With

                Next

                'Send our changes to the grid to display
                pgHistory.CommitChanges()

                ' Best fit runs after CommitChanges so it measures the committed rows, up to the
                ' BestFitMaxRows limit set in InitGrid, together with the headers.
                Call Me.pgHistory.BestFit(DALLEDEX.T4Grid.BestFitType.ConsiderColumnHeaders)

            End If

        Catch ex As Exception
            ' Failures are traced; rows added before the failure may remain uncommitted.
            Call TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the trade grid from the order. The selected tab picks trades or trade legs, Current
    ''' Day limits the data to current-day entries, and By Price lets TryAdd fold an entry into an
    ''' earlier one instead of giving it its own row.
    ''' </summary>
    Private Sub DisplayTrades()
        ' The grid is cleared even when moOrder is Nothing, leaving it empty.
        pgTrades.ClearRows()

        Try
            If Not moOrder Is Nothing Then
                ' Collects the rows first so that merging can compare each new entry against those
                ' already gathered.
                Dim loTradeDetails As New List(Of TradeDetail)

                ' Tab names come from CreateTabs; any other name leaves the list empty and the
                ' grid blank.
                If ddTabs.DropDownItem.Name = "Trades" Then
                    For Each lotrade As Trade In moOrder.Trades.Trades
                        ' With Current Day off every trade passes; with it on only trades whose
                        ' IsCurrentDayTrade is True.
                        If Not tsbCurrentDay.Checked OrElse lotrade.IsCurrentDayTrade Then
                            With lotrade.Display
                                ' Trades take their market text from the parent order's market
                                ' description, while trade legs use the leg's own Market display
                                ' value.
                                Dim loAdd As New TradeDetail(.Time,
                                                             .ExchangeTime,
                                                             lotrade.Order.Market.Display.Description(True),
                                                             .BuySell,
                                                             .Volume,
                                                             .Price,
                                                             .ExchangeTradeID,
                                                             .ContraTrader,
                                                             .ContraBroker)

                                ' With By Price off every trade becomes its own row. With it on,
                                ' the first existing detail whose TryAdd accepts the trade absorbs
                                ' it and the search stops. For example, if the second trade is
                                ' accepted by the first detail and the third by none, the grid
                                ' shows two rows.
                                Dim lbMerged = False
                                If tsbByPrice.Checked Then
                                    'Merge with another trade by price
                                    For Each lotradedetail In loTradeDetails
                                        ' TryAdd both decides and performs the merge, so one
                                        ' detail can absorb several later trades.
                                        If lotradedetail.TryAdd(loAdd) Then
                                            lbMerged = True
                                            Exit For
                                        End If
                                    Next
                                End If

                                ' A trade that no detail accepted starts a new row, which later
                                ' trades can merge into.
                                If Not lbMerged Then
                                    loTradeDetails.Add(loAdd)
                                End If
                            End With
                        End If
                    Next
                ElseIf ddTabs.DropDownItem.Name = "TradeLegs" Then
                    ' Same filter and merge logic as for trades, applied to the order's trade
                    ' legs.
                    For Each lotradeleg As TradeLeg In moOrder.Trades.TradeLegs
                        If Not tsbCurrentDay.Checked OrElse lotradeleg.IsCurrentDayTrade Then
                            With lotradeleg.Display
                                ' Legs supply their own Market value directly.
                                Dim loAdd As New TradeDetail(.Time,
                                                             .ExchangeTime,
                                                             .Market,
                                                             .BuySell,
                                                             .Volume,
                                                             .Price,
                                                             .ExchangeTradeID,
                                                             .ContraTrader,
                                                             .ContraBroker)

                                ' Merging works the same way for legs: first acceptor wins.
                                Dim lbMerged = False
                                If tsbByPrice.Checked Then
                                    'Merge with another trade by price
                                    For Each lotradedetail In loTradeDetails
                                        If lotradedetail.TryAdd(loAdd) Then
                                            lbMerged = True
                                            Exit For
                                        End If
                                    Next
                                End If

                                ' Unmerged legs start their own rows.
                                If Not lbMerged Then
                                    loTradeDetails.Add(loAdd)
                                End If
                            End With
                        End If
                    Next
                End If

                ' Rows are set in the order they were first added, so a merged row sits where its
                ' first trade was.
                For Each lotradedetail In loTradeDetails
                    pgTrades.SetRowData(lotradedetail)
                Next

                ' Commit then best fit, the same order DisplayHistory uses.
                pgTrades.CommitChanges()
                pgTrades.BestFit(DALLEDEX.T4Grid.BestFitType.ConsiderColumnHeaders)
            End If

        Catch ex As Exception
            Call TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Closing raises the Closing event, whose handler saves the grid settings.
    ''' </summary>
    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Call Me.Close()
    End Sub

    ''' <summary>
    ''' Clearing moHistory first makes the timer wait for a fresh HistoryLoaded delivery instead of
    ''' redrawing the old list.
    ''' </summary>
    Private Sub cmdRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRefresh.Click
        moHistory = Nothing
        ' Requests history again and redraws the trades straight away.
        Call DisplayOrderDetails()
        ' The timer keeps polling until the new history is stored, then stops itself.
        tmrLoadHistory.Start()
    End Sub

    ''' <summary>
    ''' Polls for delivered history because HistoryLoaded only stores it; drawing happens here, on
    ''' the form's timer.
    ''' </summary>
    Private Sub tmrLoadHistory_Tick(sender As Object, e As EventArgs) Handles tmrLoadHistory.Tick
        ' Skips ticks until the form's window handle exists.
        If Me.IsHandleCreated Then
            ' All three checks must pass: history delivered, history grid present and its Rows
            ' collection available.
            If Not moHistory Is Nothing AndAlso Not pgHistory Is Nothing AndAlso Not pgHistory.Rows Is Nothing Then
                ' Stopped before drawing, so each refresh draws the history once.
                tmrLoadHistory.Stop()
                DisplayHistory()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the two tabs. Their names "Trades" and "TradeLegs" are the keys that DisplayTrades
    ''' and the copy handler compare against; widths are 60 and 80.
    ''' </summary>
    Private Sub CreateTabs()
        Try
            '=================================
            'Setup populated tab control
            Dim loItems As New List(Of DropDownItem)
            ' The first two arguments are both "Trades"; the third is the localized caption.
            loItems.Add(New DropDownItem("Trades", "Trades", ResourceManager.GetResourceString(Me.GetType, "Trades"), Nothing, Nothing, Nothing, 60, Nothing, Nothing, Nothing, ContentAlignment.MiddleCenter, ImageLayout.Zoom))
            loItems.Add(New DropDownItem("TradeLegs", "TradeLegs", ResourceManager.GetResourceString(Me.GetType, "Trade Legs"), Nothing, Nothing, Nothing, 80, Nothing, Nothing, Nothing, ContentAlignment.MiddleCenter, ImageLayout.Zoom))

            ' Replaces the tab strip's items with these two.
            ddTabs.SetTabs(loItems)

        Catch ex As Exception
            ' On failure the tab strip has no items, and the SelectItem call in the constructor
            ' then has nothing named "Trades" to select.
            Call TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Copy order details to clipboard
    ''' </summary>
    Private Sub tsbCopy_Click(sender As Object, e As EventArgs) Handles tsbCopy.Click
        ' Builds tab-separated text: order ID, submit time and account, then the visible trade or
        ' trade-leg grid, then history when it has rows. With no order attached, reading moOrder
        ' throws, is traced and nothing is copied.
        Try
            ' Each header line is a label, a tab and a value; two extra blank lines separate the
            ' header from the grid sections.
            Dim lsClipBoard As String = "Order" & ControlChars.Tab & moOrder.UniqueID.ToString & ControlChars.NewLine & _
                                        "Submitted" & ControlChars.Tab & Strings.Format(moOrder.Display.SubmitTime.LocalDate, "d MMM yyyy h:mm:ss tt") & ControlChars.NewLine & _
                                        "Account" & ControlChars.Tab & moOrder.Account.AccountNumber & ControlChars.NewLine & _
                                        ControlChars.NewLine & ControlChars.NewLine

            ' Only one of the two tab checks can match, so the section is labelled "Trades" or
            ' "Trade Legs" by the current tab while the grid content is the same pgTrades.
            If pgTrades IsNot Nothing AndAlso ddTabs.DropDownItem.Name = "Trades" Then
                lsClipBoard &= ResourceManager.GetResourceString(Me.GetType, "Trades") & ControlChars.NewLine & GridToString(pgTrades) & ControlChars.NewLine & ControlChars.NewLine
            End If
            If pgTrades IsNot Nothing AndAlso ddTabs.DropDownItem.Name = "TradeLegs" Then
                lsClipBoard &= ResourceManager.GetResourceString(Me.GetType, "Trade Legs") & ControlChars.NewLine & GridToString(pgTrades) & ControlChars.NewLine & ControlChars.NewLine
            End If
            ' History is included only when the grid has rows, so copying before history has
            ' loaded leaves that section out.
            If pgHistory IsNot Nothing AndAlso pgHistory.Rows.Count > 0 Then
                lsClipBoard &= ResourceManager.GetResourceString(Me.GetType, "Trade History") & ControlChars.NewLine & GridToString(pgHistory)
            End If

            ' Passing True asks Windows Forms to keep the text on the clipboard after the
            ' application exits.
            Clipboard.SetDataObject(lsClipBoard, True)
        Catch ex As Exception
            Call TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Export to an Excel worksheet
    ''' </summary>
    Private Sub tsbExcel_Click(sender As Object, e As EventArgs) Handles tsbExcel.Click
        ' Saves the order header, the trade grid and the history grid into one worksheet of a new
        ' .xlsx file, then opens it in Excel or opens its folder, depending on report settings.
        Dim loCursor As Cursor = Nothing
        Try
            Try
                ' The current cursor is saved so the Finally block can restore it however the
                ' export ends.
                loCursor = Me.Cursor
                Me.Cursor = Cursors.WaitCursor

                'Create the save location dialog
                Using loDialog As New SaveFileDialog

                ' Set the file type options.   The labels should correspond to the ActualType
                loDialog.Filter = "Microsoft Excel Files (*.xlsx)|*.xlsx"
                ' The default name is the localized "Order Details" followed by a timestamp with
                ' 24-hour time and no separators inside it.
                loDialog.FileName = String.Format("{0} {1:d MMM yyyy HHmmss}", ResourceManager.GetResourceString(Me.GetType, "Order Details"), HighResolutionDateTime.Now)

                ' Cancelling the dialog skips the export; the cursor is still restored in Finally.
                If loDialog.ShowDialog(Me) = DialogResult.OK Then
                    'Save the file
                    If loDialog.FileName <> "" Then
                        'Open a excel file
                        Using loSpreadSheet As SpreadsheetDocument = SpreadsheetDocument.Create(loDialog.FileName, SpreadsheetDocumentType.Workbook)
                            ' The workbook part is added to the new package and given an empty
                            ' Workbook below.
                            Dim loWorkbookPart As WorkbookPart = loSpreadSheet.AddWorkbookPart()

                            'Create the workbook and stylesheet
                            loWorkbookPart.Workbook = New Workbook
                            ' The styles part holds the stylesheet whose style indexes the cells
                            ' below refer to.
                            Dim loWorkbookStylesPart As WorkbookStylesPart = loWorkbookPart.AddNewPart(Of WorkbookStylesPart)()
                            ' Built from the history grid and shared by both grid exporters below;
                            ' ApplyStylesToExcelReports decides whether grid styles are carried
                            ' over.
                            Dim loStyleSheet As New StyleSheetController(pgHistory, GlobalCore.Settings.ReportSettings.ApplyStylesToExcelReports)
                            ' The stylesheet the controller built is attached to the styles part.
                            loWorkbookStylesPart.Stylesheet = loStyleSheet.Stylesheet

                            'add the worksheet
                            Dim loOrderSheetPart = loWorkbookPart.AddNewPart(Of WorksheetPart)()
                            ' One worksheet holds both grids and the order header.
                            loOrderSheetPart.Worksheet = New Worksheet

                            'Create cloumns
                            loOrderSheetPart.Worksheet.Append(OpenXMLUtil.GetColumns(pgHistory))

                            ' SheetData is appended after the column definitions, since the
                            ' SpreadsheetML schema expects column definitions before sheet data.
                            Dim loSheetData As New SheetData
                            loOrderSheetPart.Worksheet.Append(loSheetData)

                            'add the sheets
                            Dim loSheets As Sheets = New Sheets
                            ' The Sheets collection has to be in the workbook before the Sheet
                            ' entry below is added to it.
                            loWorkbookPart.Workbook.AppendChild(Of Sheets)(loSheets)

                            Dim loSheet As New Sheet
                            ' Ties the sheet entry to the worksheet part through its relationship
                            ' ID in the package.
                            loSheet.Id = loWorkbookPart.GetIdOfPart(loOrderSheetPart)
                            ' The only sheet in the workbook, so its SheetId is 1.
                            loSheet.SheetId = 1
                            ' The worksheet takes the form's title, which is either the caller's
                            ' title or the localized "Order Details".
                            loSheet.Name = Me.Text

                            loSheets.Append(loSheet)

                            ' Row counter passed into each exporter call and replaced by its
                            ' return value; the header rows appended directly to SheetData are not
                            ' counted here.
                            Dim liRowCount As Integer = 0

                            'Write out the Order information
                            Dim loRow As New Row
                            ' First row holds the three labels "Order", "Submitted" and "Account",
                            ' all with style index 1.
                            With loRow
                                .AppendChild(New Cell With {.DataType = CellValues.String,
                                                            .CellValue = New CellValue(ResourceManager.GetResourceString(GetType(frmOrderDetails), "Order")),
                                                            .StyleIndex = 1})
                                .AppendChild(New Cell With {.DataType = CellValues.String,
                                                            .CellValue = New CellValue(ResourceManager.GetResourceString(GetType(frmOrderDetails), "Submitted")),
                                                            .StyleIndex = 1})
                                .AppendChild(New Cell With {.DataType = CellValues.String,
                                                            .CellValue = New CellValue(ResourceManager.GetResourceString(GetType(frmOrderDetails), "Account")),
                                                            .StyleIndex = 1})
                            End With
                            ' Rows are appended in the order they appear in the sheet.
                            loSheetData.AppendChild(loRow)

                            ' Second row holds the values under those labels, in the same order
                            ' and with the same submit-time format as the clipboard text.
                            loRow = New Row
                            ' Cells use the string data type, so the submit time is written as
                            ' text.
                            With loRow
                                .AppendChild(New Cell With {.DataType = CellValues.String,
                                                            .CellValue = New CellValue(moOrder.UniqueID),
                                                            .StyleIndex = 1})
                                .AppendChild(New Cell With {.DataType = CellValues.String,
                                                            .CellValue = New CellValue(Strings.Format(moOrder.Display.SubmitTime.LocalDate, "d MMM yyyy h:mm:ss tt")),
                                                            .StyleIndex = 1})
                                .AppendChild(New Cell With {.DataType = CellValues.String,
                                                            .CellValue = New CellValue(moOrder.Account.AccountNumber),
                                                            .StyleIndex = 1})
                            End With
                            ' Header block done: one label row and one value row.
                            loSheetData.AppendChild(loRow)

                            ' Writes the trade grid into the same worksheet using the shared
                            ' stylesheet.
                            Dim loGridExporter As New GridDataController(pgTrades,
                                                                        loOrderSheetPart.Worksheet,
                                                                        loStyleSheet,
                                                                        GlobalCore.Settings.ReportSettings.ApplyStylesToExcelReports)
                            ' An empty row separates the order header from the trades section.
                            loSheetData.AppendChild(New Row())

                            ' A single "Trades:" label row, used whichever tab is selected.
                            loRow = New Row
                            With loRow
                                .AppendChild(New Cell With {.DataType = CellValues.String,
                                                            .CellValue = New CellValue(ResourceManager.GetResourceString(GetType(frmOrderDetails), "Trades:")),
                                                            .StyleIndex = 1})
                            End With
                            ' The label row goes above the grid header that the exporter writes
                            ' next.
                            loSheetData.AppendChild(loRow)

                            ' Header row first, then only the grid's visible rows, so the export
                            ' matches what is on screen.
                            liRowCount = loGridExporter.AddHeaderRow(liRowCount)
                            For Each loRowData In pgTrades.Rows.VisibleRows
                                liRowCount = loGridExporter.AddRow(loRowData, liRowCount)
                            Next

                            ' A fresh exporter is needed for pgHistory; it shares the worksheet
                            ' and stylesheet with the trade exporter.
                            loGridExporter = New GridDataController(pgHistory,
                                                                        loOrderSheetPart.Worksheet,
                                                                        loStyleSheet,
                                                                        GlobalCore.Settings.ReportSettings.ApplyStylesToExcelReports)
                            ' Spacer row before the history section.
                            loSheetData.AppendChild(New Row())

                            ' "History:" label row for the history section.
                            loRow = New Row
                            With loRow
                                .AppendChild(New Cell With {.DataType = CellValues.String,
                                                            .CellValue = New CellValue(ResourceManager.GetResourceString(GetType(frmOrderDetails), "History:")),
                                                            .StyleIndex = 1})
                            End With
                            ' The history label row goes above the history grid header.
                            loSheetData.AppendChild(loRow)

                            ' The counter continues from the trades section.
                            liRowCount = loGridExporter.AddHeaderRow(liRowCount)
                            For Each loRowData In pgHistory.Rows.VisibleRows
                                liRowCount = loGridExporter.AddRow(loRowData, liRowCount)
                            Next

                            ' The workbook part is saved here; the package itself is completed
                            ' when loSpreadSheet is disposed, before Excel or Explorer starts.
                            loWorkbookPart.Workbook.Save()
                            ' Excel or Explorer is started only after this point, once the package
                            ' has been disposed.
                            loSpreadSheet.Dispose()

                            ' A failure to launch is traced separately, so it does not affect the
                            ' saved file.
                            Try
                                ' AutoOpenExcelReport chooses between opening the file in Excel
                                ' and opening its folder in Explorer.
                                If GlobalCore.Settings.ReportSettings.AutoOpenExcelReport Then
                                    'Open the file
                                    Process.Start("Excel.exe", """" & loDialog.FileName & """")
                                Else
                                    ' Explorer receives only the directory, not the file name.
                                    Process.Start("Explorer.exe", System.IO.Path.GetDirectoryName(loDialog.FileName))
                                End If
                            Catch ex As Exception
                                Call TraceException(TraceLevel.Error, ex)
                            End Try
                        End Using
                    End If
                End If
                End Using

            Catch ex As Exception
                ' Any failure while saving is traced; the outer Finally still restores the cursor.
                Call TraceException(TraceLevel.Error, ex)
            End Try
        Finally
            ' Restores the cursor saved before the dialog; the check covers an exception thrown
            ' before it was captured.
            If loCursor IsNot Nothing Then
                Me.Cursor = loCursor
            End If
        End Try
    End Sub


    ''' <summary>
    ''' InitializeScreenText is called by the Constructor
    '''     this is where the display text of form objects (ie quote screen buttons etc)
    '''     are set to their proper ResourceManager based strings
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub InitializeScreenText()
        'Replace Default Button Text
        cmdClose.Text = ResourceManager.GetResourceString(GetType(frmOrderDetails), "Close")
        ' The History label is shown in upper case through the resource format flag.
        lblHistory.Text = ResourceManager.GetResourceString(GetType(frmOrderDetails), "History", ResourceStringFormatType.Uppercase)
        cmdRefresh.Text = ResourceManager.GetResourceString(GetType(frmOrderDetails), "Refresh")

        ' Default title; Display replaces it with the caller's title when one is given.
        Me.Text = ResourceManager.GetResourceString(GetType(frmOrderDetails), "Order Details")

        ' AutoToolTip is set after ToolTipText so the button shows this localized text on hover.
        tsbExcel.ToolTipText = ResourceManager.GetResourceString(GetType(frmOrderDetails), "Save to Excel")
        tsbExcel.AutoToolTip = True

        ' Copy button tooltip, shown the same way.
        tsbCopy.ToolTipText = ResourceManager.GetResourceString(GetType(frmOrderDetails), "Copy order detail to the clipboard")
        tsbCopy.AutoToolTip = True
    End Sub
    ''' <summary>
    ''' Keeps the tool panel exactly as tall as the tab strip whenever the tab strip resizes.
    ''' </summary>
    Private Sub ddTabs_SizeChanged(sender As Object, e As EventArgs) Handles ddTabs.SizeChanged
        ' Assigns only when the heights differ, avoiding a resize that changes nothing.
        If Not pnlTools.Height = ddTabs.Height Then
            pnlTools.Height = ddTabs.Height
        End If
    End Sub

    ''' <summary>
    ''' Switching between Trades and Trade Legs rebuilds only the trade grid; the history grid is
    ''' left as it is.
    ''' </summary>
    Private Sub ddTabs_CheckedChanged(sender As Object, poDropDownButton As DropDownItem) Handles ddTabs.CheckedChanged
        Try
            ' Reads the newly selected tab name inside DisplayTrades.
            DisplayTrades()

        Catch ex As Exception
            Call TraceException(TraceLevel.Error, ex, "", "")
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' Turning By Price on or off rebuilds the trade grid with or without merging.
    ''' </summary>
    Private Sub tsbByPrice_CheckedChanged(sender As Object, e As EventArgs) Handles tsbByPrice.CheckedChanged
        DisplayTrades()
    End Sub

    ''' <summary>
    ''' Turning Current Day on or off rebuilds the trade grid with or without the current-day
    ''' filter.
    ''' </summary>
    Private Sub tsbCurrentDay_CheckedChanged(sender As Object, e As EventArgs) Handles tsbCurrentDay.CheckedChanged
        DisplayTrades()
    End Sub

    ''' <summary>
    ''' Saves the form's settings into GlobalCore.OrderDetailsSettings when the form closes,
    ''' creating a new "OrderDetails" element when none exists yet.
    ''' </summary>
    Private Sub frmOrderDetails_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            'Save oOrdersNode to settings
            Dim loXml As XmlNode = GlobalCore.OrderDetailsSettings

            ' The first close in a session has no saved node, so a new one is made.
            If loXml Is Nothing Then
                ' The element comes from a new XmlDocument and is not added to it.
                loXml = New XmlDocument().CreateElement("OrderDetails")
            End If

            ' SaveSettings fills the node before it is handed back to the core on the next line.
            Call Me.SaveSettings(loXml)

            'Send the XML back to Core
            GlobalCore.OrderDetailsSettings = loXml
        Catch ex As Exception
            ' A failure is traced, and the form still closes.
            Call TraceException(TraceLevel.Error, ex)
        End Try
    End Sub
End Class
