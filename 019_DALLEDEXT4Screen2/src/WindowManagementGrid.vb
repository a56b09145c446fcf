' Lists saved window definitions in a grid and lets the user open, rename, remove, flag or add
' them. Each grid row comes from SavedWindow.ToArray, and the row's SavedWindow slot holds the
' object that every click, edit and draw handler reads back. The Defaults and Saved tabs each pick
' a grid layout of the same name and set meWindowViewType. Filtering, the open-window prompts,
' adding and the default caption all read meWindowViewType. Edits go to
' GlobalCore.Settings.SavedWindows, and that list's Added and Removed events change the grid rows.
Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.UserEdit.Editors
Imports DALLEDEX.T4Grid.UserEdit.Components
Imports DALLEDEX.T4Grid

''' <summary>
''' The constructor builds tabs, grid settings and both layouts before any rows exist. Rows appear
''' later, when the Load handler calls DisplayWindows and when the saved window list raises events.
''' </summary>
Public Class WindowManagementGrid
    Inherits ctlCoreBase
    Implements APIPlus.ISettings

    ''' <summary>
    ''' The names Defaults and Saved are used as grid layout names and as tab item names, so SetView
    ''' and the Load handler can match a tab to a layout by string. Undefined has no layout or tab.
    ''' </summary>
    Public Enum WindowViewType
        Undefined
        Defaults
        Saved
    End Enum

    ''' <summary>
    ''' These values are both column data indexes and slots in the array from SavedWindow.ToArray.
    ''' The SavedWindow slot holds the SavedWindow object itself, which the handlers cast back with
    ''' CType.
    ''' </summary>
    Public Enum SWColDataIndex
        UniqueID
        SavedState
        WindowName
        WindowDescription
        Text
        SavedWindow
    End Enum

    Public Event ViewDescription(ByVal pstrDescription As String)

#Region "Form Load/Paint"

    ''' <summary>
    ''' The order matters: tabs and grid settings come first, then both layouts get columns. The
    ''' list fields are wired last, so no list event can reach the grid before its layouts exist.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.SuspendLayout()
        InitializeScreenText()

        Try

            ' This sets a literal caption after InitializeScreenText has already set bbAdd.Text
            ' from resources, so this literal is the text the button ends up with.
            Me.bbAdd.Text = "Add Window"
            Me.bbAdd.TextAlign = ContentAlignment.MiddleCenter

            CreateTabs()
            InitGrid()

            ' Columns are built once for each layout. The Saved layout gets the same columns as
            ' Defaults except the Default check box column.
            CreateColumns(WindowViewType.Defaults)
            CreateColumns(WindowViewType.Saved)

            ' Assigning the WithEvents fields attaches this control's SavedWindowAdded, Changed
            ' and Removed handlers to the shared list. When GlobalCore is Nothing, for example at
            ' design time, the grid never receives list events.
            If GlobalCore IsNot Nothing Then
                moForms = GlobalCore.Forms
                moSavedWindowsList = GlobalCore.Settings.SavedWindows
            End If
            Me.mnuContext.Renderer = StandardRenderer.DefaultRenderer

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Me.ResumeLayout(False)

    End Sub

    Private WithEvents moForms As Forms
    Private WithEvents moSavedWindowsList As SavedWindowList
    ''' <summary>
    ''' This is the current tab. IsRowFiltered, the New and Default click actions, bbAdd_Click and
    ''' the picker's default caption all branch on it, so it must be set before SetView runs.
    ''' </summary>
    Private meWindowViewType As WindowViewType = WindowViewType.Defaults

    ''' <summary>
    ''' These grid settings apply to both layouts. Any exception is traced and the control is still
    ''' built, with whatever settings were applied before the failure.
    ''' </summary>
    Private Sub InitGrid()

        Try
            With pgWindows
                .AsyncMode = AsyncMode.Off
                .SelectionMode = SelectionMode.SelectAllAlways
                ' Xor flips the SmartSelectionColor bit relative to its current default, then the
                ' fixed LightGray back color is applied to selected rows.
                .DefaultGridStyles.SelectedRow.StyleFlags = .DefaultGridStyles.SelectedRow.StyleFlags Xor StyleFlags.SmartSelectionColor
                .DefaultGridStyles.SelectedRow.BackColor = Color.LightGray
                .AutoSizeOnFontChange = BestFitType.AutoSize
                ' Find lookups use the UniqueID slot, which is also the data index of the New and
                ' Remove columns.
                .SetFindDataIndex(SWColDataIndex.UniqueID)
                .DefaultGridStyles.Grid.AllMargins = 2
                .BestFitMaxRows = 10
                .GroupMode = GroupMode.SingleLevel
                .Dock = DockStyle.Fill
                .EditMode = EditMode.EditAlways
                .FocusMode = FocusMode.RowFocus
                .WrapRowFocus = True
                .AllowUserSorting = False
                .UpdateStyle()
            End With
            ' The controller is kept in a field so the best-fit menu handling on mnuContext lasts
            ' as long as the control.
            moBestFitController = New MenuControllerBestFitColumns(pgWindows, mnuContext)

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

#End Region

#Region "Interface"

    ''' <summary>
    ''' First the stored grid layout settings are restored from the node. Then the Display branch of
    ''' OnCoreSettingsChanged runs, so the tab and button fonts follow the current display styles.
    ''' </summary>
    Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements DALLEDEX.APIPlus.ISettings.LoadSettings
        pgWindows.LoadSettings(poNode)
        OnCoreSettingsChanged(Settings.DefaultSettings.SettingType.Display)
    End Sub

    ''' <summary>
    ''' pblnMinimum is not passed on; the grid always saves with False.
    ''' </summary>
    Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements DALLEDEX.APIPlus.ISettings.SaveSettings
        pgWindows.SaveSettings(poNode, False)
    End Sub

    ''' <summary>
    ''' This is one of two handlers attached to Me.Load. Both select a tab, but only
    ''' WindowManagementGrid_Load also fills the rows through DisplayWindows.
    ''' </summary>
    Private Sub WidnowManagementGrid_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Try
            Me.SuspendLayout()

            If Me.ddTabs IsNot Nothing Then
                ' An empty tab strip selects nothing. Otherwise the tab whose name matches the
                ' restored layout is chosen, or Defaults when no layout is selected.
                If Me.ddTabs.Count = 0 Then
                ElseIf Me.pgWindows.SelectedGridLayout IsNot Nothing Then
                    Me.ddTabs.SelectItem(Me.pgWindows.SelectedGridLayout.LayoutName, True)
                Else
                    Me.ddTabs.SelectItem(WindowViewType.Defaults.ToString, True)
                End If
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        Finally
            Me.ResumeLayout()
        End Try

    End Sub

#End Region

#Region "Views"

    ''' <summary>
    ''' This switches the grid to the layout named by meWindowViewType. If that layout has no sort,
    ''' it falls back to sorting by the Name (Text) column.
    ''' </summary>
    Private Sub SetView()

        Me.SuspendLayout()
        ' BeginUpdate and BeginSort are paired with EndSort and EndUpdate in the Finally block.
        ' That way a failed layout switch never leaves the grid frozen or mid-sort.
        pgWindows.BeginUpdate()
        pgWindows.BeginSort()

        Try
            ' The layout name comes from the enum string, the same string CreateColumns used when
            ' it created the layout.
            pgWindows.SetGridLayout(meWindowViewType.ToString)
            ' A layout restored by LoadSettings can arrive with no sorted columns. Sorting by Text
            ' ascending then keeps rows in name order instead of insertion order.
            If pgWindows.SelectedGridLayout.SortedColumns.Count = 0 Then
                Dim loCol As PerfGridColumn = pgWindows.SelectedGridLayout.Columns.Item(SWColDataIndex.Text.ToString)
                If loCol IsNot Nothing Then pgWindows.SortColumn(loCol, SortDirection.Ascending, False)
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        Finally
            pgWindows.EndSort()
            pgWindows.EndUpdate()
            Me.ResumeLayout()
        End Try

    End Sub

    ''' <summary>
    ''' Each layout is grouped and sorted by Window Description, then sorted by Name. The Default
    ''' check box column exists only on the Defaults layout, so the SavedState click action can only
    ''' come from that tab.
    ''' </summary>
    Private Sub CreateColumns(ByVal peWindowViewType As WindowViewType)

        Try
            Dim loCol As PerfGridColumn = pgWindows.AddColumn(peWindowViewType.ToString, SWColDataIndex.WindowDescription.ToString, SWColDataIndex.WindowDescription, GetResourceString(Me.GetType, "Window Description"), False, TextAlignment.BottomLeft, FormatType.Text, "", 80, False, True, "", Nothing, "")
            loCol.SortDirection = SortDirection.Ascending

            Dim loTextCol As PerfGridColumn = pgWindows.AddColumn(peWindowViewType.ToString, SWColDataIndex.Text.ToString, SWColDataIndex.Text, GetResourceString(Me.GetType, "Name"), True, TextAlignment.BottomLeft, FormatType.Text, "", 300, False, False, "", New TextEditor, "")
            loTextCol.SortDirection = SortDirection.Ascending

            Dim loCol8 As PerfGridColumn
            ' The Saved layout has no SavedState column. As a result, a SavedState click case
            ' never arises for saved rows.
            If peWindowViewType = WindowViewType.Defaults Then
                loCol8 = pgWindows.AddColumn(peWindowViewType.ToString, SWColDataIndex.SavedState.ToString, SWColDataIndex.SavedState, GetResourceString(Me.GetType, "Default"), True, TextAlignment.BottomLeft, FormatType.Text, "", 60, False, False, "", New CheckBoxEditor, "")
                loCol8.MinWidth = 60
            End If

            ' The New and Remove columns both use the UniqueID data index. MouseAction and
            ' CustomDrawGridCell tell them apart by column name, not by data index.
            Dim loCol6 As PerfGridColumn = pgWindows.AddColumn(peWindowViewType.ToString, "New", CInt(SWColDataIndex.UniqueID), GetResourceString(Me.GetType, "Open New"), True, DALLEDEX.T4Grid.TextAlignment.BottomLeft, FormatType.Text, "", 60, False, False, "", Nothing, "")
            loCol6.MinWidth = 60
            Dim loCol7 As PerfGridColumn = pgWindows.AddColumn(peWindowViewType.ToString, "Remove", CInt(SWColDataIndex.UniqueID), GetResourceString(Me.GetType, "Remove"), True, DALLEDEX.T4Grid.TextAlignment.BottomLeft, FormatType.Text, "", 60, False, False, "", Nothing, "")
            loCol7.MinWidth = 60

            ' Grouping and sorting are set on the layout object just created. Clearing each list
            ' first makes sure these are the only group and sort keys.
            Dim loSwLevel As PerfGridLayout = pgWindows.Item(peWindowViewType.ToString)

            ' The grid is grouped by description, and CustomDrawGroupRow draws that column's group
            ' header text itself.
            loSwLevel.GroupedColumns.Clear()
            loSwLevel.GroupedColumns.Add(loCol)

            loSwLevel.SortedColumns.Clear()
            loSwLevel.SortedColumns.Add(loCol)
            loSwLevel.SortedColumns.Add(loTextCol)

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Only edits to the Name (Text) column are handled. A rename is accepted unless another saved
    ''' window of the same Window kind already has that name.
    ''' </summary>
    Private Sub pgWindows_EditValueCommitted(ByVal sender As Object, ByVal e As DALLEDEX.T4Grid.GridEditorEventArgs) Handles pgWindows.EditValueCommitted

        If GlobalCore IsNot Nothing Then
            Select Case e.Column.DataIndex
                Case SWColDataIndex.Text ' Changing Name
                    Dim loSavedWindow As SavedWindow = CType(e.Row(SWColDataIndex.SavedWindow), SavedWindow)
                    ' An unchanged value exits early, so no duplicate scan or tip happens.
                    If CStr(e.NewValue) = CStr(e.OldValue) Then Exit Sub
                    Dim lblnCancel As Boolean = False
                    Dim loSW As SavedWindow
                    ' The scan includes the edited window itself. Renaming "Chart" to "Chart "
                    ' passes the exact check above, but after Trim and UCase it equals its own
                    ' entry, so it is rejected as a duplicate.
                    For Each loSW In GlobalCore.Settings.SavedWindows
                        If loSW.Window = loSavedWindow.Window Then
                            ' The match ignores case and outer spaces, and only windows of the
                            ' same kind are compared. "My Board" on a Chart entry does not block
                            ' "my board" on an AccountBoard entry.
                            If UCase(Trim(loSW.Text)) = UCase(Trim(CStr(e.NewValue))) Then lblnCancel = True : Exit For
                        End If
                    Next
                    If lblnCancel = False Then
                        loSavedWindow.Text = CStr(e.NewValue)
                    Else
                        Tip(Me.ParentForm, "There is already a saved window by the name " & CStr(e.NewValue) & ".", 1000)
                        ' loSavedWindow.Text was not changed, so ToArray still carries the old
                        ' name. Writing it back undoes the edit shown in the cell.
                        pgWindows.UpdateRow(e.Row, loSavedWindow.ToArray)
                    End If
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Custom drawing applies only when the group level is the Window Description column. Other
    ''' grouped columns fall through to the grid's default drawing because e.Handled stays False.
    ''' </summary>
    Private Sub pgWindows_CustomDrawGroupRow(ByVal sender As Object, ByVal e As DALLEDEX.T4Grid.CustomDrawGroupRowEventArgs) Handles pgWindows.CustomDrawGroupRow
        Dim lstrColName As String = pgWindows.GroupedColumns(e.GroupLevel).Name

        Try
            If lstrColName = SWColDataIndex.WindowDescription.ToString Then
                Dim loSF As New StringFormat
                loSF.Trimming = StringTrimming.EllipsisCharacter
                loSF.FormatFlags = StringFormatFlags.NoWrap

                ' Background, border and glyph are drawn first, then the text is clipped to
                ' GroupTextRect. It stays on one line and is cut with an ellipsis.
                e.DrawGroupRowBackgroundAndBorders()
                e.DrawExpandCollapseGlyph()
                ' The graphics state is saved so that the clip set below is undone in Finally.
                ' Without this, later group rows would be drawn inside this row's text rectangle.
                Dim loState As System.Drawing.Drawing2D.GraphicsState = e.Graphics.Save()
                Try
                    e.Graphics.SetClip(e.GroupTextRect, System.Drawing.Drawing2D.CombineMode.Intersect)

                    Dim lDesc As String = DirectCast(e.GroupRow.Item(SWColDataIndex.WindowDescription), String)
                    Using loBrush As New SolidBrush(e.Style.ForeColor)
                        e.Graphics.DrawString(String.Format("{0}", lDesc), e.GraphicsCache.GetFont(e.Style, Me.DefaultFont), loBrush, e.GroupTextRect.X, e.GroupTextRect.Y, loSF)
                    End Using

                Catch ex As Exception
                    modTrace.TraceException(TraceLevel.Error, ex, "", "")
                Finally
                    e.Graphics.Restore(loState)
                    loSF.Dispose()
                End Try
                ' This is set even when the inner drawing traced an exception, so the grid does
                ' not redraw the header over a partly drawn one.
                e.Handled = True
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

#End Region

#Region "Window Selection"

    ''' <summary>
    ''' Actions run on mouse-up, and the column name picks the action. pMouseButton is not checked,
    ''' so any button release on a cell acts the same way.
    ''' </summary>
    Private Sub pgWindows_MouseAction(ByVal poRow As T4Grid.GridRow, ByVal poCol As T4Grid.GridColumn, ByVal pblnMouseUp As Boolean, ByVal pMouseButton As System.Windows.Forms.MouseButtons, ByVal poHitInfo As T4Grid.HitInfo) Handles pgWindows.MouseAction
        Try
            ' The SavedWindow comes from the row's SavedWindow slot, and its Node is handed to
            ' every New call as the new window's stored settings.
            If pblnMouseUp = True Then
                Dim loSW As SavedWindow = CType(poRow.Item(SWColDataIndex.SavedWindow), SavedWindow)

                Trace.WriteLine(String.Format("WindowManagementGrid::pgWindows_MouseAction {0}", loSW.Window.ToString))

                ' Clicks on other columns, such as Name or Window Description, match no case and
                ' do nothing here.
                Select Case poCol.Name
                    Case "New"
                        ' Contract-based kinds branch on meWindowViewType. On the Defaults tab
                        ' they prompt for a contract and open nothing when the picker returns
                        ' Nothing. On the Saved tab they pass Nothing as the contract.
                        Select Case loSW.Window

                            Case T4ClientWindow.AccountBoard
                                GlobalCore.NewAccountBoardWindow(loSW.Node, AccountBoard.Definitions.AccountViewType.Undefined)
                            Case T4ClientWindow.FirmBoard
                                GlobalCore.NewFirmBoardWindow(loSW.Node, Definitions.FirmViewType.Undefined)
                            Case T4ClientWindow.Chart
                                ' The same Defaults-prompt, Saved-Nothing pattern repeats for
                                ' MarketProfile, SpreadMatrix, ForwardCurves, Contract and
                                ' MarketHistory, each with its own picker title.
                                If meWindowViewType = WindowViewType.Defaults Then
                                    Dim loContract As APIPlus.Contract
                                    loContract = GlobalCore.Host.MarketData.ContractPicker(ResourceManager.GetResourceString(Me.GetType, "New Chart Window"), ResourceManager.GetResourceString(Me.GetType, "Please select the contract", ResourceStringFormatType.ucfirst), Nothing, Nothing, Nothing)
                                    If loContract IsNot Nothing Then GlobalCore.NewChartWindow(loSW.Node, loContract, "")
                                Else
                                    GlobalCore.NewChartWindow(loSW.Node, Nothing, "")
                                End If
                            Case T4ClientWindow.MarketProfile
                                If meWindowViewType = WindowViewType.Defaults Then
                                    Dim loContract As APIPlus.Contract
                                    loContract = GlobalCore.Host.MarketData.ContractPicker(ResourceManager.GetResourceString(Me.GetType, "New Market Profile Window"), ResourceManager.GetResourceString(Me.GetType, "Please select the contract", ResourceStringFormatType.ucfirst), Nothing, Nothing, Nothing)
                                    If loContract IsNot Nothing Then GlobalCore.NewMarketProfileWindow(loSW.Node, loContract, "")
                                Else
                                    GlobalCore.NewMarketProfileWindow(loSW.Node, Nothing, "")
                                End If
                            Case T4ClientWindow.SpreadMatrix
                                If meWindowViewType = WindowViewType.Defaults Then
                                    Dim loContract As APIPlus.Contract
                                    loContract = GlobalCore.Host.MarketData.ContractPicker(ResourceManager.GetResourceString(Me.GetType, "New Spread Matrix Window"), ResourceManager.GetResourceString(Me.GetType, "Please select the contract", ResourceStringFormatType.ucfirst), Nothing, Nothing, Nothing)
                                    If loContract IsNot Nothing Then GlobalCore.NewSpreadMatrixWindow(loSW.Node, loContract, "")
                                Else
                                    GlobalCore.NewSpreadMatrixWindow(loSW.Node, Nothing, "")
                                End If
                            Case T4ClientWindow.ForwardCurves
                                If meWindowViewType = WindowViewType.Defaults Then
                                    Dim loContract As APIPlus.Contract
                                    loContract = GlobalCore.Host.MarketData.ContractPicker(ResourceManager.GetResourceString(Me.GetType, "New Forward Curves Window"), ResourceManager.GetResourceString(Me.GetType, "Please select the contract", ResourceStringFormatType.ucfirst), Nothing, Nothing, Nothing)
                                    If loContract IsNot Nothing Then GlobalCore.NewForwardCurvesWindow(loSW.Node, loContract, "")
                                Else
                                    GlobalCore.NewForwardCurvesWindow(loSW.Node, Nothing, "")
                                End If
                            Case T4ClientWindow.OptionsSheet
                                If meWindowViewType = WindowViewType.Defaults Then
                                    Dim loList As List(Of APIPlus.ContractExpiry) = Nothing
                                    ' The expiry picker returns True on success and fills loList
                                    ' ByRef. The window opens only when it returned True and the
                                    ' list is not Nothing. On the Saved tab the overload without a
                                    ' list is used.
                                    If GlobalCore.Host.MarketData.ContractExpiryPicker(loList, GetResourceString(GetType(OptionSheet.frmOptionSheet), "New Option Sheet Window"), GetResourceString(GetType(OptionSheet.frmOptionSheet), "Please select the contract expiry months", ResourceStringFormatType.ucfirst), Nothing, Nothing) Then
                                        If loList IsNot Nothing Then
                                            GlobalCore.NewOptionSheetWindow(loSW.Node, loList)
                                        End If
                                    End If
                                Else
                                    GlobalCore.NewOptionSheetWindow(loSW.Node)
                                End If
                            Case T4ClientWindow.Contract
                                If meWindowViewType = WindowViewType.Defaults Then
                                    Dim loContract As APIPlus.Contract
                                    loContract = GlobalCore.Host.MarketData.ContractPicker(ResourceManager.GetResourceString(Me.GetType, "New Contract Window"), ResourceManager.GetResourceString(Me.GetType, "Please select the contract", ResourceStringFormatType.ucfirst), Nothing, Nothing, Nothing)
                                    If loContract IsNot Nothing Then GlobalCore.NewContractWindow(loSW.Node, loContract, "", "", Nothing, "")
                                Else
                                    GlobalCore.NewContractWindow(loSW.Node, Nothing, "", "", Nothing, "")
                                End If
                            Case T4ClientWindow.MarketHistory
                                If meWindowViewType = WindowViewType.Defaults Then
                                    Dim loContract As APIPlus.Contract
                                    loContract = GlobalCore.Host.MarketData.ContractPicker(ResourceManager.GetResourceString(Me.GetType, "New Market History Window"), ResourceManager.GetResourceString(Me.GetType, "Please select the contract", ResourceStringFormatType.ucfirst), Nothing, Nothing, Nothing)
                                    If loContract IsNot Nothing Then GlobalCore.NewMarketHistoryWindow(loSW.Node, loContract, "")
                                Else
                                    GlobalCore.NewMarketHistoryWindow(loSW.Node, Nothing, "")
                                End If
                            Case T4ClientWindow.OrderBook
                                GlobalCore.NewOrderbookWindow(loSW.Node, "", OrderBook.OrderBookGrid.OrderViewType.Undefined)
                            Case T4ClientWindow.QuoteBoard
                                GlobalCore.NewQuoteBoardWindow(loSW.Node)
                            Case T4ClientWindow.OptionBoard
                                ' This kind always prompts, on either tab. The picker is limited
                                ' to Native, MidCurve, Option and Combo contracts.
                                Dim llstContractTypes As New List(Of ContractType)
                                llstContractTypes.Add(ContractType.Native)
                                llstContractTypes.Add(ContractType.MidCurve)
                                llstContractTypes.Add(ContractType.Option)
                                llstContractTypes.Add(ContractType.Combo)
                                Dim loContract As APIPlus.Contract
                                loContract = GlobalCore.Host.MarketData.ContractPicker(ResourceManager.GetResourceString(Me.GetType, "New Option Strategy Board Window"), ResourceManager.GetResourceString(Me.GetType, "Please select the contract", ResourceStringFormatType.ucfirst), Nothing, llstContractTypes, Nothing)
                                If loContract IsNot Nothing Then GlobalCore.NewOptionBoardWindow(loSW.Node, loContract)
                            Case T4ClientWindow.AdvOptionBoard
                                ' Like OptionBoard, this always prompts, but Combo is not in the
                                ' list, so only Native, MidCurve and Option contracts can be
                                ' chosen.
                                Dim llstContractTypes As New List(Of ContractType)
                                llstContractTypes.Add(ContractType.Native)
                                llstContractTypes.Add(ContractType.MidCurve)
                                llstContractTypes.Add(ContractType.Option)
                                Dim loContract As APIPlus.Contract
                                loContract = GlobalCore.Host.MarketData.ContractPicker(GetResourceString(Me.GetType, "New Option Board Window"), GetResourceString(Me.GetType, "Please select the contract", ResourceStringFormatType.ucfirst), Nothing, llstContractTypes, Nothing)
                                If loContract IsNot Nothing Then GlobalCore.NewAdvancedOptionBoardWindow(loSW.Node, loContract, "", "")
                            Case T4ClientWindow.AccountActivity
                                GlobalCore.NewAccountActivityWindow(loSW.Node, Nothing, AccountActivity.AccountActivityGrid.ActivityViewType.All)
                            Case T4ClientWindow.AccountContract
                                Dim loContract As APIPlus.Contract
                                loContract = GlobalCore.Host.MarketData.ContractPicker(ResourceManager.GetResourceString(Me.GetType, "New Account Contract Window"), ResourceManager.GetResourceString(Me.GetType, "Please select the contract", ResourceStringFormatType.ucfirst), Nothing, Nothing, Nothing)
                                If loContract IsNot Nothing Then GlobalCore.NewAccountContractWindow(loSW.Node, loContract, Nothing)
                            Case T4ClientWindow.FastBoard
                                GlobalCore.NewFastBoardWindow(loSW.Node, Nothing)
                            Case T4ClientWindow.AccountReport
                                GlobalCore.NewAccountReport(loSW.Node, Nothing)
                            Case T4ClientWindow.PortfolioAnalyzer
                                GlobalCore.NewPortfolioAnalyzerWindow(loSW.Node, Nothing)
                            Case T4ClientWindow.FillBook
                                GlobalCore.NewFillbookWindow(loSW.Node, "")
                            Case T4ClientWindow.News
                                GlobalCore.NewNewsWindow(loSW.Node)
                            Case T4ClientWindow.NewsIndicatorCalendar
                                GlobalCore.NewNewsIndicatorCalendarWindow(loSW.Node)
                            Case T4ClientWindow.OptionHistory
                                Dim loContract As APIPlus.Contract
                                loContract = GlobalCore.Host.MarketData.ContractPicker(GetResourceString(Me.GetType, "New Contract History Window"), GetResourceString(Me.GetType, "Please select the contract", ResourceStringFormatType.ucfirst), Nothing, Nothing, Nothing)
                                If loContract IsNot Nothing Then GlobalCore.NewOptionHistoryWindow(loSW.Node, loContract, "")
                            Case T4ClientWindow.OptionSavedStrategy
                                GlobalCore.NewOptionSavedStrategyWindow(loSW.Node)
                            Case T4ClientWindow.OptionStrategySolver2
                                GlobalCore.NewOptionStrategySolver2(loSW.Node)
                            Case T4ClientWindow.AlertManager
                                GlobalCore.NewAlertManagerWindow(loSW.Node)
                        End Select

                    ' Only the global list is changed here. The grid row goes away when the list
                    ' raises SavedWindowRemoved and moSavedWindowsList_SavedWindowRemoved finds
                    ' it.
                    Case "Remove"
                        GlobalCore.Settings.SavedWindows.Remove(loSW.UniqueID)
                    ' On the Defaults tab this flips IsDefault and rewrites the row from ToArray,
                    ' so the check box shows the new value at once.
                    Case SWColDataIndex.SavedState.ToString
                        If meWindowViewType = WindowViewType.Defaults Then
                            Dim leSWS As SavedWindowStateType = SavedWindowStateType.Undefined
                            loSW.IsDefault = Not (loSW.IsDefault)
                            pgWindows.UpdateRow(poRow, loSW.ToArray)
                        End If
                End Select
            End If

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' This draws the New column as an icon for the window kind and the Remove column as a gray X.
    ''' Both set e.Handled so the grid does not draw the UniqueID value underneath.
    ''' </summary>
    Private Sub pgWindows_CustomDrawGridCell(ByVal sender As Object, ByVal e As DALLEDEX.T4Grid.CustomDrawGridCellEventArgs) Handles pgWindows.CustomDrawGridCell

        Select Case e.Column.Name
            Case "New"
                e.DrawCellBackground()
                e.DrawCellBorder()
                Dim loSW As SavedWindow = CType(e.Row(SWColDataIndex.SavedWindow), SavedWindow)

                Dim loImage As Image = Nothing

                ' Kinds without a case here, such as NewsIndicatorCalendar and AlertManager, leave
                ' loImage as Nothing. Their cell shows only background and border, but it is still
                ' clickable.
                Select Case loSW.Window

                    Case T4ClientWindow.AccountBoard
                        loImage = Resources.GetImage(PngResource.AccountBoard)
                    Case T4ClientWindow.FirmBoard
                        loImage = Resources.GetImage(PngResource.FirmBoard)
                    Case T4ClientWindow.MarketHistory
                        loImage = Resources.GetImage(PngResource.History)
                    Case T4ClientWindow.OrderBook
                        loImage = Resources.GetImage(PngResource.Book)
                    Case T4ClientWindow.QuoteBoard
                        loImage = Resources.GetImage(PngResource.Quote)
                    Case T4ClientWindow.OptionBoard, T4ClientWindow.AdvOptionBoard
                        loImage = Resources.GetImage(PngResource.OptionBoard)
                    Case T4ClientWindow.Chart
                        loImage = Resources.GetImage(PngResource.HLine)
                    Case T4ClientWindow.Contract
                        loImage = Resources.GetImage(PngResource.MLine)
                    Case T4ClientWindow.MarketProfile
                        loImage = Resources.GetImage(PngResource.DaySession)
                    Case T4ClientWindow.SpreadMatrix
                        loImage = Resources.GetImage(PngResource.BoxPrice)
                    Case T4ClientWindow.ForwardCurves
                        loImage = Resources.GetImage(PngResource.MarketDepthGrid)
                    Case T4ClientWindow.OptionsSheet
                        loImage = Resources.GetImage(PngResource.Option)
                    Case T4ClientWindow.AccountActivity
                        loImage = Resources.GetImage(PngResource.AccountActivityGrid)
                    Case T4ClientWindow.AccountContract
                        loImage = Resources.GetImage(PngResource.AccountContractBoard)
                    Case T4ClientWindow.FastBoard
                        loImage = Resources.GetImage(PngResource.FastBoard)
                    Case T4ClientWindow.AccountReport
                        loImage = Resources.GetImage(PngResource.Report)
                    Case T4ClientWindow.FillBook
                        loImage = Resources.GetImage(PngResource.QuoteBoard)
                    Case T4ClientWindow.News
                        loImage = Resources.GetImage(PngResource.Candle)
                    Case T4ClientWindow.OptionHistory
                        loImage = Resources.GetImage(PngResource.Strategy)
                    Case T4ClientWindow.OptionSavedStrategy
                        loImage = Resources.GetImage(PngResource.FastBoard)
                    Case T4ClientWindow.PortfolioAnalyzer
                        loImage = Resources.GetImage(PngResource.PortfolioAnalyzerIcon)
                    Case T4ClientWindow.OptionStrategySolver2
                        loImage = Resources.GetImage(PngResource.OptionStrategySolver2)
                End Select

                ' State is saved and restored around the clip so it does not leak into the next
                ' cell's drawing.
                If loImage IsNot Nothing Then
                    Dim loState As System.Drawing.Drawing2D.GraphicsState = e.Graphics.Save()
                    Try
                        e.Graphics.SetClip(e.BoundingRect, System.Drawing.Drawing2D.CombineMode.Intersect)
                        ' The icon is a square of the cell's shorter side, capped at 32 and
                        ' reduced by 2 for a margin. A 60 by 24 cell gives Min(60, 24) = 24,
                        ' Min(24, 32) = 24, and 24 - 2 = 22.
                        Dim liSize As Integer = Math.Min(e.BoundingRect.Width, e.BoundingRect.Height)
                        liSize = Math.Min(liSize, 32)
                        liSize -= 2

                        ' Int applies to the difference before the floating division, so halves
                        ' are kept. A width of 60 with size 22 gives X + 19; a width of 61 gives X
                        ' + 19.5.
                        Dim lRect As New RectangleF(e.BoundingRect.X + Int(e.BoundingRect.Width - liSize) / 2, e.BoundingRect.Y + Int(e.BoundingRect.Height - liSize) / 2, liSize, liSize)
                        e.Graphics.DrawImage(loImage, lRect)
                    Catch ex As Exception
                        modTrace.TraceException(TraceLevel.Error, ex, "", "")
                    Finally
                        e.Graphics.Restore(loState)
                    End Try
                End If

                e.Handled = True

            ' The X is drawn bold in gray, centred both ways across the whole cell, and NoClip is
            ' set on the StringFormat.
            Case "Remove"
                e.DrawCellBackground()
                e.DrawCellBorder()
                Dim loState As System.Drawing.Drawing2D.GraphicsState = e.Graphics.Save()

                Try
                    e.Graphics.SetClip(e.BoundingRect, System.Drawing.Drawing2D.CombineMode.Intersect)

                    ' The Using blocks dispose the StringFormat and the bold Font after each cell
                    ' is drawn, because a new pair is created for every paint.
                    Using loSF As New StringFormat
                    With loSF
                        .Alignment = StringAlignment.Center
                        .FormatFlags = StringFormatFlags.NoClip
                        .LineAlignment = StringAlignment.Center
                        .Trimming = StringTrimming.None
                    End With

                    Using loFont As New Font(DefaultFont, FontStyle.Bold)
                    Dim lRect As New RectangleF(e.BoundingRect.X, e.BoundingRect.Y, e.BoundingRect.Width, e.BoundingRect.Height)
                    e.Graphics.DrawString("X", loFont, Brushes.Gray, lRect, loSF)
                    End Using
                    End Using

                Catch ex As Exception
                    modTrace.TraceException(TraceLevel.Error, ex, "", "")
                Finally
                    e.Graphics.Restore(loState)
                End Try
                e.Handled = True

        End Select

    End Sub

#End Region

#Region "Window Fetch Events"

    ''' <summary>
    ''' A list change is handled by appending a row built from ToArray, the same way as an add.
    ''' </summary>
    Private Sub moSavedWindowsList_SavedWindowChanged(ByVal poSavedWindow As SavedWindow) Handles moSavedWindowsList.SavedWindowChanged

        Try
            With pgWindows
                .AddRow(poSavedWindow.ToArray)
            End With

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' New saved windows are appended as rows whatever their state. IsRowFiltered then decides
    ''' which tab shows them.
    ''' </summary>
    Private Sub moSavedWindowsList_SavedWindowAdded(ByVal poSavedWindow As SavedWindow) Handles moSavedWindowsList.SavedWindowAdded

        Try
            With pgWindows
                .AddRow(poSavedWindow.ToArray)
            End With

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Rows are matched by object identity with Is, not by UniqueID, so only the row holding this
    ''' exact SavedWindow instance is removed.
    ''' </summary>
    Private Sub moSavedWindowsList_SavedWindowRemoved(ByVal poSavedWindow As SavedWindow) Handles moSavedWindowsList.SavedWindowRemoved

        Try
            Dim loSW As SavedWindow
            With pgWindows
                For Each loRow As GridRow In .Rows
                    loSW = CType(loRow.Item(SWColDataIndex.SavedWindow), SavedWindow)
                    ' Exit For comes right after RemoveRow, so the For Each does not keep
                    ' enumerating a Rows collection it has just changed.
                    If loSW Is poSavedWindow Then
                        pgWindows.RemoveRow(loRow, False)
                        Exit For
                    End If
                Next
            End With

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

#End Region

#Region "Tabs"

    ''' <summary>
    ''' Each tab's Name is the enum string, matching the layout names for SelectItem. Its Tag holds
    ''' the enum value that TabChanged reads back.
    ''' </summary>
    Private Sub CreateTabs()

        Try
            Dim loDDI As List(Of DropDownItem) = New List(Of DropDownItem)
            Dim item As DropDownItem

            item = New DropDownItem
            ' Name and ParentListName use the untranslated enum string, so tab selection by layout
            ' name still works when the visible text is localized.
            item.Name = WindowViewType.Defaults.ToString
            item.TextUnChecked = GetResourceString(Me.GetType, "Defaults")
            ' The Tag is boxed as a WindowViewType, and TabChanged converts it back with CType.
            item.Tag = WindowViewType.Defaults
            item.Width = 80
            item.ParentListName = WindowViewType.Defaults.ToString
            item.ToolTip = GetResourceString(Me.GetType, "Default Windows")
            loDDI.Add(item)

            item = New DropDownItem
            item.Name = WindowViewType.Saved.ToString
            item.TextUnChecked = GetResourceString(Me.GetType, "Saved")
            item.Tag = WindowViewType.Saved
            item.Width = 80
            item.ParentListName = WindowViewType.Saved.ToString
            item.ToolTip = GetResourceString(Me.GetType, "Saved Windows")
            loDDI.Add(item)

            Me.ddTabs.SetTabs(loDDI)

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Checking a tab sends it to TabChanged, which updates meWindowViewType and the layout.
    ''' </summary>
    Private Sub ddTabs_CheckedChanged(ByVal sender As Object, ByVal poDropDownButton As DropDownItem) Handles ddTabs.CheckedChanged
        Me.TabChanged(poDropDownButton)
    End Sub

    Private Sub ddTabs_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ddTabs.MouseUp
        pgWindows.ClearSelection()
    End Sub

    ''' <summary>
    ''' meWindowViewType is assigned before SetView, so the layout switch and any filtering during
    ''' it see the new tab. Errors are written straight to Trace instead of through modTrace.
    ''' </summary>
    Private Sub TabChanged(ByVal poDropDownItem As DropDownItem)
        Try
            Me.meWindowViewType = CType(poDropDownItem.Tag, WindowViewType)
            SetView()

        Catch ex As System.Exception
            Diagnostics.Trace.WriteLine("OrderTicket::TabChanged Error: " & ex.ToString, "Error")
        End Try
    End Sub

#End Region

#Region "Filter"

    ''' <summary>
    ''' The grid asks for each row's visibility through this handler, and IsRowFiltered answers from
    ''' the row's SavedWindow state and the current tab.
    ''' </summary>
    Private Sub pgWindows_CustomFilterRow(ByVal sender As Object, ByVal e As DALLEDEX.T4Grid.CustomFilterEventArgs) Handles pgWindows.CustomFilterRow
        e.Filtered = IsRowFiltered(e.Row)
    End Sub

    ''' <summary>
    ''' True hides the row. Rows in the Saved state show only on the Saved tab, and Manual or
    ''' Quick rows show only on the Defaults tab. Any other state shows on both tabs. If an
    ''' exception is traced, the function falls through and returns False, so the row stays visible.
    ''' </summary>
    Private Function IsRowFiltered(ByVal poRow As GridRow) As Boolean

        Try
            Dim lblnFiltered As Boolean = False
            ' A row whose SavedWindow slot holds Nothing throws at the next line. That exception
            ' is traced, and the function then returns the default False.
            Dim loSW As SavedWindow = CType(poRow.Item(SWColDataIndex.SavedWindow), SavedWindow)
            Dim leSWS As SavedWindowStateType = loSW.SavedWindowState
            Select Case leSWS
                Case SavedWindowStateType.Saved
                    If meWindowViewType = WindowViewType.Defaults Then
                        lblnFiltered = True
                    End If
                Case SavedWindowStateType.Manual, SavedWindowStateType.Quick
                    If meWindowViewType = WindowViewType.Saved Then
                        lblnFiltered = True
                    End If
            End Select
            Return lblnFiltered

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Function

#End Region

    ''' <summary>
    ''' This runs the same tab selection as the other Load handler, then fills the grid from the
    ''' shared list.
    ''' </summary>
    Private Sub WindowManagementGrid_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Try
            Me.SuspendLayout()

            If Me.ddTabs IsNot Nothing Then
                ' An empty tab strip selects nothing. Otherwise the tab named by the restored
                ' layout is chosen, falling back to Defaults.
                If Me.ddTabs.Count = 0 Then
                ElseIf Me.pgWindows.SelectedGridLayout IsNot Nothing Then
                    Me.ddTabs.SelectItem(Me.pgWindows.SelectedGridLayout.LayoutName, True)
                Else
                    Me.ddTabs.SelectItem(WindowViewType.Defaults.ToString, True)
                End If
            End If
            ' Rows are loaded after the tab is chosen, so filtering applies against the selected
            ' view.
            DisplayWindows()

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        Finally
            Me.ResumeLayout()
        End Try

    End Sub

    ''' <summary>
    ''' The grid is rebuilt from GlobalCore.Settings.SavedWindows. Nothing changes when GlobalCore
    ''' is Nothing.
    ''' </summary>
    Private Sub DisplayWindows()

        If GlobalCore IsNot Nothing Then
            pgWindows.BeginUpdate()
            Try
                pgWindows.ClearRows()

                Dim loSW As SavedWindow
                For Each loSW In GlobalCore.Settings.SavedWindows
                    ' Entries with an Undefined state are skipped and never get a row. Every other
                    ' state is added, and IsRowFiltered later hides it on the wrong tab.
                    If CInt(loSW.SavedWindowState) = SavedWindowStateType.Undefined Then Continue For
                    pgWindows.AddRow(loSW.ToArray)
                Next

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            Finally
                pgWindows.EndUpdate()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The header panel height follows the tab strip, for example after a font change resizes
    ''' ddTabs. The early exit skips setting an equal height.
    ''' </summary>
    Private Sub ddTabs_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddTabs.SizeChanged
        If Me.pnlHeader.Height = ddTabs.Height Then Exit Sub
        Me.pnlHeader.Height = ddTabs.Height
    End Sub

    ''' <summary>
    ''' The Display bit is tested with And, so a SettingType with Display and other flags combined
    ''' still passes. The same new Font object is given to both the tabs and the Add button.
    ''' </summary>
    Protected Overrides Sub OnCoreSettingsChanged(ByVal SettingType As DALLEDEX.T4Screen2.Settings.DefaultSettings.SettingType)
        If (SettingType And Settings.DefaultSettings.SettingType.Display) = Settings.DefaultSettings.SettingType.Display Then
            Dim loFont As New Font(Me.ddTabs.Font.FontFamily, Settings.SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontSize, Settings.SharedSettingsHost.Instance.DisplaySettings.Styles.TabDisplay.FontStyle)
            Me.ddTabs.Font = loFont
            Me.bbAdd.Font = loFont
        End If
    End Sub

#Region " Window Picker "

    ''' <summary>
    ''' This opens the form picker and adds the chosen form to the shared list. The grid row then
    ''' comes from the SavedWindowAdded event.
    ''' </summary>
    Private Sub bbAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbAdd.Click
        Try

            ' The picker is kept in the WithEvents field so DefaultCustomText can reach
            ' mfrmFP_DefaultCustomText while Display is open. The field is cleared once the picker
            ' is done.
            mfrmFP = New frmFormPicker
            mfrmFP.Owner = Me.ParentForm
            ' A True result from Display is the case that adds a window, even though the variable
            ' is named lblnCancel.
            Dim lblnCancel As Boolean = mfrmFP.Display
            If lblnCancel Then
                ' The Defaults tab adds through AddManual and the Saved tab through AddSaved.
                ' Which method is called decides which tab the new row appears on.
                If Me.meWindowViewType = WindowViewType.Defaults Then
                    GlobalCore.Settings.SavedWindows.AddManual(mfrmFP.Form, mfrmFP.CustomText, mfrmFP)
                Else
                    GlobalCore.Settings.SavedWindows.AddSaved(mfrmFP.Form, mfrmFP.CustomText, mfrmFP)
                End If
            End If
            mfrmFP = Nothing

        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private WithEvents mfrmFP As frmFormPicker
    ''' <summary>
    ''' On the Defaults tab the suggested caption becomes "Default " followed by the enum
    ''' description of the form's ClientWindow. On the Saved tab the ByRef text is left as the
    ''' picker set it.
    ''' </summary>
    Private Sub mfrmFP_DefaultCustomText(ByRef poForm As frmCore, ByRef pstrCustomText As String) Handles mfrmFP.DefaultCustomText
        If Me.meWindowViewType = WindowViewType.Defaults Then pstrCustomText = "Default " & modGlobal.GetEnumDescription(poForm.ClientWindow.ToString)
    End Sub

#End Region

    ''' <summary>
    ''' This sets the control caption and the Add button text from resources keyed by this type.
    ''' </summary>
    Protected Sub InitializeScreenText()
        Me.Text = GetResourceString(Me.GetType, "Window Manager")
        Me.bbAdd.Text = GetResourceString(Me.GetType, "Add Window")
    End Sub

    ''' <summary>
    ''' This keeps the best-fit menu controller created in InitGrid referenced for the control's
    ''' lifetime.
    ''' </summary>
    Private moBestFitController As MenuControllerBestFitColumns
End Class
