' Runs a board that lists the markets a snapshot manager reports for a user-chosen set of
' contracts, keeps those rows current, and lets the user trade, save or model them from clicks and
' a context menu. Contracts arrive through the picker button, saved settings or LoadContract, and
' each one is registered with the SnapshotManager. Its DataUpdate and DataRemoved events then push
' rows into and out of pgRanking. A shared ViewConfig supplies the row filter and the column
' sorts, which DisplayRefresh applies whenever the view or the shared view list changes. Cell text
' and colours are worked out on each paint from the SnapshotRowData object stored in the row, and
' a half-second timer repaints while last-trade highlights are active.
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Options.GlobalConfig
Imports DALLEDEX.T4Screen2.FastBoard.Snapshot
Imports System.Configuration
Imports System.Reflection
Imports DALLEDEX.T4Screen2.FastBoard.Config
Imports DALLEDEX.T4Screen2.Properties.Config
Imports DALLEDEX.T4Screen2.OptionStrategySolver
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Screen2.OptionSavedStrategy
Imports DALLEDEX.T4Screen2.OptionSheet.EventArgs
Imports System.Linq
Imports DALLEDEX.T4Grid.Configuration


Namespace FastBoard
Partial Public Class FastGrid
    Inherits ctlCoreBase
    Implements ISettings

#Region "Member Variables"
    ''' <summary>
    ''' Contracts in the order they were added. The list persists the filter list, seeds the picker
    ''' and builds the window description, and it is kept in step with moContractDict.
    ''' </summary>
    Private moContractList As New List(Of Contract)
    ''' <summary>
    ''' Keyed by ContractKey, so AddContract and RemoveContract can reject duplicate and unknown
    ''' contracts without scanning moContractList.
    ''' </summary>
    Private moContractDict As New Dictionary(Of String, Contract)
    ''' <summary>
    ''' Source of all row data. Contracts are registered with it, and its DataUpdate and DataRemoved
    ''' events, wired in the constructor, drive every change to the grid rows.
    ''' </summary>
    Private moSnapshotManager As New SnapshotManager
    ''' <summary>
    ''' Menu under the views drop-down button, rebuilt from the shared view list each time ddbViews
    ''' opens.
    ''' </summary>
    Private WithEvents ddmViews As New ToolStripDropDownMenu
    ''' <summary>
    ''' Set while a cell paints a last-trade highlight that is still inside its time window.
    ''' moTimer_Tick clears it and repaints, so the highlight can expire even when no new data
    ''' arrives.
    ''' </summary>
    Private mbRefreshRequired As Boolean = False
    ''' <summary>
    ''' Half-second ticker that updates the row count label and performs the deferred repaints
    ''' requested through mbRefreshRequired.
    ''' </summary>
    Private WithEvents moTimer As Timer
#End Region

#Region "Events"
    ''' <summary>
    ''' Raised after the picker or LoadContract changes the contract set, including when the picker
    ''' is confirmed with the same selection.
    ''' </summary>
    Public Event ContractListUpdated()
    ''' <summary>
    ''' Raised only when moViewConfig is replaced by a different object, not when the same view is
    ''' picked again.
    ''' </summary>
    Public Event ViewChanged()
#End Region

#Region "Member Config Variables"
    ''' <summary>
    ''' Display settings that the properties popup edits and that SaveSettings and LoadSettings
    ''' round-trip through XML.
    ''' </summary>
    Private moDisplayConfig As New DisplayConfig(Me, False)
    Private moColumnConfig As New ColumnConfig()
    ''' <summary>
    ''' Active view, Nothing until the constructor or LoadSettings fetches one. DisplayRefresh,
    ''' SetColumnSort and GetDescription read its members, so it must be set before they run.
    ''' </summary>
    Private moViewConfig As ViewConfig
    ''' <summary>
    ''' Right-click menu for grid rows, filled in InitContextMenu and shown from pgRanking_MouseUp.
    ''' </summary>
    Private WithEvents mnuContextMenu As ContextMenuStrip = New ContextMenuStrip()

    ''' <summary>
    ''' Opens a contract window for the selected rows; mnuContextMenu_Opening disables and relabels
    ''' it when view-only mode is on.
    ''' </summary>
    Private WithEvents mnuTradeContract As ToolStripMenuItem = _
        New ToolStripMenuItem(ResourceManager.GetResourceString(Me.GetType(), "Trade Contract"))
    Private WithEvents mnuSendToSolver As ToolStripMenuItem = _
        New ToolStripMenuItem(ResourceManager.GetResourceString(Me.GetType(), "Send To Solver"))
    Private WithEvents mnuSave As ToolStripMenuItem = _
        New ToolStripMenuItem(ResourceManager.GetResourceString(Me.GetType(), "Save"))
    Private WithEvents mnuTradingSeperator As New ToolStripSeparator
    ''' <summary>
    ''' Submenu rebuilt on every opening, with one item per contract that can get a live model.
    ''' </summary>
    Private WithEvents mnuModelManagement As ToolStripMenuItem = _
        New ToolStripMenuItem(ResourceManager.GetResourceString(Me.GetType(), "Model Management"))

    ''' <summary>
    ''' Best-fit column handling for the grid and the context menu, created in InitGrid once the
    ''' grid is configured.
    ''' </summary>
    Private moBestFitController As MenuControllerBestFitColumns
#End Region

    ''' <summary>
    ''' Builds the toolstrip, grid, menu, timer and columns inside a suspended layout, then
    ''' subscribes to snapshot and shared-settings events and picks the default view. CreateColumns
    ''' runs after InitGrid so the columns land in a configured grid. ResumeLayout sits in Finally
    ''' so layout never stays suspended when a step throws.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.SuspendLayout()
        Try
            InitToolstrip()
            InitGrid()
            InitContextMenu()
            InitTimer()
            CreateColumns()
            mnuContextMenu.Renderer = StandardRenderer.DefaultRenderer
            mnuContextMenu.ShowCheckMargin = False
            mnuContextMenu.ShowImageMargin = False
            ' The snapshot handlers are attached after CreateColumns, so rows that arrive from
            ' here on find their columns already defined.
            AddHandler moSnapshotManager.DataUpdate, AddressOf SnapshotManager_DataUpdate
            AddHandler moSnapshotManager.DataRemoved, AddressOf SnapshotManager_DataRemoved

            ' Edits to the shared view list reach this board through this handler, which reapplies
            ' the filter and sorts.
            AddHandler SharedSettingsHost.Instance.SettingsChanged, AddressOf SharedSettingsHost_SettingsChanged
            ' Asks for the view with an empty ID. moViewConfig starts as Nothing, so any non-null
            ' result becomes the active view here.
            Dim view As ViewConfig = SharedSettingsHost.Instance.FASTViews.GetView("")
            If view IsNot moViewConfig Then
                moViewConfig = view
                RaiseEvent ViewChanged()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            Me.ResumeLayout(False)
        End Try
    End Sub

    ''' <summary>
    ''' Styles the toolstrip, attaches the views menu to its button and sets tooltips.
    ''' SetToolTipsForViews does nothing at this point because no view has been chosen yet.
    ''' </summary>
    Private Sub InitToolstrip()
        Try
            tsStrategyRanking.ShowItemToolTips = False
            tsStrategyRanking.Renderer = StandardRenderer.DefaultRenderer
            ddmViews.Renderer = StandardRenderer.DefaultRenderer
            ddbViews.DropDown = ddmViews
            btnProperties.ImageResource = PngResource.Settings
            btnAddContract.ImageResource = PngResource.Contracts
            btnProperties.Visible = True
            btnAddContract.Visible = True
            lblRowCount.Visible = True

            SetToolTips()
            SetToolTipsForViews()
            ' Tooltips follow the global ShowTooltips option. OnCoreSettingsChanged sets this
            ' again when display settings change.
            ttTips.Active = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips


        Catch ex As Exception
            Tracing.ErrorTrace("frmStrategyRankingBoard.InitToolstrip(), Error: {0}", _
                                                        ex)
        End Try
    End Sub

    ''' <summary>
    ''' Configures pgRanking as a read-only, single-selection board whose row order comes from views
    ''' rather than header clicks.
    ''' </summary>
    Private Sub InitGrid()
        Try

            With pgRanking
                .AsyncMode = AsyncMode.None
                .SelectionMode = T4Grid.SelectionMode.One
                ' Rows are capped at one million, with limiting switched on and pruning switched
                ' off.
                .RowLimit = 1000000
                .LimitRows = True
                .PruneMethod = PruneMethod.None
                ' Xor flips the BackColor bit in the selected-row style flags before a light-gray
                ' back colour is assigned.
                .DefaultGridStyles.SelectedRow.StyleFlags = .DefaultGridStyles.SelectedRow.StyleFlags Xor StyleFlags.BackColor
                .DefaultGridStyles.SelectedRow.BackColor = Color.LightGray
                .AutoSizeOnFontChange = -1
                .DefaultGridStyles.Grid.AllMargins = 2
                ' Best-fit sizing looks at no more than 50 rows.
                .BestFitMaxRows = 50
                .GroupMode = GroupMode.None
                .Dock = DockStyle.Fill

                .EditMode = EditMode.None
                .FocusMode = FocusMode.CellGrid
                .WrapRowFocus = True
                ' User sorting is off so that header clicks cannot override the sorts
                ' SetColumnSort applies from the active view.
                .AllowUserSorting = False

                ' Applies all of the style changes above in one step.
                .UpdateStyle()
            End With
            ' Created after the grid is set up and given the same menu that InitContextMenu fills
            ' afterwards.
            moBestFitController = New MenuControllerBestFitColumns(pgRanking, mnuContextMenu)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Starts the 500 ms ticker at once. This is the Windows Forms timer, so Tick runs on the UI
    ''' thread and moTimer_Tick can touch controls directly.
    ''' </summary>
    Private Sub InitTimer()
        Me.moTimer = New Timer
        Me.moTimer.Interval = 500
        Me.moTimer.Start()
    End Sub

    ''' <summary>
    ''' Menu order is trade, separator, solver, save, then model management.
    ''' </summary>
    Private Sub InitContextMenu()
        mnuContextMenu.Items.Add(mnuTradeContract)
        mnuContextMenu.Items.Add(mnuTradingSeperator)
        mnuContextMenu.Items.Add(mnuSendToSolver)
        mnuContextMenu.Items.Add(mnuSave)
        mnuContextMenu.Items.Add(mnuModelManagement)
    End Sub

#Region "Columns"

    ''' <summary>
    ''' Maps a filter or sort choice to the column that holds its value; SetColumnSort uses the
    ''' result to find the grid column to sort. For the Greek and dollar measures the abs flag picks
    ''' the absolute-value column. For example, Delta with abs True gives ABSDelta, and with abs
    ''' False gives Delta. A choice with no case keeps the starting value, ActivityLevel.
    ''' </summary>
    Public Shared Function FilterToDataIndex(ByVal ffs As modOptions.FastFilterSortType, Optional ByVal abs As Boolean = False) As FASTDataIndex
        Dim idxDataIndex As FASTDataIndex = FASTDataIndex.ActivityLevel

        Try
            Select Case ffs
                Case FastFilterSortType.BidVolume
                    idxDataIndex = FASTDataIndex.BidVolume
                Case FastFilterSortType.OfferVolume
                    idxDataIndex = FASTDataIndex.OfferVolume
                Case FastFilterSortType.LastTradeVolume
                    idxDataIndex = FASTDataIndex.LastTradeVolume
                Case FastFilterSortType.TTV
                    idxDataIndex = FASTDataIndex.TTV
                ' Only the eight measures from Delta through OET have absolute-value twins; every
                ' other choice ignores abs.
                Case FastFilterSortType.Delta
                    If abs Then
                        idxDataIndex = FASTDataIndex.ABSDelta
                    Else
                        idxDataIndex = FASTDataIndex.Delta
                    End If
                Case FastFilterSortType.WeightedDelta
                    If abs Then
                        idxDataIndex = FASTDataIndex.ABSWeightedDelta
                    Else
                        idxDataIndex = FASTDataIndex.WeightedDelta
                    End If
                Case FastFilterSortType.VegaDollars
                    If abs Then
                        idxDataIndex = FASTDataIndex.ABSVegaDollars
                    Else
                        idxDataIndex = FASTDataIndex.VegaDollars
                    End If
                Case FastFilterSortType.OEV
                    If abs Then
                        idxDataIndex = FASTDataIndex.ABSOEV
                    Else
                        idxDataIndex = FASTDataIndex.OEV
                    End If
                Case FastFilterSortType.Gamma
                    If abs Then
                        idxDataIndex = FASTDataIndex.ABSGamma
                    Else
                        idxDataIndex = FASTDataIndex.Gamma
                    End If
                Case FastFilterSortType.OEG
                    If abs Then
                        idxDataIndex = FASTDataIndex.ABSOEG
                    Else
                        idxDataIndex = FASTDataIndex.OEG
                    End If
                Case FastFilterSortType.ThetaDollars
                    If abs Then
                        idxDataIndex = FASTDataIndex.ABSThetaDollars
                    Else
                        idxDataIndex = FASTDataIndex.ThetaDollars
                    End If
                Case FastFilterSortType.OET
                    If abs Then
                        idxDataIndex = FASTDataIndex.ABSOET
                    Else
                        idxDataIndex = FASTDataIndex.OET
                    End If
                ' NetEdgeDollars has no absolute twin, so abs has no effect here or in any case
                ' below.
                Case FastFilterSortType.NetEdgeDollars
                    idxDataIndex = FASTDataIndex.NetEdgeDollars
                Case FastFilterSortType.T4Template
                    idxDataIndex = FASTDataIndex.Template
                Case FastFilterSortType.ExchangeTemplate
                    idxDataIndex = FASTDataIndex.ExchangeTemplate
                Case FastFilterSortType.LastTradeTime
                    idxDataIndex = FASTDataIndex.LastTradeTime
                Case FastFilterSortType.TTC
                    idxDataIndex = FASTDataIndex.TTC
                Case FastFilterSortType.AverageVolumePerTrade
                    idxDataIndex = FASTDataIndex.AverageVolumePerTrade
                Case FastFilterSortType.BidEdge
                    idxDataIndex = FASTDataIndex.BidEdge
                Case FastFilterSortType.OfferEdge
                    idxDataIndex = FASTDataIndex.OfferEdge
                Case FastFilterSortType.LastorRFQTime
                    idxDataIndex = FASTDataIndex.LastorRFQTime
                Case FastFilterSortType.DTE
                    idxDataIndex = FASTDataIndex.DTE
            End Select
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return idxDataIndex
    End Function

    ''' <summary>
    ''' Defines every column under the single "General" layout. Each column's key comes from
    ''' GetColumnName, its cell index is the FASTDataIndex integer, and its header is a localized
    ''' resource string. Renaming a ColumnNameAttribute therefore changes the key that SetColumnSort
    ''' looks up.
    ''' </summary>
    Private Sub CreateColumns()
        Try
            With pgRanking
                Dim pgc As PerfGridColumn

                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.ID), CInt(FASTDataIndex.ID), ResourceManager.GetResourceString(Me.GetType(), "ID"), False, TextAlignment.MiddleCenter, FormatType.Text, "", 80, True)
                ' This column carries the row's source object. The formatting, styling and click
                ' handlers read it back with RowData(FASTDataIndex.SnapshotRowData).
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.SnapshotRowData), CInt(FASTDataIndex.SnapshotRowData), ResourceManager.GetResourceString(Me.GetType(), "FastGridRow"), False, TextAlignment.MiddleLeft, FormatType.Text, "", 80, True)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.NetEdgeDollars), CInt(FASTDataIndex.NetEdgeDollars), ResourceManager.GetResourceString(Me.GetType(), "NetEdge $"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 80, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.NetEdge), CInt(FASTDataIndex.NetEdge), ResourceManager.GetResourceString(Me.GetType(), "NetEdge"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 70, False, False)


                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.ActivityLevel), CInt(FASTDataIndex.ActivityLevel), ResourceManager.GetResourceString(Me.GetType(), "Activity Level"), False, TextAlignment.MiddleCenter, FormatType.Text, "", 80, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.TTC), CInt(FASTDataIndex.TTC), ResourceManager.GetResourceString(Me.GetType(), "TTC"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 50, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.TTV), CInt(FASTDataIndex.TTV), ResourceManager.GetResourceString(Me.GetType(), "TTV"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 80, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.AverageVolumePerTrade), CInt(FASTDataIndex.AverageVolumePerTrade), ResourceManager.GetResourceString(Me.GetType(), "AVPT"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 50)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.MarketDescription), CInt(FASTDataIndex.MarketDescription), ResourceManager.GetResourceString(Me.GetType(), "Market Description"), True, TextAlignment.MiddleCenter, FormatType.Text, "", 240)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.BidVolume), CInt(FASTDataIndex.BidVolume), ResourceManager.GetResourceString(Me.GetType(), "Bid Volume"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 80, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.BidEdge), CInt(FASTDataIndex.BidEdge), ResourceManager.GetResourceString(Me.GetType(), "Bid Edge"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 70, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.Bid), CInt(FASTDataIndex.Bid), ResourceManager.GetResourceString(Me.GetType(), "Bid"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 80, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.Theoretical), CInt(FASTDataIndex.Theoretical), ResourceManager.GetResourceString(Me.GetType(), "Theoretical"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 80, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.Offer), CInt(FASTDataIndex.Offer), ResourceManager.GetResourceString(Me.GetType(), "Offer"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 80, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.OfferEdge), CInt(FASTDataIndex.OfferEdge), ResourceManager.GetResourceString(Me.GetType(), "Offer Edge"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 70, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.OfferVolume), CInt(FASTDataIndex.OfferVolume), ResourceManager.GetResourceString(Me.GetType(), "Offer Volume"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 80, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.LastTrade), CInt(FASTDataIndex.LastTrade), ResourceManager.GetResourceString(Me.GetType(), "Last Trade"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 80, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.LastTradeVolume), CInt(FASTDataIndex.LastTradeVolume), ResourceManager.GetResourceString(Me.GetType(), "Last Trade Volume"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 120, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.Delta), CInt(FASTDataIndex.Delta), ResourceManager.GetResourceString(Me.GetType(), "Delta"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 70, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.WeightedDelta), CInt(FASTDataIndex.WeightedDelta), ResourceManager.GetResourceString(Me.GetType(), "Weighted Delta"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 70, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.Vega), CInt(FASTDataIndex.Vega), ResourceManager.GetResourceString(Me.GetType(), "Vega"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 80, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.VegaDollars), CInt(FASTDataIndex.VegaDollars), ResourceManager.GetResourceString(Me.GetType(), "Vega $"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 80, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.OEV), CInt(FASTDataIndex.OEV), ResourceManager.GetResourceString(Me.GetType(), "OEV"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 70, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.Gamma), CInt(FASTDataIndex.Gamma), ResourceManager.GetResourceString(Me.GetType(), "Gamma"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 80, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.OEG), CInt(FASTDataIndex.OEG), ResourceManager.GetResourceString(Me.GetType(), "OEG"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 70, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.Theta), CInt(FASTDataIndex.Theta), ResourceManager.GetResourceString(Me.GetType(), "Theta"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 80, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.ThetaDollars), CInt(FASTDataIndex.ThetaDollars), ResourceManager.GetResourceString(Me.GetType(), "Theta $"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 80, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.OET), CInt(FASTDataIndex.OET), ResourceManager.GetResourceString(Me.GetType(), "OET"), True, TextAlignment.MiddleLeft, FormatType.Decimal, "", 70, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.Template), CInt(FASTDataIndex.Template), ResourceManager.GetResourceString(Me.GetType(), "Template"), True, TextAlignment.MiddleLeft, FormatType.Text, "", 130, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.ExchangeTemplate), CInt(FASTDataIndex.ExchangeTemplate), ResourceManager.GetResourceString(Me.GetType(), "Exchange Template"), True, TextAlignment.MiddleLeft, FormatType.Text, "", 130, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.LastTradeTime), CInt(FASTDataIndex.LastTradeTime), ResourceManager.GetResourceString(Me.GetType(), "Last Trade Time"), True, TextAlignment.MiddleLeft, FormatType.DateTime, "", 120, False)


                ' The absolute-value columns exist so that FilterToDataIndex can point an abs sort
                ' at a real column, which SetColumnSort then finds by name.
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.ABSDelta), CInt(FASTDataIndex.ABSDelta), ResourceManager.GetResourceString(Me.GetType(), "Abs Delta"), False, TextAlignment.MiddleLeft, FormatType.DateTime, "", 80, True, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.ABSWeightedDelta), CInt(FASTDataIndex.ABSWeightedDelta), ResourceManager.GetResourceString(Me.GetType(), "Abs Weighted Delta"), False, TextAlignment.MiddleLeft, FormatType.DateTime, "", 80, True, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.ABSVegaDollars), CInt(FASTDataIndex.ABSVegaDollars), ResourceManager.GetResourceString(Me.GetType(), "Abs Vega Dollars"), False, TextAlignment.MiddleLeft, FormatType.DateTime, "", 80, True, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.ABSOEV), CInt(FASTDataIndex.ABSOEV), ResourceManager.GetResourceString(Me.GetType(), "Abs OEV"), False, TextAlignment.MiddleLeft, FormatType.DateTime, "", 80, True, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.ABSGamma), CInt(FASTDataIndex.ABSGamma), ResourceManager.GetResourceString(Me.GetType(), "Abs Gamma"), False, TextAlignment.MiddleLeft, FormatType.DateTime, "", 80, True, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.ABSOEG), CInt(FASTDataIndex.ABSOEG), ResourceManager.GetResourceString(Me.GetType(), "Abs OEG"), False, TextAlignment.MiddleLeft, FormatType.DateTime, "", 80, True, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.ABSThetaDollars), CInt(FASTDataIndex.ABSThetaDollars), ResourceManager.GetResourceString(Me.GetType(), "Abs Theta Dollars"), False, TextAlignment.MiddleLeft, FormatType.DateTime, "", 80, True, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.ABSOET), CInt(FASTDataIndex.ABSOET), ResourceManager.GetResourceString(Me.GetType(), "Abs OET"), False, TextAlignment.MiddleLeft, FormatType.DateTime, "", 80, True, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.LastorRFQTime), CInt(FASTDataIndex.LastorRFQTime), ResourceManager.GetResourceString(Me.GetType(), "Time"), True, TextAlignment.MiddleLeft, FormatType.DateTime, "", 120, False, False)
                pgc = .AddColumn("General", GetColumnName(FASTDataIndex.DTE), CInt(FASTDataIndex.DTE), ResourceManager.GetResourceString(Me.GetType(), "DTE"), False, TextAlignment.MiddleLeft, FormatType.Decimal, "", 70, False, False)

                ' Clears any sort the layout picked up, so row order comes only from the active
                ' view through SetColumnSort.
                .Item("General").SortedColumns.Clear()
                ' Makes the ID column the grid's lookup key; RemoveRow identifies rows by the
                ' snapshot's MarketID.
                .SetFindDataIndex(FASTDataIndex.ID)
            End With
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Turns a snapshot row into its cell array and hands it to the grid. This is the only place in
    ''' the board where row data is written. A null row or an empty array is ignored.
    ''' </summary>
    Private Sub UpdateRow(ByVal srGridRow As SnapshotRowData)
        Try
            If srGridRow IsNot Nothing Then
                Dim oValues() As Object = srGridRow.ToArray()
                If oValues IsNot Nothing AndAlso oValues.Length > 0 Then
                    pgRanking.SetRowData(oValues)
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Drops the grid row for a snapshot row, matched by its MarketID; a null row is ignored.
    ''' </summary>
    Private Sub RemoveRow(ByVal srGridRow As SnapshotRowData)
        Try
            If srGridRow IsNot Nothing Then
                pgRanking.RemoveRow(srGridRow.MarketID)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Switches the grid to a named layout and tells moColumnConfig which columns that layout
    ''' holds, so the properties popup edits the right set. BeginUpdate and BeginSort are closed in
    ''' Finally, in reverse order, so a bad layout name never leaves the grid frozen.
    ''' </summary>
    Private Sub SetView(ByVal sLayoutName As String)
        Me.SuspendLayout()
        pgRanking.BeginUpdate()
        pgRanking.BeginSort()
        Try
            pgRanking.SetGridLayout(sLayoutName)

            moColumnConfig.SetLayoutColumns(pgRanking.SelectedGridLayout.Columns)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            pgRanking.EndSort()
            pgRanking.EndUpdate()

            Me.ResumeLayout()
        End Try
    End Sub

#End Region

#Region "Contracts"

    ''' <summary>
    ''' Registers a contract once, updating the dictionary, the list and the snapshot manager
    ''' together so the three stay consistent. A contract whose key is already present is ignored,
    ''' which makes repeated loads and picker selections harmless.
    ''' </summary>
    Private Sub AddContract(ByVal c As Contract)
        Try
            If Not moContractDict.ContainsKey(c.ContractKey) Then
                moContractDict(c.ContractKey) = c
                moContractList.Add(c)
                moSnapshotManager.AddContract(c)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Undoes AddContract for a known key. The guard matches on ContractKey, while the list removal
    ''' uses Contract equality. Grid rows are not touched here; they leave only through DataRemoved.
    ''' </summary>
    Private Sub RemoveContract(ByVal c As Contract)
        Try
            If moContractDict.ContainsKey(c.ContractKey) Then
                moContractDict.Remove(c.ContractKey)
                moContractList.Remove(c)
                moSnapshotManager.RemoveContract(c)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region "Toolstrip"


    ''' <summary>
    ''' Lets the user pick futures, options and strategies, then reconciles the current set with the
    ''' selection. Removals and additions are worked out separately, so contracts in both sets stay
    ''' registered and keep their rows. For example, current {A, B} and picked {B, C} removes A and
    ''' adds C, and B is untouched.
    ''' </summary>
    Private Sub btnAddContract_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddContract.Click
        Try
            Dim liContractTypes As New List(Of ContractType)
            liContractTypes.Add(ContractType.FutureOutright)
            liContractTypes.Add(ContractType.Option)
            liContractTypes.Add(ContractType.Strategy)

            Dim liSelected As New List(Of Contract)
            ' The current list is passed in as the starting selection, and the picker fills
            ' liSelected. When it returns False, nothing on the board changes.
            If GlobalCore.Host.MarketData.ContractMultiPicker(liSelected, ResourceManager.GetResourceString(Me.GetType(), "Add Contract"), ResourceManager.GetResourceString(Me.GetType(), "Select contract(s)"), moContractList, liContractTypes, Nothing) Then

                Dim oRemove As New List(Of Contract)
                Dim oAdd As New List(Of Contract)
                For Each c As Contract In moContractList
                    If Not liSelected.Contains(c) Then
                        oRemove.Add(c)
                    End If
                Next
                For Each c As Contract In liSelected
                    If Not moContractList.Contains(c) Then
                        oAdd.Add(c)
                    End If
                Next
                For Each c As Contract In oRemove
                    RemoveContract(c)
                Next
                For Each c As Contract In oAdd
                    AddContract(c)
                Next
                ' Raised after every confirmed pick, even if the selection matched the existing
                ' list.
                RaiseEvent ContractListUpdated()
            End If
        Catch ex As Exception
            Tracing.ErrorTrace("frmStrategyRankingBoard.btnAddContract(), Error: {0}", _
                                                        ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the shared properties popup at the button's screen position, editing the display and
    ''' column settings for pgRanking. Nothing happens if the board is not hosted in a frmCore.
    ''' </summary>
    Private Sub btnProperties_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnProperties.Click
        Dim oParent As frmCore = TryCast(Me.ParentForm, frmCore)
        If oParent IsNot Nothing Then
            oParent.DisplayProperties( _
                                  tsStrategyRanking.PointToScreen(btnProperties.Bounds.Location), _
                                  btnProperties.Size, _
                                  pgRanking, _
                                  New IConfigurable() {moDisplayConfig, moColumnConfig})
        End If
    End Sub

#End Region

#Region "Context Menu"

    ''' <summary>
    ''' Prepares the menu just before it shows. The trade item follows the view-only option, and the
    ''' model submenu is rebuilt from the selected rows each time, so it never shows contracts from
    ''' an earlier selection.
    ''' </summary>
    Private Sub mnuContextMenu_Opening() Handles mnuContextMenu.Opening

        Try
            If SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.ViewOnlyOptionStrategies Then
                mnuTradeContract.Enabled = False
                mnuTradeContract.Text = ResourceManager.GetResourceString(Me.GetType(), "Trade [Disabled by user]")
            Else
                mnuTradeContract.Enabled = True
                mnuTradeContract.Text = ResourceManager.GetResourceString(Me.GetType(), "Trade Contract")
            End If


            ' Cleared first because items are appended below for each selected row.
            mnuModelManagement.DropDownItems.Clear()
            For Each row As GridRow In pgRanking.SelectedRows
                Dim ssd As SnapshotRowData = TryCast(row.RowData(FASTDataIndex.SnapshotRowData), SnapshotRowData)

                If ssd IsNot Nothing AndAlso ssd.Market IsNot Nothing Then

                    'model management
                    Dim oSub As New Dictionary(Of Contract, Integer)
                    ' Collects the market's own contract plus each outright-future leg, keyed by
                    ' contract, with its expiry. A future used by two legs collapses to one entry
                    ' holding the later leg's expiry, and option legs are skipped.
                    oSub(ssd.Market.Contract) = ssd.Market.ExpiryDate
                    For iIndex As Integer = 0 To ssd.Market.Legs.Count - 1
                        If ssd.Market.Legs(iIndex).Market.Contract.ContractType = ContractType.FutureOutright Then
                            oSub(ssd.Market.Legs(iIndex).Market.Contract) = ssd.Market.Legs(iIndex).Market.ExpiryDate
                        End If
                    Next iIndex

                    Dim liMenuItems As New List(Of ToolStripMenuItem)
                    For Each oPair As KeyValuePair(Of Contract, Integer) In oSub

                        ' Each item is labelled with the contract ID and, when clicked, opens a
                        ' live model builder for that contract and expiry. The handler catches its
                        ' own exceptions because it runs later, outside this method's Try block.
                        Dim tsmi As New ToolStripMenuItem(oPair.Key.ContractID, Nothing, Sub(s, e)
                                                                                             Try
                                                                                                 Dim oContract As Contract = oPair.Key
                                                                                                 Dim iEx As Integer = oPair.Value
                                                                                                 If oContract IsNot Nothing Then
                                                                                                     GlobalCore.NewModelBuilder(oContract, iEx, ProfileUseType.Live)
                                                                                                 End If
                                                                                             Catch ex As Exception
                                                                                                 TraceException(TraceLevel.Error, ex, "", "")
                                                                                             End Try
                                                                                         End Sub)
                        liMenuItems.Add(tsmi)
                    Next
                    ' The items for one row are added in a single AddRange.
                    mnuModelManagement.DropDownItems.AddRange(liMenuItems.ToArray)
                End If
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try


    End Sub

    ''' <summary>
    ''' Opens one contract window per selected row, using the configured option quantity; rows
    ''' without a market are skipped.
    ''' </summary>
    Private Sub mnuTradeContract_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuTradeContract.Click
        Try

            For Each row As GridRow In pgRanking.SelectedRows

                Dim rd As SnapshotRowData = TryCast(row.RowData(FASTDataIndex.SnapshotRowData), SnapshotRowData)

                If rd IsNot Nothing AndAlso rd.Market IsNot Nothing Then
                    Dim iQty As Integer = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.OptionQuantity

                    GlobalCore.NewContractWindow(Nothing, _
                                                rd.Market.Contract, _
                                                rd.Market.MarketID, _
                                                "", _
                                                iQty, _
                                                "")
                End If
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Sends each selected strategy row to the solver. The StrategyItem check decides which rows
    ''' qualify, but the item that is sent is rebuilt from the row's Market.
    ''' </summary>
    Private Sub mnuSendToSolver_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSendToSolver.Click
        Try
            For Each row As GridRow In pgRanking.SelectedRows
                Dim rd As SnapshotRowData = TryCast(row.RowData(FASTDataIndex.SnapshotRowData), SnapshotRowData)
                If rd IsNot Nothing AndAlso rd.StrategyItem IsNot Nothing Then
                    GlobalCore.OptionStrategySolverAddStrategyItem(OptionStrategies.StrategyItem.FromMarket(rd.Market))
                End If

            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds each selected strategy row to the saved strategies, built from its Market in the same
    ''' way as mnuSendToSolver_Click.
    ''' </summary>
    Private Sub mnuSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSave.Click
        Try
            For Each row As GridRow In pgRanking.SelectedRows
                Dim rd As SnapshotRowData = TryCast(row.RowData(FASTDataIndex.SnapshotRowData), SnapshotRowData)
                If rd IsNot Nothing AndAlso rd.StrategyItem IsNot Nothing Then
                    SavedStrategies.Instance.AddStrategyItem(OptionStrategies.StrategyItem.FromMarket(rd.Market), False)
                End If
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Handles mouse-up on a grid cell; clicks outside a row and column are ignored. A right click
    ''' shows the context menu at the cursor. A left click on a row with a snapshot uses the clicked
    ''' column and the click-trading options to choose between submitting a limit order, opening a
    ''' contract window, or doing nothing.
    ''' </summary>
    Private Sub pgRanking_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pgRanking.MouseUp
        Try

            Dim hit As HitInfo = pgRanking.ComputeHitInfo(e.X, e.Y)
            If hit.Row IsNot Nothing AndAlso hit.Row IsNot Nothing AndAlso hit.Column IsNot Nothing Then
                If e.Button = Windows.Forms.MouseButtons.Right Then
                    ' The cursor's screen position is converted to this control's coordinates
                    ' because Me is passed to Show as the owner.
                    mnuContextMenu.Show(Me, Me.PointToClient(Control.MousePosition))
                ElseIf e.Button = Windows.Forms.MouseButtons.Left Then
                    Dim rd As SnapshotRowData = TryCast(hit.Row.RowData(FASTDataIndex.SnapshotRowData), SnapshotRowData)
                    If rd IsNot Nothing Then

                        Dim r As Rectangle = Rectangle.Empty
                        Dim osr As OrderSendResult = OrderSendResult.OK
                        Dim bs As BuySell = BuySell.None
                        Dim p As Price? = Nothing
                        ' In view-only mode a left click does nothing at all, not even the
                        ' contract-window fallback.
                        Dim bviewonly As Boolean = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.ViewOnlyOptionStrategies


                        If rd.Market IsNot Nothing AndAlso Not bviewonly Then
                            ' iQty starts at the configured option quantity and is replaced by
                            ' market size only when a size-as-quantity option applies to the
                            ' clicked column.
                            Dim iQty As Integer = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.OptionQuantity
                            Dim iPricePromptLevels As Integer = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.PricePromptLevelsOptions

                            ' The clicked cell's screen rectangle is passed to SubmitOrder; it
                            ' stays Rectangle.Empty if the grid reports no rectangle for the cell.
                            Dim r1 As Rectangle = pgRanking.GetCellRect(hit.Row, hit.Column)
                            If Not r1.IsEmpty Then
                                r = New Rectangle(pgRanking.PointToScreen(r1.Location), r1.Size)
                            End If

                            If hit.Column IsNot Nothing Then


                                ' iseS holds the clicked side (False for bid, True for offer) and
                                ' jN holds the join option for the clicked column type. Each stays
                                ' Nothing when its side has no volume or its column type has no
                                ' join option.
                                Dim iseS As Boolean? = Nothing
                                Dim jN As Boolean? = Nothing



                                ' bprocess decides whether the click acts at all. A column without
                                ' a case below leaves it False, so clicks on ID, description,
                                ' Greeks and similar columns do nothing.
                                Dim bprocess As Boolean = False

                                Select Case hit.Column.DataIndex
                                    Case FASTDataIndex.NetEdgeDollars, FASTDataIndex.NetEdge

                                        ' Any entry method other than (none) processes
                                        ' the click, but only PricePrompt sets a side and price.
                                        ' For the other methods bs stays None and the click falls
                                        ' through to the contract window.
                                        bprocess = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.EntryMethodOnNetEdge <> OptionsClickTradingConfig.EntryMethodsCWPP.Undefined

                                        'executes at BID or OFFER through the price prompt
                                        If SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.EntryMethodOnNetEdge = OptionsClickTradingConfig.EntryMethodsCWPP.PricePrompt Then
                                            ' A positive bid edge means selling at the best bid;
                                            ' otherwise a positive offer edge means buying at the
                                            ' best offer. The bid is checked first, so when both
                                            ' edges are positive the click sells. A null edge
                                            ' compares as Nothing, which If treats as False.
                                            If rd.BestBidEdge > 0 Then
                                                bs = BuySell.Sell
                                                p = rd.BestBidPrice
                                            ElseIf rd.BestOfferEdge > 0 Then
                                                bs = BuySell.Buy
                                                p = rd.BestOfferPrice
                                            End If
                                        End If

                                        ' The quantity follows the same side choice. With
                                        ' size-as-quantity on, a bid volume of 250 and a
                                        ' MaxQuantity of 100 give an iQty of 100.
                                        If rd.BestBidEdge > 0 Then
                                            If SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.UseSizeAsQuantityForNetEdge Then
                                                iQty = rd.BestBidVolume
                                                Dim m = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.MaxQuantity
                                                If iQty > m Then iQty = m
                                            End If
                                        ElseIf rd.BestOfferEdge > 0 Then
                                            If SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.UseSizeAsQuantityForNetEdge Then
                                                iQty = rd.BestOfferVolume
                                                Dim m = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.MaxQuantity
                                                If iQty > m Then iQty = m
                                            End If
                                        End If

                                    ' Price, size and edge cells on either side use the price/size
                                    ' entry method instead of the net-edge one.
                                    Case FASTDataIndex.BidVolume, FASTDataIndex.BidEdge, FASTDataIndex.Bid, FASTDataIndex.Offer, FASTDataIndex.OfferEdge, FASTDataIndex.OfferVolume

                                        bprocess = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.EntryMethodOnPriceSize <> OptionsClickTradingConfig.EntryMethodsCWPP.Undefined

                                        If SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.EntryMethodOnPriceSize = OptionsClickTradingConfig.EntryMethodsCWPP.PricePrompt Then
                                            If hit.Column.DataIndex = FASTDataIndex.Bid OrElse hit.Column.DataIndex = FASTDataIndex.BidVolume OrElse hit.Column.DataIndex = FASTDataIndex.BidEdge Then
                                                ' The side is set only when that side shows volume,
                                                ' so clicking an empty bid leaves iseS as Nothing
                                                ' and no order side is chosen.
                                                If rd.BestBidVolume > 0 Then
                                                    iseS = False
                                                    p = rd.BestBidPrice
                                                End If
                                            ElseIf hit.Column.DataIndex = FASTDataIndex.Offer OrElse hit.Column.DataIndex = FASTDataIndex.OfferVolume OrElse hit.Column.DataIndex = FASTDataIndex.OfferEdge Then
                                                If rd.BestOfferVolume > 0 Then
                                                    iseS = True
                                                    p = rd.BestOfferPrice
                                                End If
                                            End If

                                            ' Each column type reads its own join option. Edge
                                            ' columns qualify only while that side's edge has a
                                            ' value; otherwise jN stays Nothing.
                                            If hit.Column.DataIndex = FASTDataIndex.Bid OrElse hit.Column.DataIndex = FASTDataIndex.Offer Then
                                                'Join = price
                                                jN = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.LeftJoinPrice
                                            ElseIf hit.Column.DataIndex = FASTDataIndex.BidVolume OrElse hit.Column.DataIndex = FASTDataIndex.OfferVolume Then
                                                'Join = size
                                                jN = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.LeftJoinSize
                                            ElseIf (hit.Column.DataIndex = FASTDataIndex.BidEdge AndAlso rd.BestBidEdge IsNot Nothing) OrElse (hit.Column.DataIndex = FASTDataIndex.OfferEdge AndAlso rd.BestOfferEdge IsNot Nothing) Then
                                                'Join = edge
                                                jN = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.LeftJoinEdge
                                            End If

                                            ' A direction is asked for only when both the side and
                                            ' the join option are known. Otherwise bs stays None
                                            ' and the click falls through to the contract window.
                                            If iseS IsNot Nothing And jN IsNot Nothing Then
                                                bs = GetBuySell(CBool(iseS), e.Button <> MouseButtons.Left, CBool(jN))
                                            End If

                                        End If

                                        ' Size-as-quantity is checked per column group in the
                                        ' order size, price, edge, and only the group containing
                                        ' the clicked column can match. For example, with
                                        ' UseSizeAsQuantityForPrice on, clicking Offer sets iQty
                                        ' to the best offer volume.
                                        Dim bUseSize As Boolean = False
                                        'ignore configs and only use size as quantity if they click on size
                                        If SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.UseSizeAsQuantityForSize AndAlso (hit.Column.DataIndex = FASTDataIndex.BidVolume Or hit.Column.DataIndex = FASTDataIndex.OfferVolume) Then
                                            If hit.Column.DataIndex = FASTDataIndex.BidVolume Then
                                                iQty = rd.BestBidVolume
                                                bUseSize = True
                                            ElseIf hit.Column.DataIndex = FASTDataIndex.OfferVolume Then
                                                iQty = rd.BestOfferVolume
                                                bUseSize = True
                                            End If
                                        ElseIf SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.UseSizeAsQuantityForPrice AndAlso (hit.Column.DataIndex = FASTDataIndex.Bid Or hit.Column.DataIndex = FASTDataIndex.Offer) Then
                                            If hit.Column.DataIndex = FASTDataIndex.Bid Then
                                                iQty = rd.BestBidVolume
                                                bUseSize = True
                                            ElseIf hit.Column.DataIndex = FASTDataIndex.Offer Then
                                                iQty = rd.BestOfferVolume
                                                bUseSize = True
                                            End If
                                        ElseIf SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.UseSizeAsQuantityForEdge AndAlso (hit.Column.DataIndex = FASTDataIndex.BidEdge Or hit.Column.DataIndex = FASTDataIndex.OfferEdge) Then
                                            If hit.Column.DataIndex = FASTDataIndex.BidEdge Then
                                                iQty = rd.BestBidVolume
                                                bUseSize = True
                                            ElseIf hit.Column.DataIndex = FASTDataIndex.OfferEdge Then
                                                iQty = rd.BestOfferVolume
                                                bUseSize = True
                                            End If
                                        End If


                                        ' The MaxQuantity cap applies only when market size
                                        ' replaced the configured quantity.
                                        If bUseSize Then
                                            Dim m = SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.MaxQuantity
                                            If iQty > m Then iQty = m
                                        End If

                                    ' The theo column always processes but never sets a side, so a
                                    ' left click on it always opens the contract window.
                                    Case FASTDataIndex.Theoretical
                                        bprocess = True

                                End Select

                                If bprocess Then


                                    ' An order is built only when both a side and a price were
                                    ' chosen; every other processed click goes to the contract
                                    ' window instead.
                                    If bs <> BuySell.None AndAlso p IsNot Nothing Then

                                        ' Builds a single day limit order at price p for iQty on
                                        ' the current account.
                                        Dim ord As OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.Screen, OrderSourceMethod.Unknown)
                                        ord.Add(GlobalCore.Account, _
                                               rd.Market, _
                                               bs, _
                                               PriceType.Limit, _
                                               TimeType.Day, _
                                               iQty, _
                                               p, _
                                               Nothing, _
                                               OpenClose.IsNotApplicable, _
                                               "", Nothing, _
                                               Nothing, _
                                               GlobalCore.IsPrimaryUser, _
                                               0, _
                                               "", _
                                               0)

                                        ' Nothing is submitted if Add produced no order.
                                        If ord.Count > 0 Then

                                            ' The trade-through-theo check converts the configured
                                            ' slippage in ticks to cash at price p, then compares
                                            ' the order price with the strategy theo, both in
                                            ' cash. If the check reports a violation and the user
                                            ' declines the dialog, the order is abandoned.
                                            If SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.EnableTradeThruTheoWarning Then
                                                If rd.StrategyItem IsNot Nothing Then
                                                    Dim error_slippage As Double = CDbl(Price.IncrementsToCash(rd.Market, SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig.TradeThruTheoSlippageInTicks, p))
                                                    If modOptions.TryGetTradeThruTheoViolation(bs, CDbl(Price.ToCash(rd.Market, p)), CDbl(Price.ToCash(rd.Market, rd.StrategyItem.Theo)), error_slippage) Then
                                                        Dim sConfirmMessage As String = ResourceManager.GetResourceString(Me.GetType, String.Format("TRADE THRU THEORETICAL PRICE"))
                                                        Dim sConfirmTitle As String = ResourceManager.GetResourceString(Me.GetType, String.Format("WARNING"))
                                                        If Not Dialogs.Confirm(Me.ParentForm, sConfirmMessage, sConfirmTitle, False, True, True, False, -1) Then
                                                            Exit Sub
                                                        End If
                                                    End If
                                                End If
                                            End If

                                            ' Any confirmation setting other than None is reduced
                                            ' to Default before submission.
                                            Dim oConfirmSetting As TradeConfirm = GlobalCore.Settings.OrderEntrySettings.TradeConfirmations
                                            If oConfirmSetting <> TradeConfirm.None Then
                                                oConfirmSetting = TradeConfirm.Default
                                            End If

                                            ' SubmitOrder gets the cell rectangle and the
                                            ' price-prompt depth, and the final argument is True
                                            ' for sells.
                                            osr = GlobalCore.SubmitOrder(Me.ParentForm, _
                                                                                              ord, _
                                                                                              Nothing, _
                                                                                              r, _
                                                                                              False, _
                                                                                              iPricePromptLevels, _
                                                                                              Nothing, _
                                                                                              oConfirmSetting, _
                                                                                              bs = BuySell.Sell)
                                        End If
                                    Else
                                        ' Fallback when the entry method is not a price prompt or
                                        ' no side and price could be chosen. The window opens with
                                        ' iQty, which may have come from market size.
                                        GlobalCore.NewContractWindow(Nothing, _
                                                                         rd.Market.Contract, _
                                                                         rd.Market.MarketID, _
                                                                         "", _
                                                                         iQty, _
                                                                         "")

                                    End If

                                End If
                            End If
                        End If


                    End If
                End If
            End If


        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region

#Region "Workspace"

    ''' <summary>
    ''' Adds a copy of the hosting window to the saved-window list; ignored when the host is not a
    ''' frmCore.
    ''' </summary>
    Public Sub SaveCopy()
        If TypeOf Me.ParentForm Is frmCore Then
            GlobalCore.Settings.SavedWindows.AddSaved(CType(Me.ParentForm, frmCore), "", Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Stores the hosting window as a quick entry in the saved windows; ignored when the host is
    ''' not a frmCore.
    ''' </summary>
    Public Sub SetAsDefault()
        If TypeOf Me.ParentForm Is frmCore Then
            GlobalCore.Settings.SavedWindows.AddQuick(CType(Me.ParentForm, frmCore), "")
        End If
    End Sub

    ''' <summary>
    ''' Restores state from XML in a fixed order: display config, grid layout, view, contracts, then
    ''' filter, sorts and fonts. The view is chosen before DisplayRefresh because that method reads
    ''' moViewConfig. Loaded contracts are added beside any already on the board, not swapped in for
    ''' them.
    ''' </summary>
    Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements DALLEDEX.APIPlus.ISettings.LoadSettings
        Dim oNode As System.Xml.XmlNode = poNode
        If poNode IsNot Nothing Then
            ' descendant-or-self finds the FastBoard element whether the caller passes that
            ' element itself or its parent, matching both shapes SaveSettings can write.
            oNode = poNode.SelectSingleNode("descendant-or-self::FastBoard")
        End If

        ConfigUtil.RestoreConfigSettings(moDisplayConfig, oNode, False, ConfigContext.Default)
        ' Runs after the display config is restored, so the grid's font helper receives the loaded
        ' values.
        pgRanking.SetLocalFontCompatabilityHelper(moDisplayConfig)

        pgRanking.LoadSettings(oNode)
        ' Falls back to "General", the only layout CreateColumns builds, when the saved settings
        ' select none.
        If pgRanking.SelectedGridLayout IsNot Nothing Then
            SetView(pgRanking.SelectedGridLayoutName)
        Else
            SetView("General")
        End If
        ' A missing FastViewID attribute yields an empty ID, the same ID the constructor asks for.
        Dim sViewID As String = GetAttribute(oNode, "FastViewID", "")

        Dim view As ViewConfig = SharedSettingsHost.Instance.FASTViews.GetView(sViewID)
        If view IsNot moViewConfig Then
            moViewConfig = view
            RaiseEvent ViewChanged()
        End If

        ' Adds the saved contracts; ones that cannot be resolved are only traced.
        LoadContractFilterList(oNode)
        DisplayRefresh()
        ' Reapplies fonts and tooltips as if every kind of setting had changed.
        OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.All)

    End Sub

    ''' <summary>
    ''' Writes the grid layout, display config, view ID and, unless pblnMinimum is True, the
    ''' contract list. Given a node other than FastBoard, it creates a FastBoard child and writes
    ''' into that, which LoadSettings finds through its descendant-or-self search.
    ''' </summary>
    Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements DALLEDEX.APIPlus.ISettings.SaveSettings
        Dim oNode As System.Xml.XmlNode = poNode
        If poNode IsNot Nothing Then
            If poNode.Name <> "FastBoard" Then
                oNode = poNode.OwnerDocument.CreateElement("FastBoard")
                poNode.AppendChild(oNode)
            End If

            If Not pblnMinimum Then
                SaveContractFilterList(oNode)
            End If
        End If

        pgRanking.SaveSettings(oNode, False)

        ConfigUtil.SaveConfigSettings(moDisplayConfig, oNode, False, False, ConfigContext.Default, True)
        If moViewConfig IsNot Nothing Then
            ' Only the view's ObjectId is stored; LoadSettings resolves it again through the
            ' shared view list.
            SaveAttribute(oNode, "FastViewID", moViewConfig.ObjectId)
        End If
    End Sub

    ''' <summary>
    ''' Writes one Filter element per contract, in list order, under a new ContractFilters element,
    ''' each with ExchangeID and ContractID attributes. LoadContractFilterList reads the same names
    ''' back.
    ''' </summary>
    Private Sub SaveContractFilterList(ByVal poNode As System.Xml.XmlNode)
        Try
            If poNode IsNot Nothing Then
                Dim oFilterNode As System.Xml.XmlNode = poNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "ContractFilters", "")
                poNode.AppendChild(oFilterNode)

                For Each c As Contract In moContractList
                    Dim oNode As System.Xml.XmlNode = poNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Filter", "")
                    oFilterNode.AppendChild(oNode)
                    SaveAttribute(oNode, "ExchangeID", c.ExchangeID)
                    SaveAttribute(oNode, "ContractID", c.ContractID)
                Next
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the first ContractFilters element at or below the node, resolves each Filter child to
    ''' a contract through market data, and adds it. Children with other names are skipped. A
    ''' contract that cannot be resolved is traced and left out instead of stopping the whole load.
    ''' </summary>
    Public Sub LoadContractFilterList(ByVal poNode As System.Xml.XmlNode)
        Try
            If poNode IsNot Nothing Then
                Dim oNode As System.Xml.XmlNode = poNode.SelectSingleNode("descendant-or-self::ContractFilters")
                If oNode IsNot Nothing Then
                    For Each oChildNode As System.Xml.XmlNode In oNode.ChildNodes
                        If oChildNode.Name = "Filter" Then
                            Dim sExId As String = GetAttribute(oChildNode, "ExchangeID", "")
                            Dim sContractId As String = GetAttribute(oChildNode, "ContractID", "")
                            Dim oContract As Contract = GlobalCore.Host.MarketData.GetContract(sExId, sContractId)
                            If oContract Is Nothing Then
                                Trace.TraceError("FastGrid::LoadContractFilterList [{0}\{1}] not loaded!", sExId, sContractId)
                            Else
                                AddContract(oContract)
                            End If
                        End If

                    Next
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Lets other code add a single contract and tells listeners that the list changed; a null
    ''' contract is ignored.
    ''' </summary>
    Friend Sub LoadContract(ByVal c As Contract)
        If c IsNot Nothing Then
            AddContract(c)
            RaiseEvent ContractListUpdated()
        End If
    End Sub

#End Region

#Region "SnapshotManager Events"

    ''' <summary>
    ''' Writes each updated snapshot row through UpdateRow, which traps its own errors, so one bad
    ''' row does not stop the rest.
    ''' </summary>
    Private Sub SnapshotManager_DataUpdate(ByVal poData As System.Collections.Generic.List(Of Snapshot.SnapshotRowData))
        Try
            For Each row As SnapshotRowData In poData
                UpdateRow(row)
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Removes each reported row through RemoveRow, which, like UpdateRow, traces errors per row.
    ''' </summary>
    Private Sub SnapshotManager_DataRemoved(ByVal poData As System.Collections.Generic.List(Of Snapshot.SnapshotRowData))
        Try
            For Each row As SnapshotRowData In poData
                RemoveRow(row)
            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region "Timer"

    ''' <summary>
    ''' Each tick updates the count label and repaints once if a highlight asked for it. For
    ''' example, the label reads "Visible: 12 / Total: 40" when the view filter hides 28 rows. The
    ''' flag is cleared before Refresh so that paints caused by that refresh can set it again while
    ''' highlights are still live.
    ''' </summary>
    Private Sub moTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles moTimer.Tick
        Try
            lblRowCount.Text = String.Format("Visible: {0} / Total: {1}", pgRanking.Rows.VisibleRows.Count, pgRanking.RowCount)
            If mbRefreshRequired Then
                mbRefreshRequired = False
                pgRanking.Refresh()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region "Cell Formatting"

    ''' <summary>
    ''' Builds each cell's display text from the raw value and the row's SnapshotRowData. Text
    ''' starts empty, so a column without a case, a null value or a branch that assigns nothing
    ''' shows a blank cell. For rows whose strategy has a disqualifying reason, the edge, theo and
    ''' Greek columns show that reason's localized description instead of a number.
    ''' </summary>
    Private Sub pgRanking_CustomFormatCellDisplayText(ByVal sender As Object, ByVal e As DALLEDEX.T4Grid.CustomFormatTextEventArgs) Handles pgRanking.CustomFormatCellDisplayText
        Try
            e.FormattedValue = ""
            If e.Value IsNot Nothing Then
                Dim sv As OptionStrategies.StrategySnapshotItem
                Dim bdq As Boolean = False
                Dim sdisqualifierreason As String = ""
                Dim rDataSnapshot As SnapshotRowData = TryCast(e.Row.RowData(CInt(FASTDataIndex.SnapshotRowData)), SnapshotRowData)
                If rDataSnapshot IsNot Nothing Then
                    If rDataSnapshot.StrategyItem IsNot Nothing Then
                        sv = rDataSnapshot.StrategyItem
                        ' The reason is converted to Boolean, so any non-zero reason marks the row
                        ' disqualified and zero leaves it qualified.
                        If sv.DisqualifyingReason Then
                            bdq = True
                            ' The description is localized through the resource strings of the
                            ' DisqualifyingReason type.
                            sdisqualifierreason = T4Grid.Configuration.ConfigUtil.GetEnumValueDescription( _
                                                        sv.DisqualifyingReason, _
                            New ConfigContext With {.Localize = Function(s) ResourceManager.GetResourceString(GetType(modOptions.DisqualifyingReason), s)})

                        End If
                    End If
                End If

                Select Case e.Column.DataIndex
                    Case FASTDataIndex.MarketDescription
                        e.FormattedValue = CStr(e.Value)
                    ' Edge values arrive as cash; each is turned into a Price for the row's market
                    ' and shown rounded to the theo precision.
                    Case FASTDataIndex.BidEdge, FASTDataIndex.NetEdge, FASTDataIndex.OfferEdge
                        If Not bdq Then
                            Dim x As Double = CDbl(e.Value)
                            If rDataSnapshot IsNot Nothing AndAlso rDataSnapshot.Market IsNot Nothing Then
                                Dim y As Price = Price.FromCash(rDataSnapshot.Market, x)
                                e.FormattedValue = Price.ToDisplayRounded(rDataSnapshot.Market, y, SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
                            End If
                        Else
                            e.FormattedValue = sdisqualifierreason
                        End If

                    Case FASTDataIndex.Theoretical
                        If Not bdq Then
                            If rDataSnapshot IsNot Nothing AndAlso rDataSnapshot.Market IsNot Nothing Then
                                e.FormattedValue = Price.ToDisplayRounded(rDataSnapshot.Market, CType(e.Value, Price?), SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
                            End If
                        Else
                            e.FormattedValue = sdisqualifierreason
                        End If
                    Case FASTDataIndex.Vega
                        If Not bdq Then
                            If rDataSnapshot IsNot Nothing AndAlso rDataSnapshot.Market IsNot Nothing Then
                                e.FormattedValue = Price.ToDisplayRounded(rDataSnapshot.Market, CType(e.Value, Price?), SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionVega)
                            End If
                        Else
                            e.FormattedValue = sdisqualifierreason
                        End If

                    Case FASTDataIndex.NetEdgeDollars, FASTDataIndex.VegaDollars, FASTDataIndex.ThetaDollars
                        If Not bdq Then
                            ' Dollar columns use the "#." pattern, which rounds to a whole number,
                            ' so 1234.6 shows as 1235.
                            Dim d As Double? = CDbl(e.Value)
                            If d IsNot Nothing Then e.FormattedValue = String.Format("{0:#.}", d)

                        Else
                            e.FormattedValue = sdisqualifierreason
                        End If

                    Case FASTDataIndex.Theta
                        If Not bdq Then
                            If rDataSnapshot IsNot Nothing AndAlso rDataSnapshot.Market IsNot Nothing Then
                                e.FormattedValue = Price.ToDisplayRounded(rDataSnapshot.Market, CType(e.Value, Price?), SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheta)
                            End If
                        Else
                            e.FormattedValue = sdisqualifierreason
                        End If

                    Case FASTDataIndex.Delta, FASTDataIndex.WeightedDelta
                        If Not bdq Then
                            Dim d As Double? = CDbl(e.Value)
                            ' Delta, gamma and OE columns take their format strings from the
                            ' global settings rather than from the market's price rules.
                            If d IsNot Nothing Then e.FormattedValue = String.Format(SharedSettingsHost.Instance.OptionsGlobalSettings.DeltaPrecisionFullFormat, d)
                        Else
                            e.FormattedValue = sdisqualifierreason
                        End If

                    Case FASTDataIndex.Gamma
                        If Not bdq Then
                            Dim d As Double? = CDbl(e.Value)
                            If d IsNot Nothing Then e.FormattedValue = String.Format(SharedSettingsHost.Instance.OptionsGlobalSettings.GammaPrecisionFullFormat, d)
                        Else
                            e.FormattedValue = sdisqualifierreason
                        End If

                    Case FASTDataIndex.OEV, FASTDataIndex.OEG, FASTDataIndex.OET
                        If Not bdq Then
                            Dim d As Double? = CDbl(e.Value)
                            If d IsNot Nothing Then e.FormattedValue = String.Format(SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat, d)
                        Else
                            e.FormattedValue = sdisqualifierreason
                        End If


                    Case FASTDataIndex.Bid, FASTDataIndex.Offer, FASTDataIndex.LastTrade 'price
                        ' A price is shown only while its side has volume, or the last trade has
                        ' volume, so an empty side shows blank instead of a stale price.
                        If (e.Column.DataIndex = FASTDataIndex.Bid AndAlso rDataSnapshot.BestBidVolume > 0) _
                           OrElse (e.Column.DataIndex = FASTDataIndex.Offer AndAlso rDataSnapshot.BestOfferVolume > 0) _
                           OrElse (e.Column.DataIndex = FASTDataIndex.LastTrade AndAlso rDataSnapshot.DisplayLastTradeVolume > 0) Then
                            Dim p As Price? = CType(e.Value, Price?)
                            If p IsNot Nothing Then e.FormattedValue = Price.ToDisplay(rDataSnapshot.Market, p)
                        End If

                    Case FASTDataIndex.BidVolume, FASTDataIndex.OfferVolume
                        ' Comparing the Integer with Nothing compares it with 0, so a zero volume
                        ' shows blank.
                        If CInt(e.Value) <> Nothing Then e.FormattedValue = CStr(e.Value)

                    Case FASTDataIndex.Template, FASTDataIndex.ExchangeTemplate
                        ' Template cells hold template objects, and the cell shows the template's
                        ' name.
                        Dim ost As OptionStrategies.Templates.StrategyTemplateBase = TryCast(e.Value, OptionStrategies.Templates.StrategyTemplateBase)
                        If ost IsNot Nothing Then
                            e.FormattedValue = ost.name
                        End If

                    Case FASTDataIndex.LastTradeTime, FASTDataIndex.LastorRFQTime
                        Dim dt As DateTime = CDate(e.Value)
                        ' DateTime.MinValue stands for "no time" and is shown blank.
                        If Not dt.Equals(DateTime.MinValue) Then
                            e.FormattedValue = String.Format("{0}", dt)
                        End If

                    Case FASTDataIndex.ActivityLevel, FASTDataIndex.TTC, FASTDataIndex.TTV, FASTDataIndex.LastTradeVolume
                        If CInt(e.Value) <> Nothing Then e.FormattedValue = CStr(e.Value)

                    Case FASTDataIndex.AverageVolumePerTrade
                        ' Shown with one decimal place, so 7 reads 7.0; zero stays blank through
                        ' the Integer comparison.
                        If CInt(e.Value) <> Nothing Then e.FormattedValue = String.Format("{0:0.0}", e.Value)

                    Case FASTDataIndex.DTE
                        Dim d As Double? = CDbl(e.Value)
                        ' Days to expiry show at most two decimals with trailing zeros dropped, so
                        ' 3.50 reads 3.5.
                        If d IsNot Nothing Then e.FormattedValue = String.Format("{0:#.##}", d)


                End Select
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub



#End Region

#Region "Styles"
    ''' <summary>
    ''' Colours each cell in three layers, each overriding the one before: a base colour by column
    ''' group, a selection colour, then heat-map colours from the row's edges and recent trades.
    ''' Because the heat map is applied last, a heat-mapped cell keeps its colour even on the
    ''' selected row.
    ''' </summary>
    Private Sub pgRanking_CustomDrawGridCell(ByVal sender As Object, ByVal e As DALLEDEX.T4Grid.CustomCellStyleEventArgs) Handles pgRanking.CustomCellStyle
        Try
            Dim oS As SnapshotRowData = TryCast(e.Row.RowData(CInt(FASTDataIndex.SnapshotRowData)), SnapshotRowData)

            Select Case e.Column.DataIndex
                Case FASTDataIndex.Theoretical
                    e.Style.BackColor = Color.LightGreen

                Case FASTDataIndex.BidVolume, FASTDataIndex.BidEdge, FASTDataIndex.Bid, _
                     FASTDataIndex.Offer, FASTDataIndex.OfferEdge, FASTDataIndex.OfferVolume
                    e.Style.BackColor = Color.Cornsilk
                    e.Style.ForeColor = Color.Black
                Case Else
                    e.Style.BackColor = Color.White
                    e.Style.ForeColor = Color.Black

            End Select
            ' Selection replaces the base colours, and the theo column gets its own darker green
            ' selected look.
            If e.Row.IsSelected Then
                If e.Column.DataIndex = FASTDataIndex.Theoretical Then
                    e.Style.BackColor = Color.Green
                    e.Style.ForeColor = Color.White
                Else
                    e.Style.BackColor = Color.Silver
                    e.Style.ForeColor = Color.Black

                End If

            End If

            If oS IsNot Nothing Then
                Select Case e.Column.DataIndex
                    Case FASTDataIndex.Offer, FASTDataIndex.OfferEdge, FASTDataIndex.OfferVolume
                        ' Offer-side cells are shaded when the best offer edge is positive, unless
                        ' the heat map is switched off for that column type (edge, size or price).
                        If oS.BestOfferEdge IsNot Nothing AndAlso oS.BestOfferEdge > 0 Then
                            Dim bskipbidoffer As Boolean
                            If (e.Column.DataIndex = FASTDataIndex.OfferEdge AndAlso SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.DisableHeapMapOnEdge = True) _
                                OrElse (e.Column.DataIndex = FASTDataIndex.OfferVolume AndAlso SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.DisableHeapMapOnSize = True) _
                                OrElse (e.Column.DataIndex = FASTDataIndex.Offer AndAlso SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.DisableHeapMapOnPrice = True) _
                            Then
                                bskipbidoffer = True
                            End If

                            If Not bskipbidoffer Then
                                e.Style.BackColor = SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.BackColor
                                e.Style.ForeColor = SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.FontColor
                            End If
                        End If

                    Case FASTDataIndex.BidEdge, FASTDataIndex.BidVolume, FASTDataIndex.Bid
                        ' Bid-side cells follow the same rule using the best bid edge and the
                        ' bid-over colours.
                        If oS.BestBidEdge IsNot Nothing AndAlso oS.BestBidEdge > 0 Then

                            Dim bskipbidoffer As Boolean
                            If (e.Column.DataIndex = FASTDataIndex.BidEdge AndAlso SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.DisableHeapMapOnEdge = True) _
                                OrElse (e.Column.DataIndex = FASTDataIndex.BidVolume AndAlso SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.DisableHeapMapOnSize = True) _
                                OrElse (e.Column.DataIndex = FASTDataIndex.Bid AndAlso SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.DisableHeapMapOnPrice = True) _
                            Then
                                bskipbidoffer = True
                            End If

                            If Not bskipbidoffer Then
                                e.Style.BackColor = SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.BackColor
                                e.Style.ForeColor = SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.FontColor
                            End If

                        End If

                    Case FASTDataIndex.LastTrade, FASTDataIndex.LastTradeVolume, FASTDataIndex.LastTradeTime
                        'heat map last trade
                        If Not SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.DisableHeapMapOnLastTrade Then
                            ' Age of the last trade. Duration makes it non-negative, so a trade
                            ' time slightly ahead of the local clock still counts as recent.
                            Dim dTime As DateTime = HighResolutionDateTime.Now()
                            Dim t As TimeSpan = dTime.Subtract(oS.LastTradeTime)
                            t = t.Duration
                            'only shadow for the configured delay after trade
                            If t.TotalMilliseconds <= SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeConditionalFormattingDelayAmount * 1000 Then
                                mbRefreshRequired = True
                                ' Bid-side trades use the buyer-aggressor colours and offer-side
                                ' trades the seller-aggressor colours; any other value leaves the
                                ' earlier colours in place.
                                If oS.TradeAtBidorOffer = BidOffer.Bid Then
                                    e.Style.BackColor = SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeBuyerAggressor.BackColor
                                    e.Style.ForeColor = SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeBuyerAggressor.FontColor
                                ElseIf oS.TradeAtBidorOffer = BidOffer.Offer Then
                                    e.Style.BackColor = SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeSellerAggressor.BackColor
                                    e.Style.ForeColor = SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.LastTradeSellerAggressor.FontColor
                                End If
                            End If
                        End If
                    Case FASTDataIndex.NetEdgeDollars, FASTDataIndex.NetEdge
                        ' Net-edge cells take the bid colours when the bid edge is positive and
                        ' otherwise the offer colours when the offer edge is positive. These
                        ' columns do not consult the per-column disable options.
                        If oS.BestBidEdge > 0 Then
                            e.Style.BackColor = SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.BackColor
                            e.Style.ForeColor = SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceBidOver.FontColor
                        ElseIf oS.BestOfferEdge > 0 Then
                            e.Style.BackColor = SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.BackColor
                            e.Style.ForeColor = SharedSettingsHost.Instance.DisplaySettings.OptionsGlobalHeatMap.HeatMapPriceOfferUnder.FontColor
                        End If

                End Select

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
#End Region

#Region "On Shared Settings Changed"
    ''' <summary>
    ''' Reapplies fonts and tooltip activation when the Display bit is present in the SettingType
    ''' flags. The toolstrip uses the tab font size and style and the grid uses the grid font size
    ''' and style, and both keep this control's font family.
    ''' </summary>
    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As Settings.DefaultSettings.SettingType)
        ' Fonts
        Try
            If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then
                Dim myFont = New Font(Me.Font.FontFamily, SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize, SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)

                tsStrategyRanking.Font = myFont

                pgRanking.Font = New Font(Me.Font.FontFamily, SharedSettingsHost.Instance.DisplaySettings.Styles.GridDisplay.FontSize, SharedSettingsHost.Instance.DisplaySettings.Styles.GridDisplay.FontStyle)
                ttTips.Active = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips

            End If
        Catch ex As Exception
            Tracing.ErrorTrace("frmFaSTBoard.OnCoreSettingsChanged(), Error: {0}", _
                                                          ex)
        End Try
    End Sub
#End Region

#Region "Display Filter"

    ''' <summary>
    ''' Reapplies the active view: row filter first, then sorts, then commit and repaint, and
    ''' finally the views-button tooltip with the view's name. moViewConfig must be set before this
    ''' runs.
    ''' </summary>
    Private Sub DisplayRefresh()
        Try

            'filter
            pgRanking.SetRowFilter(moViewConfig)

            SetColumnSort(moViewConfig)


            pgRanking.CommitChanges()
            pgRanking.Refresh()
            SetToolTipsForViews()

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Resets every currently sorted column, then sorts by each configured entry of the view in
    ''' list order. Each entry is mapped to a column through FilterToDataIndex and GetColumnName;
    ''' for example, a WeightedDelta sort with Abs on sorts the "ABSWDelta" column. Unconfigured
    ''' entries are skipped, and EndSort sits in Finally so the sort batch is closed even on error.
    ''' </summary>
    Private Sub SetColumnSort(ByVal view As ViewConfig)
        pgRanking.BeginSort()
        Try
            Dim aSorted() As GridColumn = pgRanking.SortedGridColumns
            ' Cleared first so that sorts from the previous view do not linger alongside the new
            ' ones.
            For iCol As Integer = 0 To aSorted.Length - 1
                aSorted(iCol).SortDirection = SortDirection.None
            Next

            For Each s As SortConfig In view.Sorts
                If s.IsConfigured Then
                    Dim col As GridColumn = pgRanking.Columns(GetColumnName(FilterToDataIndex(s.Sort, s.Abs)))
                    pgRanking.SortColumn(col, s.Direction, True)
                End If


            Next
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        Finally
            pgRanking.EndSort()
        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds the views menu from the shared list each time it opens, so views that were added or
    ''' removed show up. Each item's Tag carries its view's ObjectId, which the loop below uses to
    ''' bold the active view.
    ''' </summary>
    Private Sub ddbViews_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddbViews.DropDownOpening
        Try
            ddmViews.Items.Clear()
            For Each view As ViewConfig In SharedSettingsHost.Instance.FASTViews
                Dim tsmi As New ToolStripBetterMenuItem(view.ViewName, Nothing, "")
                tsmi.Tag = view.ObjectId
                ' A click makes the captured view active and always refreshes, so picking the
                ' current view again reapplies its filter and sorts.
                AddHandler tsmi.Click, Sub(s1, e1)
                                           If view IsNot moViewConfig Then
                                               moViewConfig = view
                                               RaiseEvent ViewChanged()
                                           End If
                                           DisplayRefresh()

                                       End Sub
                ddmViews.Items.Add(tsmi)
            Next

            For Each k As ToolStripBetterMenuItem In ddmViews.Items
                ' Object.Equals compares the ObjectId with the boxed Tag by value, and only the
                ' first match is bolded.
                If Object.Equals(moViewConfig.ObjectId, k.Tag) Then
                    With k
                        .Font = New Font(.Font.FontFamily, .Font.Size, FontStyle.Bold)
                    End With
                    Exit For
                End If
            Next
            SetToolTipsForViews()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Only changes in the FastBoardViews category trigger a refresh here; every other category is
    ''' ignored by this handler.
    ''' </summary>
    Private Sub SharedSettingsHost_SettingsChanged(ByVal sender As Object, ByVal e As SharedSettingsChangedEventArgs)
        Try
            If e.Category = SharedSettingsChangedCategory.FastBoardViews Then
                DisplayRefresh()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region "Tooltips"

    ''' <summary>
    ''' Sets localized tooltip text for the properties and contract buttons; whether the tips show
    ''' automatically follows ShowTooltips.
    ''' </summary>
    Private Sub SetToolTips()
        Try


            btnProperties.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Properities and settings.")
            btnProperties.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips

            btnAddContract.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Add or remove a contract")
            btnAddContract.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips



        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


    ''' <summary>
    ''' Puts the active view's name in the views-button tooltip, giving " ' Spreads ' view: press to
    ''' change view" for a view named Spreads with English resources. Does nothing before a view is
    ''' chosen.
    ''' </summary>
    Public Sub SetToolTipsForViews()
        Try
            If moViewConfig IsNot Nothing Then
                ddbViews.AutoToolTip = False


                Dim sViewName As String = moViewConfig.ViewName
                Dim sView As String = ResourceManager.GetResourceString(Me.GetType, "view")
                Dim sToolTipValue As String = ResourceManager.GetResourceString(Me.GetType, "press to change view")
                Dim sToolTipText As String = String.Format(" ' {0} ' {1}: {2}", sViewName, sView, sToolTipValue)
                ddbViews.ToolTipText = sToolTipText
                ddbViews.AutoToolTip = SharedSettingsHost.Instance.OptionsGlobalSettings.ShowTooltips
            End If
        Catch ex As Exception

            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#Region "Naming"

    ''' <summary>
    ''' Builds the window title from the view name, the contracts and the board title. One contract
    ''' gives "ID - title", and several give their distinct IDs joined by " / " inside parentheses.
    ''' A view name longer than 15 characters is cut to 12 characters plus "...", so "Highest Volume
    ''' Spreads" becomes "Highest Volu...".
    ''' </summary>
    Public Overloads Function GetDescription() As String
        Dim sTitle As String = ResourceManager.GetResourceString(Me.GetType(), "Filter And SorT Board")
        Dim sb As String = ""
        Dim sDesc As String = sTitle

        Try

            If moContractList.Count = 1 Then

                sDesc = String.Format("{0} - {1}", moContractList(0).ContractID, sTitle)

            ElseIf moContractList.Count > 1 Then
                ' Keyed by ContractID, so contracts from different exchanges that share an ID
                ' appear only once.
                Dim oDict1 As New Dictionary(Of String, String)
                For Each c As Contract In moContractList
                    oDict1.Item(c.ContractID) = c.ContractID
                Next

                sb = Join(oDict1.Select(Function(item) String.Format("{0}", item.Value)).ToArray(), " / ")
                sDesc = String.Format("( {0} ) {1}", sb, sTitle)

            End If

            Dim sViewName As String = moViewConfig.ViewName
            If sViewName.Length > 15 Then
                sViewName = sViewName.Substring(0, 12) & "..."
            End If

            sDesc = String.Format("{0} - {1}", sViewName, sDesc)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        ' If a step throws, the description built up to that point is still returned.
        GetDescription = sDesc
    End Function


#End Region

#Region "ColumnNameAttribute"
    ''' <summary>
    ''' Attaches the grid column key to a FASTDataIndex member; GetColumnName reads it back by
    ''' reflection.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Field, AllowMultiple:=False, Inherited:=True)> _
    Private Class ColumnNameAttribute
        Inherits Attribute
        Private msName As String = ""

        Public ReadOnly Property Name() As String
            Get
                Return msName
            End Get
        End Property

        Public Sub New(ByVal name As String)
            msName = name
        End Sub
    End Class
#End Region

#Region "PERFGRID NAMES"

    ''' <summary>
    ''' Column identities. Each member's integer, starting at 0 for ID and rising by one, is the
    ''' cell index that CreateColumns and every RowData lookup use, and its attribute gives the
    ''' column key. Inserting a member mid-list shifts every later index.
    ''' </summary>
    Public Enum FASTDataIndex As Integer

        ''' <summary>
        ''' key
        ''' </summary>       
        <ColumnNameAttribute("ID")> ID = 0

        ''' <summary>
        ''' SnapshotRowData
        ''' </summary>      
        <ColumnNameAttribute("GridRow")> SnapshotRowData

        ''' <summary>
        ''' NPShadowNetEdge $
        ''' </summary>      
        <ColumnNameAttribute("NetEdge$")> NetEdgeDollars

        ''' <summary>
        ''' NPShadowNetEdge in ticks
        ''' </summary>      
        <ColumnNameAttribute("NetEdge")> NetEdge

        ''' <summary>
        ''' ActivityLevel
        ''' </summary>      
        <ColumnNameAttribute("ActivityLevel")> ActivityLevel

        ''' <summary>
        ''' time from trade
        ''' </summary>      
        <ColumnNameAttribute("TTC")> TTC

        ''' <summary>
        ''' time from trade volume
        ''' </summary>      
        <ColumnNameAttribute("TTV")> TTV

        ''' <summary>
        ''' average volume per trade
        ''' </summary>      
        <ColumnNameAttribute("AverageVolumePerTrade")> AverageVolumePerTrade

        ''' <summary>
        ''' Description
        ''' </summary>       
        <ColumnNameAttribute("MarketDescription")> MarketDescription

        ''' <summary>
        ''' Highest Bid Volume
        ''' </summary>      
        <ColumnNameAttribute("BidVolume")> BidVolume

        ''' <summary>
        ''' Edge at Best Bid
        ''' </summary>      
        <ColumnNameAttribute("BidEdge")> BidEdge

        ''' <summary>
        ''' Highest Bid Price
        ''' </summary>       
        <ColumnNameAttribute("Bid")> Bid

        ''' <summary>
        ''' Theorerical value
        ''' </summary>      
        <ColumnNameAttribute("Theo")> Theoretical

        ''' <summary>
        ''' Lowest Offer Price
        ''' </summary>       
        <ColumnNameAttribute("Offer")> Offer

        ''' <summary>
        ''' Edge at Best Offer
        ''' </summary>       
        <ColumnNameAttribute("OfferEdge")> OfferEdge

        ''' <summary>
        ''' Lowest Offer Volume
        ''' </summary>      
        <ColumnNameAttribute("OfferVolume")> OfferVolume

        ''' <summary>
        ''' Last Trade Price
        ''' </summary>       
        <ColumnNameAttribute("LastTrade")> LastTrade

        ''' <summary>
        ''' Last Trade Volume
        ''' </summary>      
        <ColumnNameAttribute("LastTradeVol")> LastTradeVolume

        ''' <summary>
        ''' Some keys from here on differ from the member names; for example, WeightedDelta is keyed
        ''' "WDelta" and VegaDollars "Vega$".
        ''' </summary>
        <ColumnNameAttribute("Delta")> Delta
        <ColumnNameAttribute("WDelta")> WeightedDelta
        <ColumnNameAttribute("Vega")> Vega
        <ColumnNameAttribute("Vega$")> VegaDollars
        <ColumnNameAttribute("OEV")> OEV
        <ColumnNameAttribute("Gamma")> Gamma
        <ColumnNameAttribute("OEG")> OEG
        <ColumnNameAttribute("Theta")> Theta
        <ColumnNameAttribute("Theta$")> ThetaDollars
        <ColumnNameAttribute("OET")> OET

        'Ranking strategyitem template. 
        <ColumnNameAttribute("T4Template")> Template
        'exchange strategyitem template.
        <ColumnNameAttribute("ExchangeTemplate")> ExchangeTemplate

        <ColumnNameAttribute("LastTradeTime")> LastTradeTime


        ''' <summary>
        ''' Absolute-value twins, selected by FilterToDataIndex for abs sorts and defined as columns
        ''' in CreateColumns.
        ''' </summary>
        <ColumnNameAttribute("ABSDelta")> ABSDelta
        <ColumnNameAttribute("ABSWDelta")> ABSWeightedDelta
        <ColumnNameAttribute("ABSVega$")> ABSVegaDollars
        <ColumnNameAttribute("ABSOEV")> ABSOEV
        <ColumnNameAttribute("ABSGamma")> ABSGamma
        <ColumnNameAttribute("ABSOEG")> ABSOEG
        <ColumnNameAttribute("ABSTheta$")> ABSThetaDollars
        <ColumnNameAttribute("ABSOET")> ABSOET
        ''' <summary>
        ''' LastorRFQTime is keyed "Time".
        ''' </summary>
        <ColumnNameAttribute("Time")> LastorRFQTime
        <ColumnNameAttribute("DTE")> DTE
    End Enum

    ''' <summary>
    ''' Returns the ColumnNameAttribute text for a member, so ThetaDollars gives "Theta$", or the
    ''' member name when no attribute is present.
    ''' </summary>
    Public Shared Function GetColumnName(ByVal dataindex As FASTDataIndex) As String
        Dim fi As FieldInfo = GetType(FASTDataIndex).GetField(dataindex.ToString)
        Dim oNAttr() As ColumnNameAttribute = CType(fi.GetCustomAttributes(GetType(ColumnNameAttribute), False), ColumnNameAttribute())
        If oNAttr.Length > 0 Then
            Return oNAttr(0).Name
        End If

        Return dataindex.ToString
    End Function

#End Region

End Class
End Namespace
