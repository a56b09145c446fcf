' Holds the fill grid control's properties, its one-time setup of the grid, toolbar and filter
' dropdowns, and helpers that turn the grid's focused or selected rows back into orders, positions
' and accounts. InitGrid configures pgFills, and InitTools sets up the toolbar, dropdowns and
' menus, calling CreateToolList, CreateChkList and CreateDayFilterList in turn. Setting Orderbook
' hands RefreshGrid to GUIInvoke, and setting AccountSpecific calls UpdateFillBook, so the
' properties drive the grid's contents. The helpers share one row layout: column 15 holds the
' order id, column 2 the account id and column 8 the Market. The two context-menu handlers use
' these helpers to open a chart or an orderbook window.
Imports DALLEDEX
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports System.IO
Imports System.Collections.Generic
Imports System.Collections.Immutable
Imports System.Collections.Concurrent
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Xml
Namespace FillBook
Partial Public Class FillBookGrid
    Inherits ctlCoreBase
    Implements ISettings

#Region "Declarations"
#End Region

#Region "Constructor"

#End Region

#Region "Property Procedures"

    ''' <summary>
    ''' The setter ignores Nothing, so once an account is set it cannot be cleared through this
    ''' property. Every non-null assignment calls UpdateFillBook, even when the same account is
    ''' assigned again, because there is no equality check.
    ''' </summary>
    Public Property AccountSpecific() As Account
        Get
            Return moAccountSpecific
        End Get
        Set(ByVal Value As Account)
            If Value IsNot Nothing Then
                moAccountSpecific = Value
                UpdateFillBook()
            End If
        End Set
    End Property


    ''' <summary>
    ''' The value is kept in moGridCellBorder and pushed to pgFills.GridlineColor at once. The
    ''' getter returns the stored field, not the grid's current colour.
    ''' </summary>
    Public Property GridCellBorder As Color
        Get
            Return moGridCellBorder
        End Get
        Set(value As Color)
            moGridCellBorder = value
            pgFills.GridlineColor = moGridCellBorder
        End Set
    End Property

    ''' <summary>
    ''' Has no backing field and reads the checkbox's Visible flag directly. WinForms reports
    ''' Visible as False while a parent is hidden, so this getter can return False even after True
    ''' was assigned.
    ''' </summary>
    Public Property ShowSelectedAccount As Boolean
        Get
            Return Me.chkSelectedAccount.Visible
        End Get
        Set(value As Boolean)
            Me.chkSelectedAccount.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' Compares by reference, so assigning the instance already held does nothing. Any different
    ''' instance, including Nothing, replaces the field and hands RefreshGrid to GUIInvoke.
    ''' </summary>
    Private Property Orderbook As APIPlus.Orderbook
        Get
            Return moOrderbook
        End Get
        Set(value As APIPlus.Orderbook)
            If moOrderbook IsNot value Then
                moOrderbook = value
                GUIInvoke(Me, New MethodInvoker(AddressOf RefreshGrid), Nothing, True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Resolves the account in priority order. An explicit AccountSpecific wins. Without one, the
    ''' globally selected account is used when chkSelectedAccount is checked. Otherwise the result
    ''' is an empty string, for example when no specific account is set and the box is unchecked.
    ''' </summary>
    Public ReadOnly Property AccountNumber As String
        Get
            If moAccountSpecific IsNot Nothing Then
                Return moAccountSpecific.Display.Number
            Else
                If Me.chkSelectedAccount.Checked Then
                    Return GlobalCore.Account.Display.Number
                Else
                    Return ""
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Acts only when the value actually changes. Undefined is stored as given, but the tab bar
    ''' then selects FillsByPriceGrpByOrder, so the field and the visible tab can differ. Tabs are
    ''' selected by the enum member's name through ToString.
    ''' </summary>
    Public Property FillView As FillViewType
        Get
            Return meFillViewType
        End Get
        Set(value As FillViewType)
            If meFillViewType <> value Then
                meFillViewType = value
                If meFillViewType <> FillViewType.Undefined Then
                    ddTabs.SelectItem(meFillViewType.ToString, True)
                Else
                    ddTabs.SelectItem(FillViewType.FillsByPriceGrpByOrder.ToString, True)
                End If
            End If
        End Set
    End Property

#End Region

#Region "Initialization"

    ''' <summary>
    ''' Sets up pgFills for live updates: selection and focus by data row, grouping with expandable
    ''' column headers, smooth scrolling and small cell margins. UpdateStyle and Refresh run last so
    ''' every setting above is in place before the grid repaints. Any exception is traced and
    ''' swallowed, so a failure part way leaves the remaining settings unapplied.
    ''' </summary>
    Private Sub InitGrid()
        Try
            With pgFills
                ' Asynchronous: the orderbook's events add rows from the API thread, in batches.
                .AsyncMode = AsyncMode.Asynchronous
                .SelectionMode = T4Grid.SelectionMode.DataRowsOnly
                .GroupSelectionMode = GroupSelectionMode.All
                .SetFindDataIndex(0)
                ' Xor flips the BackColor bit in the selected-row style flags rather than setting
                ' it. The result therefore depends on the bit's prior state, and running this line
                ' twice restores the original flags.
                .DefaultGridStyles.SelectedRow.StyleFlags = pgFills.DefaultGridStyles.SelectedRow.StyleFlags Xor StyleFlags.BackColor
                .DefaultGridStyles.SelectedRow.BackColor = Color.LightGray
                .AutoSizeOnFontChange = BestFitType.All
                .DefaultGridStyles.Grid.AllMargins = 2
                .BestFitMaxRows = 10
                .GroupMode = T4Grid.GroupMode.ExpandoColHeaders
                .Dock = DockStyle.Fill
                .EditMode = EditMode.CustomRectangleTab
                .FocusMode = FocusMode.Row
                .WrapRowFocus = True
                .ScrollBehavior = T4Grid.ScrollBehavior.Smooth
                .UpdateStyle()
                .Refresh()
            End With
            ' Built after the grid is fully configured, and it ties the grid to the context menu.
            ' If an earlier line throws, this line is skipped and moBestFitController stays
            ' unassigned.
            moBestFitController = New MenuControllerBestFitColumns(pgFills, mnuContext)

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Prepares the toolbar in a fixed order: tooltips, tabs, exchange and firm filters, renderers,
    ''' then the tool, check and day lists, then images. SetChildIndexes runs after all of these,
    ''' once the items exist. Expand and Collapse start hidden.
    ''' </summary>
    Public Sub InitTools()
        Try
            tsTools.ShowItemToolTips = False
            tsbProperties.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Properties")
            tsbProperties.AutoToolTip = True
            tsbQuickSort.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Sort Descending By Order Submission Time")
            tsbQuickSort.AutoToolTip = True
            tsbExpand.Visible = False
            tsbExpand.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Expand all grouped columns")
            tsbExpand.AutoToolTip = True
            tsbCollapse.Visible = False
            tsbCollapse.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Collapse all grouped columns")
            tsbCollapse.AutoToolTip = True
            CreateTabs()
            PopulateExchangeList(ddcbExchanges)
            ' The exchange filter is shown, and sorted, only when it holds more than one entry.
            ' With zero or one exchange it is hidden, since there is nothing to choose between.
            If ddcbExchanges.Count > 1 Then
                ddcbExchanges.Sort()
                ddcbExchanges.Visible = True
            Else
                ddcbExchanges.Visible = False
            End If
            PopulateFirmList(ddcbFirms)
            ' Uses the same rule as exchanges: the firm filter appears only when there are at
            ' least two firms.
            If ddcbFirms.Count > 1 Then
                ddcbFirms.Sort()
                ddcbFirms.Visible = True
            Else
                ddcbFirms.Visible = False
            End If

            ' Gives the toolbar, the split button's dropdown and the context menu the same
            ' renderer so they look alike. The context menu also drops both its image and check
            ' margins.
            tsTools.Renderer = StandardRenderer.DefaultRenderer
            tssbTools.DropDown.Renderer = StandardRenderer.DefaultRenderer
            mnuContext.Renderer = StandardRenderer.DefaultRenderer
            mnuContext.ShowImageMargin = False
            mnuContext.ShowCheckMargin = False

            CreateToolList()
            CreateChkList()
            CreateDayFilterList()

            tsbProperties.ImageResource = PngResource.Wrench
            tsbQuickSort.ImageResource = PngResource.table_sort_descending
            tsbExpand.ImageResource = PngResource.bullet_expand
            tsbCollapse.ImageResource = PngResource.bullet_collapse

            tscbLock.ImageResource = PngResource.lock_unlock
            tscbLock.ImageCheckedResource = PngResource.lock
            SetChildIndexes()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the split button's dropdown from scratch; clearing it first keeps repeated calls
    ''' from stacking duplicate items. Every item is wired to ToolClick and gets a distinct Name:
    ''' Print, PDF, Copy, Excel, OpenChecked, SaveChecked and Reports.
    ''' </summary>
    Private Sub CreateToolList()
        Try
            tssbTools.DropDownItems.Clear()
            Dim item As ToolStripBetterMenuItem = Nothing
            ' A single 10-point font in the control's own font family is created here and shared
            ' by every item below.
            Dim font As System.Drawing.Font = New Font(Me.Font.FontFamily, 10)

            item = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "Print"), PngResource.printer, New EventHandler(AddressOf ToolClick))
            item.Name = "Print"
            item.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Print")
            item.AutoToolTip = True
            item.ImageScaling = ToolStripItemImageScaling.None
            item.Height = 20
            item.Font = font

            ' Unlike the other captions, the PDF caption is a literal and is not looked up through
            ' ResourceManager. Its tooltip is still localized.
            item = tssbTools.AddItem("Save to PDF", PngResource.AcropdfIcon, New EventHandler(AddressOf ToolClick))
            item.Name = "PDF"
            item.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Save to an Adobe PDF file")
            item.AutoToolTip = True
            item.ImageScaling = ToolStripItemImageScaling.None
            item.Height = 20
            item.Font = font

            item = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "Copy to clipboard"), PngResource.Clipboard, New EventHandler(AddressOf ToolClick))
            item.Name = "Copy"
            item.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Copy to the clipboard")
            item.AutoToolTip = True
            item.ImageScaling = ToolStripItemImageScaling.None
            item.Height = 20
            item.Font = font

            item = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "Save to Excel"), PngResource.ExcelIcon, New EventHandler(AddressOf ToolClick))
            item.Name = "Excel"
            item.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Save to an Excel spreadsheet file")
            item.AutoToolTip = True
            item.ImageScaling = ToolStripItemImageScaling.None
            item.Height = 20
            item.Font = font

            ' Open Checked and Save Checked start disabled. Open Checked sets AutoToolTip but
            ' never assigns ToolTipText.
            item = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "Open Checked"), PngResource.folder_table, New EventHandler(AddressOf ToolClick))
            item.Name = "OpenChecked"
            item.ImageScaling = ToolStripItemImageScaling.None
            item.Enabled = False
            item.Height = 20
            item.Font = font
            item.AutoToolTip = True

            item = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "Save Checked"), PngResource.diskette, New EventHandler(AddressOf ToolClick))
            item.Name = "SaveChecked"
            item.ImageScaling = ToolStripItemImageScaling.None
            item.Enabled = False
            item.Height = 20
            item.Font = font
            item.AutoToolTip = True
            item.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Save checked orders to file")

            item = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType(), "Reports"), PngResource.magRep, New EventHandler(AddressOf ToolClick))
            item.Name = "Reports"
            item.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "")
            item.AutoToolTip = True
            item.ImageScaling = ToolStripItemImageScaling.None
            item.Height = 20
            item.Font = font

            ' Configures the split button's own face: a printer image, Tag "Print" and a Print
            ' tooltip. Its ButtonClick also goes to ToolClick, so a click on the main part reaches
            ' the same handler as the menu items, with tssbTools as the sender.
            tssbTools.ImageResource = PngResource.printer
            tssbTools.Tag = "Print"
            tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Print")
            tssbTools.AutoToolTip = True
            AddHandler tssbTools.ButtonClick, AddressOf ToolClick

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when ddcbDay is Nothing. Otherwise it clears the dropdown and adds three
    ''' entries, Current, Current No Pit and Previous, each carrying its DayFilterType in Tag. They
    ''' all share ParentListName "Filter" and width 24, and each shows "All Days" when unchecked.
    ''' </summary>
    Public Sub CreateDayFilterList()
        Dim di As DropDownItem
        If ddcbDay IsNot Nothing Then
            Try
                ddcbDay.Clear()
                di = New DropDownItem
                With di
                    ' Name here is a localized string, so it changes with the UI language. Code
                    ' that needs a stable key should read Tag instead.
                    .Name = ResourceManager.GetResourceString(GetType(DayFilterType), "Current")
                    .TextDropdown = ResourceManager.GetResourceString(GetType(DayFilterType), "Current")
                    .Tag = DayFilterType.CurrentDay
                    .Width = 24
                    .ParentListName = "Filter"
                    .ToolTip = ResourceManager.GetResourceString(GetType(DayFilterType), "Current")
                    .TextChecked = ResourceManager.GetResourceString(GetType(DayFilterType), "Current")
                    .TextUnChecked = ResourceManager.GetResourceString(GetType(DayFilterType), "All Days")
                End With
                ddcbDay.Add(di)

                di = New DropDownItem
                With di
                    .Name = ResourceManager.GetResourceString(GetType(DayFilterType), "Current No Pit")
                    .TextDropdown = ResourceManager.GetResourceString(GetType(DayFilterType), "Current No Pit")
                    .Tag = DayFilterType.CurrentDayNoPit
                    .Width = 24
                    .ParentListName = "Filter"
                    .ToolTip = ResourceManager.GetResourceString(GetType(DayFilterType), "Current No Pit")
                    .TextChecked = ResourceManager.GetResourceString(GetType(DayFilterType), "Current No Pit")
                    .TextUnChecked = ResourceManager.GetResourceString(GetType(DayFilterType), "All Days")
                End With
                ddcbDay.Add(di)

                di = New DropDownItem
                With di
                    .Name = ResourceManager.GetResourceString(GetType(DayFilterType), "Previous")
                    .TextDropdown = ResourceManager.GetResourceString(GetType(DayFilterType), "Previous")
                    .Tag = DayFilterType.PreviousDay
                    .Width = 24
                    .ParentListName = "Filter"
                    .ToolTip = ResourceManager.GetResourceString(GetType(DayFilterType), "Previous")
                    .TextChecked = ResourceManager.GetResourceString(GetType(DayFilterType), "Previous")
                    .TextUnChecked = ResourceManager.GetResourceString(GetType(DayFilterType), "All Days")
                End With
                ddcbDay.Add(di)

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Builds two parallel six-entry lists, one for orders in ddcbChk and one for fills in
    ''' ddcbTradeChk. The entries are C1, C2, B, UC1, UC2 and UB, and they differ only in the
    ''' unchecked caption, "All Orders" versus "All Fills". Names are fixed codes. TextDropdown is a
    ''' literal, while TextChecked and ToolTip go through ResourceManager.
    ''' </summary>
    Private Sub CreateChkList()
        Dim di As DropDownItem
        Try
            ' A fresh DropDownItem is created before every Add. Reusing one instance would add the
            ' same object repeatedly, so later edits would overwrite earlier entries.
            di = New DropDownItem
            With di
                .Name = "C1"
                .TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All Orders")
                .TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Checked 1")
                .TextDropdown = "Checked 1"
                .ParentListName = "Chk"
                .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Check 1 checked")
            End With
            ddcbChk.Add(di)
            di = New DropDownItem
            With di
                .Name = "C2"
                .TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All Orders")
                .TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Checked 2")
                .TextDropdown = "Checked 2"
                .ParentListName = "Chk"
                .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Check 2 checked")
            End With
            ddcbChk.Add(di)
            di = New DropDownItem
            With di
                .Name = "B"
                .TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All Orders")
                .TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Both Checked")
                .TextDropdown = "Both Checked"
                .ParentListName = "Chk"
                .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Both Checked")
            End With
            ddcbChk.Add(di)

            di = New DropDownItem
            With di
                .Name = "UC1"
                .TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All Orders")
                .TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Unchecked 1")
                .TextDropdown = "Unchecked 1"
                .ParentListName = "Chk"
                .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Unchecked 1")
            End With
            ddcbChk.Add(di)
            di = New DropDownItem
            With di
                .Name = "UC2"
                .TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All Orders")
                .TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Unchecked 2")
                .TextDropdown = "Unchecked 2"
                .ParentListName = "Chk"
                .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Unchecked 2")
            End With
            ddcbChk.Add(di)
            di = New DropDownItem
            With di
                .Name = "UB"
                .TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All Orders")
                .TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Both Unchecked")
                .TextDropdown = "Both Unchecked"
                .ParentListName = "Chk"
                .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Both Unchecked")
            End With
            ddcbChk.Add(di)

            ' New instances are created for ddcbTradeChk even though the Names repeat those above,
            ' so the two dropdowns never share item objects.
            di = New DropDownItem
            With di
                .Name = "C1"
                .TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All Fills")
                .TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Checked 1")
                .TextDropdown = "Checked 1"
                .ParentListName = "Chk"
                .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Check 1 checked")
            End With
            ddcbTradeChk.Add(di)
            di = New DropDownItem
            With di
                .Name = "C2"
                .TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All Fills")
                .TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Checked 2")
                .TextDropdown = "Checked 2"
                .ParentListName = "Chk"
                .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Check 2 checked")
            End With
            ddcbTradeChk.Add(di)
            di = New DropDownItem
            With di
                .Name = "B"
                .TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All Fills")
                .TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Both Checked")
                .TextDropdown = "Both Checked"
                .ParentListName = "Chk"
                .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Both Checked")
            End With
            ddcbTradeChk.Add(di)

            di = New DropDownItem
            With di
                .Name = "UC1"
                .TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All Fills")
                .TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Unchecked 1")
                .TextDropdown = "Unchecked 1"
                .ParentListName = "Chk"
                .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Unchecked 1")
            End With
            ddcbTradeChk.Add(di)
            di = New DropDownItem
            With di
                .Name = "UC2"
                .TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All Fills")
                .TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Unchecked 2")
                .TextDropdown = "Unchecked 2"
                .ParentListName = "Chk"
                .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Unchecked 2")
            End With
            ddcbTradeChk.Add(di)
            di = New DropDownItem
            With di
                .Name = "UB"
                .TextUnChecked = ResourceManager.GetResourceString(Me.GetType(), "All Fills")
                .TextChecked = ResourceManager.GetResourceString(Me.GetType(), "Both Unchecked")
                .TextDropdown = "Both Unchecked"
                .ParentListName = "Chk"
                .ToolTip = ResourceManager.GetResourceString(Me.GetType(), "Both Unchecked")
            End With
            ddcbTradeChk.Add(di)


        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

#End Region

#Region "Public Interface"

#End Region

#Region " Helpers "

    ''' <summary>
    ''' Reads the order id from column 15 of the focused row and looks it up in moOrderbook. Returns
    ''' True only when an order is found. The ByRef order may still be set to Nothing by the lookup.
    ''' A missing cell value, or moOrderbook being Nothing, throws inside the Try; the exception is
    ''' traced, and the result is False.
    ''' </summary>
    Public Function TryGetFocusedOrder(ByRef order As Order) As Boolean
        Dim rc As Boolean = False
        Try
            Dim oGridRow As GridRow = pgFills.FocusedRow
            If oGridRow IsNot Nothing Then
                Dim orderid As String = oGridRow.RowData(15).ToString
                order = moOrderbook(orderid)
                If order IsNot Nothing Then
                    rc = True
                End If
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' A Nothing list returns False without doing anything. Otherwise the caller's list is cleared
    ''' first, then refilled from the selected rows. Several fill rows can belong to one order, so
    ''' orders are de-duplicated by UniqueID while keeping first-seen order. For example, selecting
    ''' two fills of order A and one of order B yields [A, B] and returns True. The result is False
    ''' when no row resolves to an order.
    ''' </summary>
    Public Function TryGetSelectedOrders(ByRef orders As List(Of Order)) As Boolean
        Dim rc As Boolean = False
        Try
            If orders IsNot Nothing Then
                orders.Clear()
                Dim orderids As New HashSet(Of String)
                For Each oGridRow As GridRow In pgFills.SelectedRows()
                    Dim orderid As String = oGridRow.RowData(15).ToString
                    Dim order As Order = moOrderbook(orderid)
                    If order IsNot Nothing Then
                        ' The de-duplication key is UniqueID, while the lookup above is by the
                        ' column 15 id.
                        If Not orderids.Contains(order.UniqueID) Then
                            orderids.Add(order.UniqueID)
                            orders.Add(order)
                            rc = True
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Takes the account id from column 2 and the Market from column 8. TryCast gives Nothing when
    ''' a cell holds another type, which makes the method return False. It then scans the account's
    ''' positions for the first one whose Market is the same object, by reference and not by value.
    ''' When none matches, position is left untouched and the result is False.
    ''' </summary>
    Public Function TryGetFocusedPosition(ByRef position As Position) As Boolean
        Dim frt As Boolean = False
        Try
            Dim oGridRow As GridRow = pgFills.FocusedRow
            If oGridRow IsNot Nothing Then
                Dim accountid As String = TryCast(oGridRow.RowData(2), String)
                Dim market As Market = TryCast(oGridRow.RowData(8), Market)
                Dim account As Account = GlobalCore.Accounts(accountid)
                If account IsNot Nothing AndAlso market IsNot Nothing Then
                    ' Does this account have a position in the market for this order?
                    For Each p As Position In account.Positions
                        If p.Market Is market Then ' found a position
                            position = p
                            frt = True
                            Exit For
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return frt
    End Function

    ''' <summary>
    ''' Resolves only the account from column 2 through GlobalCore.Accounts, with no market check.
    ''' It returns True when that lookup yields an account.
    ''' </summary>
    Public Function TryGetFocusedAccount(ByRef account As Account) As Boolean
        Dim rc As Boolean = False
        Try
            Dim oGridRow As GridRow = pgFills.FocusedRow
            If oGridRow IsNot Nothing Then
                Dim accountid As String = TryCast(oGridRow.RowData(2), String)
                Dim a As Account = GlobalCore.Accounts(accountid)
                If a IsNot Nothing Then
                    account = a
                    rc = True
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
        Return rc
    End Function

#End Region

#Region " ISettings "

#End Region

#Region "Interop"


#End Region

#Region "Orderbook Events"


#End Region

#Region "X-Trader Events"


#End Region

#Region "GUI Event Handlers"

    ''' <summary>
    ''' Tries the focused row as an order first and falls back to a position. Either way it opens a
    ''' chart for that market's contract and market id. When neither resolves, nothing happens.
    ''' </summary>
    Private Sub mnuChart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuChart.Click
        Try
            Dim order As Order = Nothing
            Dim position As Position = Nothing
            If TryGetFocusedOrder(order) Then
                GlobalCore.NewChartWindow(Nothing, order.Market.Contract, order.Market.MarketID)
            ElseIf TryGetFocusedPosition(position) Then
                GlobalCore.NewChartWindow(Nothing, position.Market.Contract, position.Market.MarketID)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks in the reverse order to the chart handler, position first. A position opens an
    ''' orderbook narrowed to its account and market. An order opens one for the whole account
    ''' without a market filter. Both use OrderViewType.All.
    ''' </summary>
    Private Sub mnuShowOrders_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuShowOrders.Click
        Try
            Dim order As Order = Nothing
            Dim position As Position = Nothing
            If TryGetFocusedPosition(position) Then
                GlobalCore.NewOrderbookWindow(Nothing, position.Account.AccountID, position.Market.MarketID, T4Screen2.OrderBook.OrderBookGrid.OrderViewType.All)
            ElseIf TryGetFocusedOrder(order) Then
                GlobalCore.NewOrderbookWindow(Nothing, order.Account.AccountID, T4Screen2.OrderBook.OrderBookGrid.OrderViewType.All)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

#End Region

End Class
End Namespace
