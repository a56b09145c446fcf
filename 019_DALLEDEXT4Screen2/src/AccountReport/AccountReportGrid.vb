' Shows trading statistics for one account or a list of accounts in a grid, with two switchable
' layouts: one row per position report, or one row per trade report. Setting Account or Accounts
' collects each account's report and subscribes to its update events. The handlers only raise
' flags, and the refresh timer later rebuilds every row. Rows are plain object arrays whose slots
' follow the two column-index enums, so each column's data index, each array slot and each
' cell-style case must agree. A split tool button remembers the last export action (print, PDF,
' clipboard, Excel) and saves it with the grid and display settings.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.Settings
Imports System.Xml

Namespace AccountReport
''' <summary>
''' Docked grid control for account reports; also implements ISettings so its layout, display
''' configuration and chosen export tool can be saved to and restored from an XML node.
''' </summary>
Public Class AccountReportGrid
    Inherits ctlCoreBase
    Implements DALLEDEX.APIPlus.ISettings

    'AccountReport Grid
    Public Enum PRColDataIndex
        ''' <summary>
        ''' Each value is a slot in the row array built by PositionReportToArray and the data index
        ''' given to AddColumn for the Position layout; the order here must match that array's
        ''' initializer, so inserting a value means shifting every later slot there too.
        ''' </summary>
        AccountName = 0
        Account = 1
        Market = 2
        AvgLoss = 3
        AvgPLPerTrade = 4
        AvgTradeDuration = 5
        AvgWin = 6
        ''' <summary>
        ''' Raw fraction times 100, kept in the row so cell styling can read it; no column is
        ''' created for this slot, only for the formatted LongPercentWinDisplay.
        ''' </summary>
        LongPercentWin = 7
        LongPercentWinDisplay = 8
        LongTrades = 9
        PL = 10
        PLNet = 11
        FeesAndCommissions = 12
        ''' <summary>
        ''' Like LongPercentWin, a raw slot with no column of its own; ShortPercentWinDisplay holds
        ''' the text shown.
        ''' </summary>
        ShortPercentWin = 13
        ShortPercentWinDisplay = 14
        ShortTrades = 15
        TotalBreakevenTrades = 16
        TotalContracts = 17
        TotalLosingTrades = 18
        TotalPerWinDisplay = 19
        TotalTrades = 20
        TotalWinningTrades = 21
        WLRatioDecContractsDisplay = 22
        WLRatioDecTradesDisplay = 23
        WLRatioContractsDisplay = 24
        WLRatioTradesDisplay = 25
        AvgTradeDurationWin = 26
        AvgTradeDurationLoss = 27
        MaxConsecutiveWin = 28
        MaxConsecutiveLoss = 29
    End Enum

    ''' <summary>
    ''' Position and Trade names double as grid layout names through ToString, so renaming a member
    ''' breaks the layout lookup in SetView and the check in the Load handler; Undefined has no
    ''' layout.
    ''' </summary>
    Public Enum ReportViewType
        Undefined
        Position
        Trade
    End Enum

    'Trade View Grid
    Public Enum TRColDataIndex
        ''' <summary>
        ''' Slots of the row array built by TradeReportToArray and the data indexes of the Trade
        ''' layout columns; the initializer there lists values in exactly this order.
        ''' </summary>
        AccountName = 0
        Account = 1
        Market = 2
        Duration = 3
        PL = 4
        OpenTime = 5
        OpenDate = 6
        OpenPrice = 7
        OpenVolume = 8
        CloseTime = 9
        CloseDate = 10
        ClosePrice = 11
        CloseVolume = 12
        ''' <summary>
        ''' OpenCloseDisplay and the two SortLevel slots are the keys used by Sort for the Trade
        ''' layout.
        ''' </summary>
        OpenCloseDisplay = 13
        Side = 14
        SortLevel1 = 15
        SortLevel2 = 16
    End Enum

    ''' <summary>
    ''' moAccount and moAccounts are mutually exclusive: each property setter clears the other
    ''' field, so at most one source is active.
    ''' </summary>
    Private moAccount As APIPlus.Account
    Private moAccounts As ArrayList
    ''' <summary>
    ''' Account reports currently shown and subscribed to; RefreshGrid walks this list, and the
    ''' handler add and remove routines use it to attach and detach update events.
    ''' </summary>
    Private moAccountReports As ArrayList
    ''' <summary>
    ''' Dirty flags set by the report update events and cleared by the refresh timer after it
    ''' rebuilds the grid.
    ''' </summary>
    Private mblnTradeRefresh As Boolean
    Private mblnPositionRefresh As Boolean


    ''' <summary>
    ''' Starts as Position so the grid has a layout before the Load handler checks one of the view
    ''' boxes.
    ''' </summary>
    Private meReportView As ReportViewType = ReportViewType.Position
    ''' <summary>
    ''' The display configuration is built with a reference to this control; LoadSettings and
    ''' SaveSettings round-trip it and the properties dialog edits it.
    ''' </summary>
    Private moDisplayConfig As New Properties.Config.DisplayConfig(Me)
    ''' <summary>
    ''' Receives the selected layout's columns in SetView so the properties dialog edits the columns
    ''' of the active view.
    ''' </summary>
    Private moColumnConfig As New Config.ColumnConfig
    Private moBestFitController As MenuControllerBestFitColumns


    ''' <summary>
    ''' Builds the grid, the toolbar and both column layouts up front, so later view switches only
    ''' select a layout by name instead of creating columns.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.SuspendLayout() 'PerfGrid requires all columns and rows are loaded before unfreezing.
        ' A failure in any setup step is traced and skipped, so the later steps in this block do
        ' not run but the control is still created.
        Try
            InitGrid()
            InitTools()
            CreateColumns(ReportViewType.Position)
            CreateColumns(ReportViewType.Trade)

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
        Me.ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Raised with the text from GetViewDescription whenever the account source or the view
    ''' changes, so a host can title its tab.
    ''' </summary>
    Public Event ViewDescription(ByVal pstrDescription As String)

    ''' <summary>
    ''' Chooses the starting view from the layout restored by LoadSettings: Trade if that layout is
    ''' named Trade, otherwise Position. Checking a box fires its CheckedChanged handler, which runs
    ''' SetView and builds the rows.
    ''' </summary>
    Private Sub AccountReportGrid_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            Me.SuspendLayout()

            If Not pgAccountReport.SelectedGridLayout Is Nothing Then
                If pgAccountReport.SelectedGridLayout.LayoutName = ReportViewType.Trade.ToString() Then
                    tscbTradeReport.Checked = True
                Else
                    tscbPositionReport.Checked = True
                End If
            Else
                tscbPositionReport.Checked = True
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        Finally
            Me.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Applies fixed grid behavior and style options, then attaches the best-fit column controller
    ''' to the grid and its context menu.
    ''' </summary>
    Private Sub InitGrid()
        Try
            With pgAccountReport
                .AsyncMode = DALLEDEX.T4Grid.AsyncMode.[Default]

                .SelectionMode = CType(0, DALLEDEX.T4Grid.SelectionMode)
                .DefaultGridStyles.SelectedRow.StyleFlags = DALLEDEX.T4Grid.StyleFlags.None
                .AutoSizeOnFontChange = CType(-1, DALLEDEX.T4Grid.BestFitType)
                .DefaultGridStyles.Grid.AllMargins = 2
                ' Limits best-fit column sizing to 10 rows.
                .BestFitMaxRows = 10
                .AutoSizeRowHeights = True
                .GroupMode = DALLEDEX.T4Grid.GroupMode.[Default]
                .Dock = DockStyle.Fill
                .EditMode = DALLEDEX.T4Grid.EditMode.[Default]
                .FocusMode = DALLEDEX.T4Grid.FocusMode.[Default]
                .WrapRowFocus = True

                ' Pushes the style changes made above to the grid.
                .UpdateStyle()
            End With

            moBestFitController = New MenuControllerBestFitColumns(pgAccountReport, mnuContext)
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets toolbar tooltips, images and renderers and rebuilds the export tool list; it is public
    ''' and also rerun from OnThemeChanged so images and renderers follow the current theme.
    ''' </summary>
    Public Sub InitTools()
        Try

            tsTools.ShowItemToolTips = False
            tsbProperties.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Properties")
            tsbProperties.AutoToolTip = True

            tsbQuickSort.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Sort Descending By Order Submission Time")
            tsbQuickSort.AutoToolTip = True

            tsbProperties.ImageResource = PngResource.cog_edit
            tsbQuickSort.ImageResource = PngResource.page_white_stack

            ' The toolbar, the split button's drop-down and the context menu each get their own
            ' renderer from StandardRenderer.
            tsTools.Renderer = StandardRenderer.DefaultRenderer()

            tssbTools.DropDown.Renderer = StandardRenderer.DefaultRenderer()
            CreateToolList()

            mnuContext.Renderer = StandardRenderer.DefaultRenderer()

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Reapplies the toolbar on theme change, but not while the control is being disposed, when its
    ''' child items may already be gone.
    ''' </summary>
    Protected Overrides Sub OnThemeChanged(ByVal sendsender As Object, ByVal e As System.EventArgs)
        MyBase.OnThemeChanged(sendsender, e)

        If Not Me.Disposing Then
            Try
                InitTools()
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the export drop-down from scratch; the Clear at the start keeps reruns from
    ''' InitTools from adding duplicate items. Each item's Name (Print, PDF, Copy, Excel) is the key
    ''' ToolClick switches on and the value saved as the Tool attribute.
    ''' </summary>
    Private Sub CreateToolList()
        Try
            tssbTools.DropDownItems.Clear()

            ' One 10-point font in the control's font family is shared by every drop-down item.
            Dim newFont As Font = New Font(Me.Font.FontFamily, 10)

            Dim newButton As DALLEDEX.APIPlus.ToolStripBetterMenuItem = Nothing

            newButton = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType, "Print"), PngResource.printer_color, AddressOf ToolClick)
            newButton.Name = "Print"
            newButton.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print")
            newButton.AutoToolTip = True
            newButton.ImageScaling = ToolStripItemImageScaling.None
            newButton.Height = 20
            newButton.Font = newFont

            newButton = tssbTools.AddItem("Save to PDF", PngResource.file_extension_pdf, AddressOf ToolClick)
            newButton.Name = "PDF"
            newButton.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Save to an Adobe PDF file")
            newButton.AutoToolTip = True

            newButton.ImageScaling = ToolStripItemImageScaling.None
            newButton.Height = 20
            newButton.Font = newFont


            newButton = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType, "Copy to clipboard"), PngResource.page_white_copy, AddressOf ToolClick)
            newButton.Name = "Copy"
            newButton.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Copy to the clipboard")
            newButton.AutoToolTip = True
            newButton.ImageScaling = ToolStripItemImageScaling.None
            newButton.Height = 20
            newButton.Font = newFont

            newButton = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType, "Save to Excel"), PngResource.page_white_excel, AddressOf ToolClick)
            newButton.Name = "Excel"
            newButton.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Save to an Excel spreadsheet file")
            newButton.AutoToolTip = True
            newButton.ImageScaling = ToolStripItemImageScaling.None
            newButton.Height = 20
            newButton.Font = newFont

            ' Each rebuild resets the split button's face and Tag to Print; LoadSettings or
            ' ToolClick later switch it to another tool.
            tssbTools.ImageResource = PngResource.printer_color
            tssbTools.Tag = "Print"
            tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print")
            newButton.AutoToolTip = True
            ' Removing before adding keeps exactly one ButtonClick subscription no matter how many
            ' times this method runs.
            RemoveHandler tssbTools.ButtonClick, AddressOf ToolClick
            AddHandler tssbTools.ButtonClick, AddressOf ToolClick
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Shows the report of one account. The setter stops the timer and detaches events from the old
    ''' reports before replacing the list, since RemoveHandlers_AccountReport walks moAccountReports
    ''' and would otherwise miss them. With Nothing the list becomes Nothing, the timer stays
    ''' stopped and the grid is cleared.
    ''' </summary>
    Public Property Account() As DALLEDEX.APIPlus.Account
        Get
            Account = moAccount
        End Get
        Set(ByVal Value As DALLEDEX.APIPlus.Account)
            Dim newAccountReport As DALLEDEX.APIPlus.AccountReport

            tmrRefresh.Stop()
            RemoveHandlers_AccountReport()
            moAccounts = Nothing
            moAccount = Value

            If Not moAccount Is Nothing Then
                moAccountReports = New ArrayList

                newAccountReport = moAccount.Report()
                ' An account without a report leaves an empty list; the grid then shows no rows,
                ' but the timer still runs.
                If Not newAccountReport Is Nothing Then moAccountReports.Add(newAccountReport)

                AddHandlers_AccountReport()
                tmrRefresh.Start()
            Else
                moAccountReports = Nothing
            End If
            ' The rebuild and the description update run for both branches, so the grid and the
            ' title always reflect the new source.
            RefreshGrid()

            RaiseEvent ViewDescription(GetViewDescription)
        End Set
    End Property

    ''' <summary>
    ''' Shows the reports of several accounts together. Nothing and an empty list behave the same:
    ''' no reports, timer stopped, grid cleared. Null entries, and accounts without a report, are
    ''' skipped, so the report list can be shorter than the account list.
    ''' </summary>
    Public Property Accounts() As System.Collections.ArrayList
        Get
            Return moAccounts
        End Get
        Set(ByVal Value As System.Collections.ArrayList)
            Dim newAcct As DALLEDEX.APIPlus.Account
            Dim newAccountReport As DALLEDEX.APIPlus.AccountReport

            tmrRefresh.Stop()
            RemoveHandlers_AccountReport()
            moAccount = Nothing
            moAccounts = Value

            If Not moAccounts Is Nothing AndAlso moAccounts.Count > 0 Then
                moAccountReports = New ArrayList

                For index As Integer = 0 To moAccounts.Count - 1
                    newAcct = moAccounts(index)
                    If Not newAcct Is Nothing Then
                        newAccountReport = newAcct.Report
                        If Not newAccountReport Is Nothing Then
                            moAccountReports.Add(newAccountReport)
                        End If
                    End If
                Next
                AddHandlers_AccountReport()
                tmrRefresh.Start()
            Else
                moAccountReports = Nothing
            End If
            RefreshGrid()

            ' GetViewDescription reads only moAccount, which this setter cleared, so in
            ' multi-account mode the description carries no account number.
            RaiseEvent ViewDescription(GetViewDescription)
        End Set
    End Property

    ''' <summary>
    ''' Subscribes to both update events of every report in the list; always paired with
    ''' RemoveHandlers_AccountReport on the same list to avoid duplicate or leaked subscriptions.
    ''' </summary>
    Private Sub AddHandlers_AccountReport()
        Dim newAccountReport As APIPlus.AccountReport

        If Not moAccountReports Is Nothing AndAlso moAccountReports.Count > 0 Then
            For index As Integer = 0 To moAccountReports.Count - 1
                newAccountReport = moAccountReports(index)
                If Not newAccountReport Is Nothing Then
                    AddHandler newAccountReport.PositionReportUpdate, AddressOf OnPositionReportUpdate
                    AddHandler newAccountReport.TradeReportUpdate, AddressOf OnTradeReportUpdate
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Detaches the same two handlers from every report still in the list; it must run before the
    ''' list is replaced.
    ''' </summary>
    Private Sub RemoveHandlers_AccountReport()
        Dim newAccountReport As APIPlus.AccountReport

        If Not moAccountReports Is Nothing AndAlso moAccountReports.Count > 0 Then
            For index As Integer = 0 To moAccountReports.Count - 1
                newAccountReport = moAccountReports(index)
                If Not newAccountReport Is Nothing Then
                    RemoveHandler newAccountReport.PositionReportUpdate, AddressOf OnPositionReportUpdate
                    RemoveHandler newAccountReport.TradeReportUpdate, AddressOf OnTradeReportUpdate
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only marks the position view dirty; the grid is rebuilt later on the timer tick, so a burst
    ''' of updates costs one rebuild.
    ''' </summary>
    Private Sub OnPositionReportUpdate(ByVal poAR As APIPlus.AccountReport, ByVal poPR As APIPlus.PositionReport)
        mblnPositionRefresh = True
    End Sub

    ''' <summary>
    ''' Only marks the trade view dirty. Either flag rebuilds whichever view is active.
    ''' </summary>
    Private Sub OnTradeReportUpdate(ByVal poAR As DALLEDEX.APIPlus.AccountReport, ByVal poPR As DALLEDEX.APIPlus.PositionReport, ByVal poTradeReport As DALLEDEX.APIPlus.TradeReport)
        mblnTradeRefresh = True
    End Sub

    ''' <summary>
    ''' Restores display configuration, then grid layouts, then the remembered export tool. A
    ''' missing Tool attribute defaults to Print, and an unknown name falls back to the Print item.
    ''' Display settings are then reapplied so fonts and toolbar height match the restored
    ''' configuration.
    ''' </summary>
    Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements DALLEDEX.APIPlus.ISettings.LoadSettings
        DALLEDEX.T4Grid.Configuration.ConfigUtil.RestoreConfigSettings(moDisplayConfig, poNode, False, T4Grid.Configuration.ConfigContext.Default)

        ' A grid that already uses a local font forces the local-font flag on before the
        ' compatibility helper runs.
        If pgAccountReport.IsLocalFont Then
            moDisplayConfig.LocalFont = True
        End If
        pgAccountReport.SetLocalFontCompatabilityHelper(moDisplayConfig)
        pgAccountReport.LoadSettings(poNode)

        Dim newTool As APIPlus.ToolStripBetterMenuItem
        Dim strToolName As String
        strToolName = GetAttribute(poNode, "Tool", "Print")
        ' DropDownItems is indexed by item Name, which is why the names set in CreateToolList must
        ' match the saved values.
        newTool = TryCast(tssbTools.DropDownItems(strToolName), APIPlus.ToolStripBetterMenuItem)

        If newTool Is Nothing Then
            newTool = TryCast(tssbTools.DropDownItems("Print"), APIPlus.ToolStripBetterMenuItem)
        End If

        If Not newTool Is Nothing Then
            tssbTools.ImageResource = newTool.ImageResource
            tssbTools.Tag = newTool.Name
            tssbTools.ToolTipText = newTool.ToolTipText
            tssbTools.AutoToolTip = True
        End If

        'Reapply display settings
        OnCoreSettingsChanged(DefaultSettings.SettingType.Display)

    End Sub

    ''' <summary>
    ''' Saves the grid layouts and display configuration, and writes the Tool attribute only when
    ''' the chosen tool is not Print, because LoadSettings treats a missing attribute as Print.
    ''' </summary>
    Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements DALLEDEX.APIPlus.ISettings.SaveSettings
        pgAccountReport.SaveSettings(poNode, False)
        DALLEDEX.T4Grid.Configuration.ConfigUtil.SaveConfigSettings(moDisplayConfig, poNode, False, False, T4Grid.Configuration.ConfigContext.Default, True)

        If Not tssbTools.Tag Is Nothing AndAlso CStr(tssbTools.Tag) <> "Print" Then
            SaveAttribute(poNode, "Tool", CStr(tssbTools.Tag))
        End If

    End Sub

    ''' <summary>
    ''' SettingType is a bit set; only a change that includes the Display bit resizes the toolbar
    ''' font and height and rebuilds the rows, so column formats and colors pick up the new
    ''' settings.
    ''' </summary>
    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As T4Screen2.Settings.DefaultSettings.SettingType)
        MyBase.OnCoreSettingsChanged(SettingType)

        If (SettingType And DefaultSettings.SettingType.Display) = DefaultSettings.SettingType.Display Then

            Dim newFont As Font = New Font(tsTools.Font.FontFamily, CType(SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize, Single), SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)
            tsTools.Font = newFont

            ' Both preferred sizes are measured against an 800 by 800 limit.
            Dim sizePositionReport As Size = tscbPositionReport.GetPreferredSize(New Size(800, 800))
            Dim sizeProperties As Size = tsbProperties.GetPreferredSize(New Size(800, 800))

            ' Minimum toolbar height is the larger of the position checkbox's and the properties
            ' button's preferred heights plus their top and bottom margins. For example, heights
            ' 22 and 20 with margins 1 and 2 give max(24, 22) = 24.
            Dim intHeight As Integer = Math.Max((sizePositionReport.Height + tscbPositionReport.Margin.Top + tscbPositionReport.Margin.Bottom), (sizeProperties.Height + tsbProperties.Margin.Top + tsbProperties.Margin.Bottom))
            tsTools.MinimumSize = New Size(800, intHeight)

            APIPlus.ThemeController.ApplyThemeToTip(ttTips)

            RefreshGrid()
        End If
    End Sub

    ''' <summary>
    ''' Dispatches one report to the row builder of the current view; with Undefined no rows are
    ''' added.
    ''' </summary>
    Private Sub DisplayAccountReport(ByVal poAR As DALLEDEX.APIPlus.AccountReport)

        Select Case meReportView
            Case ReportViewType.Position
                DisplayPositionReports(poAR)
            Case ReportViewType.Trade
                DisplayTradeReports(poAR)
        End Select
    End Sub

    ''' <summary>
    ''' Adds one grid row per position report that has an account and a position with orders and
    ''' data. Positions failing any check are skipped silently, and an exception stops the rest of
    ''' this report's rows but is only traced.
    ''' </summary>
    Private Sub DisplayPositionReports(ByVal poAR As DALLEDEX.APIPlus.AccountReport)

        Dim newPositionReport As DALLEDEX.APIPlus.PositionReport
        Dim objRowArray As Object()

        Try

            'Add Position Reports
            If Not poAR Is Nothing AndAlso poAR.PositionReports.Count > 0 Then
                For intPR As Integer = 0 To poAR.PositionReports.Count - 1
                    newPositionReport = poAR.PositionReports(intPR)

                    If Not poAR Is Nothing AndAlso _
                    Not poAR.Account Is Nothing AndAlso _
                    Not newPositionReport Is Nothing AndAlso _
                    Not newPositionReport.Position Is Nothing AndAlso _
                    Not newPositionReport.Position.Orders Is Nothing AndAlso _
                    newPositionReport.Position.HasData Then

                        objRowArray = PositionReportToArray(poAR, newPositionReport)

                        pgAccountReport.AddRow(objRowArray)
                    End If
                Next
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The array is preallocated with the enum count, 30 slots here, so even when the guard fails
    ''' or a read throws, a full-length array of Nothing values is returned. On success it is
    ''' replaced by an initializer whose order must match PRColDataIndex.
    ''' </summary>
    Private Function PositionReportToArray(ByVal poAR As DALLEDEX.APIPlus.AccountReport, ByVal poPR As DALLEDEX.APIPlus.PositionReport) As Object()
        Dim objRowArray([Enum].GetValues(GetType(PRColDataIndex)).Length - 1) As Object

        Try
            If Not poAR Is Nothing AndAlso Not poAR.Account Is Nothing AndAlso Not poPR Is Nothing Then
                With poPR.Display
                    Dim strLongPercentWin As String = ""
                    Dim strShortPercentWin As String = ""
                    Dim strTotalPercentWin As String = ""
                    ' A value above -1 is shown as a percentage with two decimals, for example
                    ' 0.625 becomes 62.50; -1 or below leaves the text empty, while the raw slot
                    ' still receives the value times 100.
                    If .LongPercentWin > -1 Then strLongPercentWin = String.Format("{0:F2}", (.LongPercentWin * 100))
                    If .ShortPercentWin > -1 Then strShortPercentWin = String.Format("{0:F2}", (.ShortPercentWin * 100))
                    If .TotalPerWin > -1 Then strTotalPercentWin = String.Format("{0:F2}", .TotalPerWin * 100)

                    ' Slot order follows PRColDataIndex: name 0, account number 1, market 2, and
                    ' so on through MaxConsecutiveLoss at 29.
                    objRowArray = New Object() {poAR.Account.Display.Name(), _
                                                poAR.Account.AccountNumber, _
                                                .Market, _
                                                .AvgLoss, _
                                                .AvgPLPerTrade, _
                                                .AvgTradeDuration, _
                                                .AvgWin, _
                                                (.LongPercentWin * 100), _
                                                strLongPercentWin, _
                                                .LongTrades, _
                                                .PL, _
                                                .NetPL, _
                                                .FeesAndCommissions, _
                                                (.ShortPercentWin * 100), _
                                                strShortPercentWin, _
                                                .ShortTrades, _
                                                .TotalBreakevenTrades, _
                                                .TotalContracts, _
                                                .TotalLosingTrades, _
                                                strTotalPercentWin, _
                                                .TotalTrades, _
                                                .TotalWinningTrades, _
                                                .WLRatioDecContracts(), _
                                                .WLRatioDecTrades(), _
                                                .WLRatioContracts(), _
                                                .WLRatioTrades(), _
                                                .AvgTradeDurationWin(), _
                                                .AvgTradeDurationLoss(), _
                                                .MaxConsecutiveWin, _
                                                .MaxConsecutiveLoss _
                                                }
                End With
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try

        Return objRowArray
    End Function

    ''' <summary>
    ''' Adds one row per trade report under every position report that has a position with orders
    ''' and data. The Position layout's rows are not included; only trades appear.
    ''' </summary>
    Private Sub DisplayTradeReports(ByVal poAR As DALLEDEX.APIPlus.AccountReport)

        Dim newPositionReport As DALLEDEX.APIPlus.PositionReport
        Dim newTradeReport As DALLEDEX.APIPlus.TradeReport

        Try
            If Not poAR Is Nothing AndAlso poAR.PositionReports.Count > 0 Then

                For intPR As Integer = 0 To poAR.PositionReports.Count - 1
                    newPositionReport = poAR.PositionReports(intPR)

                    If Not newPositionReport Is Nothing AndAlso Not newPositionReport.Position Is Nothing AndAlso Not newPositionReport.Position.Orders Is Nothing AndAlso newPositionReport.Position.HasData Then
                        If Not poAR Is Nothing AndAlso Not poAR.Account Is Nothing Then

                            ' A position report with no trade reports adds no rows.
                            For intTR As Integer = 0 To newPositionReport.TradeReports.Count - 1
                                newTradeReport = newPositionReport.TradeReports(intTR)

                                Dim objRowArray([Enum].GetValues(GetType(TRColDataIndex)).Length - 1) As Object
                                objRowArray = TradeReportToArray(poAR, newPositionReport, newTradeReport)

                                pgAccountReport.AddRow(objRowArray)
                            Next
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a trade row ordered like TRColDataIndex. The preallocated 17-slot array is returned
    ''' unchanged if the guard fails or a read throws.
    ''' </summary>
    Private Function TradeReportToArray(ByVal poAR As DALLEDEX.APIPlus.AccountReport, ByVal poPR As DALLEDEX.APIPlus.PositionReport, ByVal poTR As DALLEDEX.APIPlus.TradeReport) As Object()
        Dim objRowArray([Enum].GetValues(GetType(TRColDataIndex)).Length - 1) As Object

        Try
            If Not poAR Is Nothing AndAlso Not poAR.Account Is Nothing AndAlso Not poPR Is Nothing AndAlso Not poTR Is Nothing Then

                ' OpenTime and CloseTime each fill two slots; the Time and Date columns format the
                ' same value differently ("{0:h:mm:ss tt}" versus "{0:d MMM yyyy}").
                objRowArray = New Object() {poAR.Account.Display.Name(), _
                poAR.Account.AccountNumber, _
                poPR.Display.Market, _
                poTR.Display.Duration, _
                poTR.Display.PL, _
                poTR.Display.OpenTime, _
                poTR.Display.OpenTime, _
                poTR.Display.OpenPrice, _
                poTR.Display.OpenVolume, _
                poTR.Display.CloseTime, _
                poTR.Display.CloseTime, _
                poTR.Display.ClosePrice, _
                poTR.Display.CloseVolume, _
                poTR.Display.OpenClose, _
                poTR.Display.Side, _
                poTR.SortLevel1, _
                poTR.SortLevel2 _
                }
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try

        Return objRowArray
    End Function

    ''' <summary>
    ''' Applies the default sort for the current view and scrolls to the top if any rows are
    ''' visible.
    ''' </summary>
    Private Sub tsbQuickSort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbQuickSort.Click
        Sort()
        If pgAccountReport.Rows.VisibleRows.Count > 0 Then
            pgAccountReport.ScrollToVerticalPosition(0)
        End If
    End Sub

    ''' <summary>
    ''' Default sort per view: Position sorts ascending by account name. Trade sorts descending on
    ''' SortLevel1, OpenCloseDisplay and SortLevel2 in that order; the first call passes False as
    ''' the third argument and the next two pass True.
    ''' </summary>
    Private Sub Sort()
        Select Case meReportView
            Case ReportViewType.Position
                ' Columns are looked up by the enum name, which is the key CreateColumns gave
                ' them.
                pgAccountReport.SortColumn(pgAccountReport.SelectedGridLayout.Columns.Item(PRColDataIndex.AccountName.ToString), DALLEDEX.T4Grid.SortDirection.Asc)
            Case ReportViewType.Trade
                pgAccountReport.SortColumn(pgAccountReport.SelectedGridLayout.Columns.Item(TRColDataIndex.SortLevel1.ToString), DALLEDEX.T4Grid.SortDirection.Desc, False)
                pgAccountReport.SortColumn(pgAccountReport.SelectedGridLayout.Columns.Item(TRColDataIndex.OpenCloseDisplay.ToString), DALLEDEX.T4Grid.SortDirection.Desc, True)
                pgAccountReport.SortColumn(pgAccountReport.SelectedGridLayout.Columns.Item(TRColDataIndex.SortLevel2.ToString), DALLEDEX.T4Grid.SortDirection.Desc, True)
        End Select
    End Sub

    ''' <summary>
    ''' Opens the properties panel through the parent form, anchored at the button's screen
    ''' position, with both the display and column configurations; nothing happens if the parent is
    ''' not a frmCore.
    ''' </summary>
    Private Sub tsbProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbProperties.Click
        Dim frm As frmCore = TryCast(Me.ParentForm, frmCore)
        If Not frm Is Nothing Then
            frm.DisplayProperties(tsTools.PointToScreen(tsbProperties.Bounds.Location), tsbProperties.Bounds.Size, pgAccountReport, New DALLEDEX.T4Grid.Configuration.IConfigurable() {moDisplayConfig, moColumnConfig})
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds at most once per tick, and only when an update arrived and the control is visible;
    ''' while hidden the flags stay set, so the rebuild happens on the first tick after it becomes
    ''' visible again.
    ''' </summary>
    Private Sub tmrRefresh_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrRefresh.Tick
        If (mblnPositionRefresh = True OrElse mblnTradeRefresh = True) AndAlso Not Me Is Nothing AndAlso Me.Visible Then
            RefreshGrid()
            mblnPositionRefresh = False
            mblnTradeRefresh = False
        End If
    End Sub

    ''' <summary>
    ''' The two view checkboxes act as a pair: checking one unchecks the other and switches the
    ''' view. An uncheck does nothing here, so the unchecked box's handler does not run SetView a
    ''' second time.
    ''' </summary>
    Private Sub tscbPositionReport_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tscbPositionReport.CheckedChanged
        If tscbPositionReport.Checked Then
            If tscbTradeReport.Checked = True Then
                tscbTradeReport.Checked = False
            End If

            meReportView = ReportViewType.Position
            SetView()
        End If
    End Sub

    ''' <summary>
    ''' Mirror of the position handler for the Trade view.
    ''' </summary>
    Private Sub tscbTradeReport_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tscbTradeReport.CheckedChanged
        If tscbTradeReport.Checked Then
            If tscbPositionReport.Checked = True Then
                tscbPositionReport.Checked = False
            End If

            meReportView = ReportViewType.Trade
            SetView()
        End If
    End Sub

    ''' <summary>
    ''' Switches to the layout named after the current view, points the column configuration at its
    ''' columns, clears any row filter and rebuilds. The default sort is applied only when the
    ''' layout has no sorted columns, so a user's saved sort survives the switch.
    ''' </summary>
    Private Sub SetView()
        Me.SuspendLayout()
        pgAccountReport.BeginUpdate()

        Try
            pgAccountReport.SetGridLayout(meReportView.ToString)
            moColumnConfig.SetLayoutColumns(pgAccountReport.SelectedGridLayout.Columns)

            pgAccountReport.SetRowFilter(Nothing)

            RefreshGrid()

            ' Checked after RefreshGrid, so Sort runs on the freshly loaded rows.
            If pgAccountReport.SelectedGridLayout.SortedColumns.Count = 0 Then
                Sort()
            End If
            pgAccountReport.ClearSelection()
            pgAccountReport.ClearFocus()

            RaiseEvent ViewDescription(GetViewDescription)

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        Finally
            ' Update and layout suspension are always ended, even after an exception, so the grid
            ' does not stay frozen.
            pgAccountReport.EndUpdate()
            Me.ResumeLayout()
        End Try
    End Sub

    ''' <summary>
    ''' Returns Position or Trade from whichever view box is checked, or an empty string when
    ''' neither is.
    ''' </summary>
    Public Function GetTabDisplay() As String
        Dim strTabName As String = ""
        Try
            If tscbPositionReport.Checked = True Then
                strTabName = "Position"
            ElseIf tscbTradeReport.Checked = True Then
                strTabName = "Trade"
            End If
            Return strTabName
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
        Return strTabName
    End Function

    ''' <summary>
    ''' Builds the tab title as "view - Account Report", with " - account number" appended only when
    ''' a single account is set, for example "Trade - Account Report - 1001". On error it returns an
    ''' empty string.
    ''' </summary>
    Private Function GetViewDescription() As String
        Try
            Dim strTabDisplay As String = GetTabDisplay()
            Dim strAcct As String = ""
            If Not moAccount Is Nothing Then strAcct = moAccount.AccountNumber

            Dim strAccountReport As String = ResourceManager.GetResourceString(Me.GetType, "Account Report")
            If strAcct <> "" Then
                Return String.Format("{0} - {1} - {2}", strTabDisplay, strAccountReport, strAcct)
            Else
                Return String.Format("{0} - {1}", strTabDisplay, strAccountReport)
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Full rebuild: clears all rows and re-adds rows from every report for the current view.
    ''' CommitChanges and EndUpdate sit in Finally so a failed rebuild still leaves the grid
    ''' updating.
    ''' </summary>
    Private Sub RefreshGrid()
        Dim newAccountReport As APIPlus.AccountReport

        pgAccountReport.BeginUpdate()
        Try
            pgAccountReport.ClearRows()
            If Not moAccountReports Is Nothing Then
                For index As Integer = 0 To moAccountReports.Count - 1
                    newAccountReport = moAccountReports(index)
                    DisplayAccountReport(newAccountReport)
                Next
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        Finally
            pgAccountReport.CommitChanges()
            pgAccountReport.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Adds the columns for one layout. The first argument names the layout, the second is the
    ''' column key used by Sort, and the third is the row-array slot, which must equal the matching
    ''' enum value. For example, TotalTrades uses slot 20, where PositionReportToArray puts
    ''' .TotalTrades. Column order here is only display order.
    ''' </summary>
    Private Sub CreateColumns(ByVal peReportView As ReportViewType)

        Try

            Select Case peReportView
                Case ReportViewType.Position
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.Account.ToString, 1, ResourceManager.GetResourceString(Me.GetType, "Account"), True, DALLEDEX.T4Grid.TextAlignment.Left, , , 60, , True)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.AccountName.ToString, 0, ResourceManager.GetResourceString(Me.GetType, "Name"), True, DALLEDEX.T4Grid.TextAlignment.Left, , , 60)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.Market.ToString, 2, ResourceManager.GetResourceString(Me.GetType, "Market"), True, DALLEDEX.T4Grid.TextAlignment.Left, , , 120)

                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.TotalTrades.ToString, 20, ResourceManager.GetResourceString(Me.GetType, "Total Trades"), True, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.[Integer], , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.TotalWinningTrades.ToString, 21, ResourceManager.GetResourceString(Me.GetType, "Winning Trades"), True, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.[Integer], , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.TotalLosingTrades.ToString, 18, ResourceManager.GetResourceString(Me.GetType, "Losing Trades"), True, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.[Integer], , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.TotalBreakevenTrades.ToString, 16, ResourceManager.GetResourceString(Me.GetType, "Breakeven Trades"), False, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.[Integer], , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.LongTrades.ToString, 9, ResourceManager.GetResourceString(Me.GetType, "Long Trades"), False, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.[Integer], , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.ShortTrades.ToString, 15, ResourceManager.GetResourceString(Me.GetType, "Short Trades"), False, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.[Integer], , 80)

                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.TotalContracts.ToString, 17, ResourceManager.GetResourceString(Me.GetType, "Total Contracts"), True, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.[Integer], , 80)

                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.TotalPerWinDisplay.ToString, 19, ResourceManager.GetResourceString(Me.GetType, "Total Win %"), True, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.LongPercentWinDisplay.ToString, 8, ResourceManager.GetResourceString(Me.GetType, "Long Win %"), False, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.ShortPercentWinDisplay.ToString, 14, ResourceManager.GetResourceString(Me.GetType, "Short Win %"), False, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)

                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.WLRatioDecTradesDisplay.ToString, 23, ResourceManager.GetResourceString(Me.GetType, "W/L Trades Dec"), False, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.WLRatioDecContractsDisplay.ToString, 22, ResourceManager.GetResourceString(Me.GetType, "W/L Contracts Dec"), False, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.WLRatioTradesDisplay.ToString, 25, ResourceManager.GetResourceString(Me.GetType, "W/L Trades"), True, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.WLRatioContractsDisplay.ToString, 24, ResourceManager.GetResourceString(Me.GetType, "W/L Contracts"), False, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)

                    ' Money columns use the shared price format string, read once here; later
                    ' changes to that setting do not update these columns.
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.AvgPLPerTrade.ToString, 4, ResourceManager.GetResourceString(Me.GetType, "Avg PL Per Trade"), True, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.Price, SharedSettingsHost.Instance.DisplaySettings.PriceFormatString, 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.AvgWin.ToString, 6, ResourceManager.GetResourceString(Me.GetType, "Avg Win"), True, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.Price, SharedSettingsHost.Instance.DisplaySettings.PriceFormatString, 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.AvgLoss.ToString, 3, ResourceManager.GetResourceString(Me.GetType, "Avg Loss"), True, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.Price, SharedSettingsHost.Instance.DisplaySettings.PriceFormatString, 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.AvgTradeDuration.ToString, 5, ResourceManager.GetResourceString(Me.GetType, "Avg Trade Duration"), True, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.AvgTradeDurationWin.ToString, 26, ResourceManager.GetResourceString(Me.GetType, "Avg Win Trade Duration"), False, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.AvgTradeDurationLoss.ToString, 27, ResourceManager.GetResourceString(Me.GetType, "Avg Loss Trade Duration"), False, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)

                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.PL.ToString, 10, ResourceManager.GetResourceString(Me.GetType, "P&L"), True, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.Price, SharedSettingsHost.Instance.DisplaySettings.PriceFormatString, 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.PLNet.ToString, 11, ResourceManager.GetResourceString(Me.GetType, "Net P&L"), False, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.Price, SharedSettingsHost.Instance.DisplaySettings.PriceFormatString, 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.FeesAndCommissions.ToString, 12, ResourceManager.GetResourceString(Me.GetType, "Fees and Commissions"), False, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.Price, SharedSettingsHost.Instance.DisplaySettings.PriceFormatString, 80)

                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.MaxConsecutiveWin.ToString, 28, ResourceManager.GetResourceString(Me.GetType, "Max Consecutive Win"), False, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.[Integer], , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, PRColDataIndex.MaxConsecutiveLoss.ToString, 29, ResourceManager.GetResourceString(Me.GetType, "Max Consecutive Loss"), False, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.[Integer], , 80)

                Case ReportViewType.Trade
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.Account.ToString, 1, ResourceManager.GetResourceString(Me.GetType, "Account"), True, DALLEDEX.T4Grid.TextAlignment.Left, , , 60, , True)
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.AccountName.ToString, 0, ResourceManager.GetResourceString(Me.GetType, "Name"), True, DALLEDEX.T4Grid.TextAlignment.Left, , , 60)
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.Market.ToString, 2, ResourceManager.GetResourceString(Me.GetType, "Market"), True, DALLEDEX.T4Grid.TextAlignment.Left, , , 120)
                    ' Time and date columns use a DateTime format with an explicit pattern.
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.OpenTime.ToString, 5, ResourceManager.GetResourceString(Me.GetType, "Open Time"), True, , DALLEDEX.T4Grid.FormatType.DateTime, "{0:h:mm:ss tt}", 80)
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.PL.ToString, 4, ResourceManager.GetResourceString(Me.GetType, "P&L"), True, DALLEDEX.T4Grid.TextAlignment.Right, DALLEDEX.T4Grid.FormatType.Price, SharedSettingsHost.Instance.DisplaySettings.PriceFormatString, 80)
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.OpenDate.ToString, 6, ResourceManager.GetResourceString(Me.GetType, "Open Date"), False, , DALLEDEX.T4Grid.FormatType.DateTime, "{0:d MMM yyyy}", 80)
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.OpenPrice.ToString, 7, ResourceManager.GetResourceString(Me.GetType, "Open Price"), True, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.OpenVolume.ToString, 8, ResourceManager.GetResourceString(Me.GetType, "Open Volume"), True, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)

                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.CloseTime.ToString, 9, ResourceManager.GetResourceString(Me.GetType, "Close Time"), False, , DALLEDEX.T4Grid.FormatType.DateTime, "{0:h:mm:ss tt}", 80)
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.CloseDate.ToString, 10, ResourceManager.GetResourceString(Me.GetType, "Close Date"), False, , DALLEDEX.T4Grid.FormatType.DateTime, "{0:d MMM yyyy}", 80)
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.ClosePrice.ToString, 11, ResourceManager.GetResourceString(Me.GetType, "Close Price"), True, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.CloseVolume.ToString, 12, ResourceManager.GetResourceString(Me.GetType, "Close Volume"), True, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.OpenCloseDisplay.ToString, 13, ResourceManager.GetResourceString(Me.GetType, "Open / Closed"), True, , , , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.Side.ToString, 14, ResourceManager.GetResourceString(Me.GetType, "Long / Short"), True, , , , 80)
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.Duration.ToString, 3, ResourceManager.GetResourceString(Me.GetType, "Duration"), False, DALLEDEX.T4Grid.TextAlignment.Right, , , 80)
                    ' The sort-key columns are created like the others so Sort can find them by
                    ' name.
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.SortLevel1.ToString, 15, ResourceManager.GetResourceString(Me.GetType, "Sort Level 1"), False, , DALLEDEX.T4Grid.FormatType.DateTime, "{0:h:mm:ss tt}", 80)
                    pgAccountReport.AddColumn(peReportView.ToString, TRColDataIndex.SortLevel2.ToString, 16, ResourceManager.GetResourceString(Me.GetType, "Sort Level 2"), False, , DALLEDEX.T4Grid.FormatType.DateTime, "{0:h:mm:ss tt}", 80)

            End Select

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Colors cells of the current view. Position: long trade counts and long win percent take the
    ''' buy color, short ones the sell color, with zero counts left uncolored; money columns take
    ''' GetPNZColor of their value. Trade: P&amp;L uses GetPNZColor, and Side is buy-colored when it
    ''' reads LONG in any case, sell-colored otherwise. A conversion failure is traced and the cell
    ''' keeps its default style.
    ''' </summary>
    Private Sub pgAccountReport_CustomCellStyle(ByVal sender As Object, ByVal e As DALLEDEX.T4Grid.CustomCellStyleEventArgs) Handles pgAccountReport.CustomCellStyle
        Try
            If meReportView = ReportViewType.Position Then
                ' DataIndex is the slot given in CreateColumns, so these cases compare it directly
                ' with the enum values.
                Select Case e.Column.DataIndex
                    Case PRColDataIndex.LongTrades     ' Long Trades
                        If CDbl(e.Row(e.Column.DataIndex)) <> 0 Then e.Style.ForeColor = APIPlus.Theme.Instance.Styles.BuyOrderDisplay.FontColor
                    Case PRColDataIndex.LongPercentWinDisplay ' Long Win %
                        Dim dblLongPercentWin As Double = CDbl(e.Row(PRColDataIndex.LongPercentWin))
                        e.Style.ForeColor = APIPlus.Theme.Instance.Styles.BuyOrderDisplay.FontColor
                    Case PRColDataIndex.ShortTrades
                        If CDbl(e.Row(e.Column.DataIndex)) <> 0 Then e.Style.ForeColor = APIPlus.Theme.Instance.Styles.SellOrderDisplay.FontColor
                    Case PRColDataIndex.ShortPercentWinDisplay
                        Dim dblShortPercentWin As Double = CDbl(e.Row(PRColDataIndex.ShortPercentWin))
                        e.Style.ForeColor = APIPlus.Theme.Instance.Styles.SellOrderDisplay.FontColor
                    Case PRColDataIndex.AvgPLPerTrade, PRColDataIndex.PL, PRColDataIndex.PLNet ' Avg PL Per Trade, PL and Net PL
                        e.Style.ForeColor = GetPNZColor(CDbl(e.Row(e.Column.DataIndex)))
                    Case PRColDataIndex.AvgLoss, PRColDataIndex.AvgWin
                        e.Style.ForeColor = GetPNZColor(CDbl(e.Row(e.Column.DataIndex)))
                End Select
            ElseIf meReportView = ReportViewType.Trade Then
                Select Case e.Column.DataIndex
                    Case TRColDataIndex.PL
                        e.Style.ForeColor = GetPNZColor(CDbl(e.Row(e.Column.DataIndex)))
                    Case TRColDataIndex.Side
                        Dim strOpenCloseLongShort As String = CStr(e.Row(e.Column.DataIndex))
                        If UCase(strOpenCloseLongShort) = "LONG" Then
                            e.Style.ForeColor = APIPlus.Theme.Instance.Styles.BuyOrderDisplay.FontColor
                        Else
                            e.Style.ForeColor = APIPlus.Theme.Instance.Styles.SellOrderDisplay.FontColor
                        End If
                End Select
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' A drop-down item click first makes that item the split button's current tool by copying its
    ''' name, tooltip and image. A click on the split button itself skips that and reruns the stored
    ''' tool. Either way the action is then chosen from the Tag.
    ''' </summary>
    Private Sub ToolClick(ByVal sender As Object, ByVal e As EventArgs)
        Try

            If Not TypeOf (sender) Is ToolStripSplitButton Then
                Dim item As APIPlus.ToolStripBetterMenuItem = CType(sender, APIPlus.ToolStripBetterMenuItem)
                tssbTools.Tag = item.Name
                tssbTools.ToolTipText = item.ToolTipText
                tssbTools.AutoToolTip = True
                tssbTools.ImageResource = item.ImageResource
            End If


            Select Case CStr(tssbTools.Tag)
                Case "Print"
                    pgAccountReport.PrintDialog(Me.ParentForm, Me.PointToScreen(New Point(tssbTools.Bounds.X, tssbTools.Bounds.Y + tssbTools.Bounds.Height)))
                Case "Copy"
                    ' Copy and Excel label the output with the text of the checked view box, using
                    ' Position unless Trade is checked; PDF gets no report type.
                    Dim reportType As String = tscbPositionReport.Text
                    If tscbTradeReport.Checked Then reportType = tscbTradeReport.Text

                    modGlobal.GridToClipboard(pgAccountReport, Me.ParentForm, ResourceManager.GetResourceString(Me.GetType, "Account Report"), reportType)

                Case "Excel"
                    Dim reportType As String = tscbPositionReport.Text
                    If tscbTradeReport.Checked Then reportType = tscbTradeReport.Text

                    OpenXMLUtil.GridToExcel(pgAccountReport, Me.ParentForm, ResourceManager.GetResourceString(Me.GetType, "Account Report"), reportType)


                Case "PDF"
                    modGlobal.GridToPDF(pgAccountReport, Me.ParentForm, ResourceManager.GetResourceString(Me.GetType, "Account Report"))
            End Select

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps every toolbar item at the position checkbox's height when the toolbar resizes, so
    ''' buttons and checkboxes line up.
    ''' </summary>
    Private Sub tsTools_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsTools.SizeChanged
        For Each item As ToolStripItem In tsTools.Items
            If item.Height <> tscbPositionReport.Height Then
                item.Height = tscbPositionReport.Height
            End If
        Next
    End Sub
End Class
End Namespace
