Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid

Namespace QuoteBoard
    ''' <summary>
    ''' The quote board's grid set-up, its market rows (load, update, remove, order by Index),
    ''' the tabs the rows belong to, the tools button and the keyboard ticket's accounts.
    ''' </summary>
    Partial Public Class QuoteBoardGrid

        ''' <summary>The Index column sorts ascending: rows stand in the order the user gave them.</summary>
        Private Const IDX_SORT_DIR As T4Grid.SortDirection = T4Grid.SortDirection.Ascending

#Region "Grid"

        Private Sub InitGrid()
            Try
                With pgMarkets
                    .AsyncMode = T4Grid.AsyncMode.Asynchronous
                    .SelectionMode = T4Grid.SelectionMode.SelectSingleCell
                    .SetFindDataIndex(MColDataIndex.UniqueID)
                    .EditMode = T4Grid.EditMode.EditOnInput
                    .FocusMode = T4Grid.FocusMode.Cell
                    .AllowUserSorting = True
                    .WrapRowFocus = True
                End With
                moButtonController = New T4Grid.UserEdit.ButtonController(pgMarkets)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Only the rows of the checked tab are shown.</summary>
        Private Sub pgMarkets_CustomFilterRow(ByVal sender As Object, ByVal e As T4Grid.CustomFilterEventArgs) Handles pgMarkets.CustomFilterRow
            Dim loRow As MarketGridRow = TryCast(e.Row(MColDataIndex.Row), MarketGridRow)
            Dim loTab As ToolStripBetterButton = GetCurrentTab()
            If loRow IsNot Nothing AndAlso loTab IsNot Nothing AndAlso loRow.TabID <> loTab.Name Then e.Filtered = True
        End Sub

        ''' <summary>
        ''' A selected row keeps the colours of its price, trade and settlement columns, highlighted
        ''' (SetGridStyles works the highlights out from the theme), where the grid's selected-row
        ''' style would cover them. The net change columns show the trade's net-change colour.
        ''' </summary>
        Private Sub pgMarkets_CustomCellStyle(ByVal sender As Object, ByVal e As T4Grid.CustomCellStyleEventArgs) Handles pgMarkets.CustomCellStyle
            Try
                If e.IsSelected AndAlso Not e.IsFocused Then
                    Select Case CType(e.Column.DataIndex, MColDataIndex)
                        Case MColDataIndex.BestBidPrice : e.Style.BackColor = moBidPriceHighlightBackground
                        Case MColDataIndex.BestBidVolume : e.Style.BackColor = moBidVolumeHighlightBackground
                        Case MColDataIndex.BestOfferPrice : e.Style.BackColor = moOfferPriceHighlightBackground
                        Case MColDataIndex.BestOfferVolume : e.Style.BackColor = moOfferVolumeHighlightBackground
                        Case MColDataIndex.LastTradePrice, MColDataIndex.LastTradeVolume, MColDataIndex.TotalTradedVolume
                            e.Style.BackColor = moTradeHighlightBackground
                        Case MColDataIndex.LastSettlement, MColDataIndex.LastSettlementDecimal, MColDataIndex.LastSettlementTicks, MColDataIndex.HeldSettlement, MColDataIndex.HeldSettlementTicks,
                             MColDataIndex.HeldSettlementDecimal, MColDataIndex.SessionSettlement, MColDataIndex.SessionSettlementTicks, MColDataIndex.SessionSettlementDecimal
                            e.Style.BackColor = moSettlementHighlightBackground
                    End Select
                End If
                If e.Column.DataIndex = MColDataIndex.NetChange OrElse e.Column.DataIndex = MColDataIndex.NetChangePercent Then
                    Dim loRow As MarketGridRow = TryCast(e.Row(MColDataIndex.Row), MarketGridRow)
                    If loRow IsNot Nothing AndAlso loRow.Market IsNot Nothing Then e.Style.ForeColor = loRow.Market.GetTrade.NetChangeColor
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>The row and column under the mouse, read by the context menu commands.</summary>
        Private Sub pgMarkets_MouseAction(ByVal poRow As GridRow, ByVal poCol As GridColumn, ByVal pblnMouseUp As Boolean, ByVal pMouseButton As MouseButtons, ByVal poHitInfo As HitInfo) Handles pgMarkets.MouseAction
            moMouseRow = poRow
            moMouseCol = poCol
        End Sub

        ''' <summary>The Market column's editor lists the markets of the row's contract.</summary>
        Private Sub pgMarkets_CustomGridCellEditor(ByVal sender As Object, ByVal e As T4Grid.CustomGridCellEditorEventArgs) Handles pgMarkets.CustomGridCellEditor
            Try
                If e.Column.DataIndex <> MColDataIndex.Market Then Return
                Dim loEditor As T4Grid.UserEdit.Editors.ComboBoxEditor = TryCast(e.Editor, T4Grid.UserEdit.Editors.ComboBoxEditor)
                Dim loRow As MarketGridRow = TryCast(e.Row(MColDataIndex.Row), MarketGridRow)
                If loEditor Is Nothing OrElse loRow Is Nothing OrElse loRow.Market Is Nothing Then Return
                loEditor.Items.Clear()
                For Each loMarket As Market In loRow.Market.Contract.Markets.Sorted
                    loEditor.Items.Add(New MarketItem(loMarket))
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' An edited cell changes its row: the volume the ticket starts with, another market of
        ''' the contract in the row's place, or the continuation settings that pick the market.
        ''' </summary>
        Private Sub pgMarkets_EditValueCommitted(ByVal sender As Object, ByVal e As GridEditorEventArgs) Handles pgMarkets.EditValueCommitted
            Try
                Dim loRow As MarketGridRow = TryCast(e.Row(MColDataIndex.Row), MarketGridRow)
                If loRow Is Nothing Then Return
                Select Case e.Column.DataIndex
                    Case MColDataIndex.Volume
                        If e.NewValue IsNot Nothing Then loRow.Volume = CInt(e.NewValue)
                        RefreshMarketGridRow(loRow)
                    Case MColDataIndex.Market
                        Dim loItem As MarketItem = TryCast(e.NewValue, MarketItem)
                        If loItem IsNot Nothing AndAlso loItem.Market IsNot Nothing AndAlso loItem.Market IsNot loRow.Market Then
                            ReplaceRow(loRow, Function() LoadMarket(loItem.Market.Contract.ExchangeID, loItem.Market.Contract.ContractID, loItem.Market.MarketID, loItem.Market.Display.ShortDescription(False), "", loRow.GroupIndex, loRow.Index, loRow.Volume, loRow.TabID, Nothing))
                        End If
                    Case MColDataIndex.ContinuationSettings
                        Dim loSettings As T4Chart.ContinuationChartProperties.ContinuationSettings = TryCast(e.NewValue, T4Chart.ContinuationChartProperties.ContinuationSettings)
                        If loSettings IsNot Nothing AndAlso loRow.Market IsNot Nothing Then
                            Dim loProperties As New ContinuationQuoteboardProperties
                            loProperties.Continuation = loSettings
                            Dim loContract As Contract = loRow.Market.Contract
                            Dim lsMarketID As String = loRow.MarketID
                            Dim lsDescription As String = loRow.Market.Display.ShortDescription(False)
                            If loProperties.ContinuationType = T4Chart.ContinuationType.Undefined Then
                                ReplaceRow(loRow, Function() LoadMarket(loContract.ExchangeID, loContract.ContractID, lsMarketID, lsDescription, "", loRow.GroupIndex, loRow.Index, loRow.Volume, loRow.TabID, Nothing))
                            Else
                                ReplaceRow(loRow, Function() LoadMarket(loContract.ExchangeID, loContract.ContractID, loProperties, loRow.GroupIndex, loRow.Index, loRow.Volume, loRow.TabID))
                            End If
                        End If
                End Select
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Takes poRow off the board and adds what poLoad loads in its place.</summary>
        Private Sub ReplaceRow(ByVal poRow As MarketGridRow, ByVal poLoad As Func(Of GridRow))
            RemoveMarketGridRow(poRow)
            pgMarkets.RemoveRow(CObj(poRow.UniqueID))
            Dim loNew As GridRow = poLoad()
            If loNew IsNot Nothing Then pgMarkets.FocusRow(loNew)
        End Sub

        ''' <summary>
        ''' Adds a market row to a tab. psMarketID names the market; pfAlternate, when given, picks
        ''' another market of the contract if that one is no longer listed.
        ''' </summary>
        Private Function LoadMarket(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psMarketID As String, ByVal psDescription As String, ByVal psDetails As String,
                                    ByVal piGroupIndex As Integer, ByVal piIndex As Integer, ByVal piVolume As Integer, ByVal psTabID As String, ByVal pfAlternate As Func(Of Market, Boolean)) As GridRow
            Try
                Return AddMarketGridRow(New MarketGridRow(psExchangeID, psContractID, psMarketID, psDescription, psDetails, piGroupIndex, piIndex, piVolume, psTabID, pfAlternate, GetRowAccount()))
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return Nothing
        End Function

        ''' <summary>Adds a continuation row: the contract's market picked by poContinuation.</summary>
        Private Function LoadMarket(ByVal psExchangeID As String, ByVal psContractID As String, ByVal poContinuation As ContinuationQuoteboardProperties,
                                    ByVal piGroupIndex As Integer, ByVal piIndex As Integer, ByVal piVolume As Integer, ByVal psTabID As String) As GridRow
            Try
                Return AddMarketGridRow(New MarketGridRow(psExchangeID, psContractID, poContinuation, piGroupIndex, piIndex, piVolume, psTabID, GetRowAccount()))
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return Nothing
        End Function

        Private Function AddMarketGridRow(ByVal poRow As MarketGridRow) As GridRow
            AddHandler poRow.MarketUpdate, AddressOf OnMarketUpdate
            AddHandler poRow.PositionUpdate, AddressOf OnPositionUpdate
            AddHandler poRow.MarketLoaded, AddressOf OnMarketLoaded
            AddHandler poRow.ContractTradeDateChanged, AddressOf OnContractTradeDateChanged
            Return pgMarkets.AddRow(poRow.ToArray())
        End Function

        ''' <summary>Detaches a row that leaves the board; the caller removes its grid row.</summary>
        Private Sub RemoveMarketGridRow(ByVal poRow As MarketGridRow)
            If poRow Is Nothing Then Return
            RemoveHandler poRow.MarketUpdate, AddressOf OnMarketUpdate
            RemoveHandler poRow.PositionUpdate, AddressOf OnPositionUpdate
            RemoveHandler poRow.MarketLoaded, AddressOf OnMarketLoaded
            RemoveHandler poRow.ContractTradeDateChanged, AddressOf OnContractTradeDateChanged
            poRow.Dispose()
        End Sub

        ''' <summary>Rewrites the row's values (AddRow updates the row with the same UniqueID).</summary>
        Private Sub RefreshMarketGridRow(ByVal poRow As MarketGridRow)
            Try
                If mbIsDisposed OrElse poRow Is Nothing Then Return
                If pgMarkets.FindRow(poRow.UniqueID) IsNot Nothing Then pgMarkets.AddRow(poRow.ToArray())
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub OnMarketUpdate(ByVal poRow As MarketGridRow)
            RefreshMarketGridRow(poRow)
        End Sub

        Private Sub OnPositionUpdate(ByVal poRow As MarketGridRow)
            RefreshMarketGridRow(poRow)
        End Sub

        Private Sub OnMarketLoaded(ByVal poRow As MarketGridRow)
            RefreshMarketGridRow(poRow)
        End Sub

        Private Sub OnContractTradeDateChanged(ByVal poRow As MarketGridRow)
            RefreshMarketGridRow(poRow)
        End Sub

        ''' <summary>
        ''' Numbers the rows of the current tab in the order they are shown (other tabs keep theirs),
        ''' so Index reproduces the user's order; pbUpdateGrid writes the new numbers into the grid,
        ''' after the grid's pending changes (a row just removed must not be written back).
        ''' </summary>
        Private Sub ReindexRows(Optional ByVal pbUpdateGrid As Boolean = False)
            Try
                If pbUpdateGrid Then pgMarkets.CommitChanges()
                Dim liIndex As Integer = 0
                For Each loGridRow As GridRow In pgMarkets.Rows.VisibleRows
                    Dim loRow As MarketGridRow = TryCast(loGridRow(MColDataIndex.Row), MarketGridRow)
                    If loRow IsNot Nothing Then
                        loRow.Index = liIndex
                        liIndex += 1
                        If pbUpdateGrid Then pgMarkets.AddRow(loRow.ToArray())
                    End If
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Focuses the first row when the keyboard ticket is on and no row has focus.</summary>
        Private Sub SelectDefaultRow()
            Try
                If GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then
                    If pgMarkets.Rows.VisibleRows.Count > 0 Then
                        If pgMarkets.FocusedRow Is Nothing Then pgMarkets.FocusFirstRow()
                    Else
                        ClearSelection()
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Keeps the market subscriptions to the rows the board shows: a row scrolled out of sight,
        ''' on another tab, in a collapsed group or in a minimized window lets its market go until it
        ''' shows again.
        ''' </summary>
        Private Sub UpdateSubscriptions()
            Try
                If mbIsDisposed Then Return
                Dim loShown As New HashSet(Of MarketGridRow)
                If ParentForm Is Nothing OrElse ParentForm.WindowState <> FormWindowState.Minimized Then
                    For Each loGridRow As GridRow In pgMarkets.GetDisplayedRows()
                        Dim loRow As MarketGridRow = TryCast(loGridRow(MColDataIndex.Row), MarketGridRow)
                        ' A row of a collapsed group is displayed as its group's header alone.
                        Dim liHeaders As Integer = If(loGridRow.StartsGroup >= 0, (pgMarkets.GroupedColumns().Length - loGridRow.StartsGroup) * pgMarkets.GroupRowHeight, 0)
                        If loRow IsNot Nothing AndAlso CInt(loGridRow(T4Grid.GridData.GridDataIndex.GroupedHeight)) > liHeaders Then loShown.Add(loRow)
                    Next
                End If
                For Each loGridRow As GridRow In pgMarkets.Rows
                    Dim loRow As MarketGridRow = TryCast(loGridRow(MColDataIndex.Row), MarketGridRow)
                    If loRow IsNot Nothing Then loRow.Subscribed = loShown.Contains(loRow)
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Rows added or removed and another tab's rows filtered in change the rows shown at once;
        ''' scrolling, resizing and minimizing are caught by the timer, every second.
        ''' </summary>
        Private Sub pgMarkets_RowsShownChanged(ByVal sender As Object, ByVal e As Object) Handles tmrUpdateSubscriptions.Tick, pgMarkets.EndAddRow, pgMarkets.EndRemoveRow, pgMarkets.FilterSortChanged
            UpdateSubscriptions()
        End Sub

        ''' <summary>
        ''' With the keyboard ticket a row is always focused: the first when rows come, the focused
        ''' one goes or the grid takes the focus.
        ''' </summary>
        Private Sub pgMarkets_FocusDefaultRow(ByVal sender As Object, ByVal e As EventArgs) Handles pgMarkets.RowCountChanged, pgMarkets.GotFocus
            SelectDefaultRow()
        End Sub

        ''' <summary>Focus given to the board goes to the ticket while it holds an order, else to the grid.</summary>
        Private Sub QuoteBoardGrid_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles Me.GotFocus
            If pnlTicket.Visible AndAlso pnlTicket.Enabled Then
                numVol.Focus()
            Else
                pgMarkets.Focus()
            End If
        End Sub

        ''' <summary>The window-share button shows the board's share group (and hides while sharing is off).</summary>
        Private Sub QuoteBoardGrid_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
            tsbWindowInfoShare.SetWindowInfoShareConfig(moWindowInfoShareConfig)
        End Sub

        ''' <summary>The header strips take the tab strip's height once it is measured on the board's window.</summary>
        Private Sub QuoteBoardGrid_HandleCreated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.HandleCreated
            UpdateToolDisplay()
        End Sub

        ''' <summary>The related contract's markets are in: its option sheet opens.</summary>
        Private Sub ReceivedContractMarkets(ByVal poContract As Contract)
            Try
                If poContract Is Nothing Then Return
                Dim loList As New List(Of ContractExpiry)
                For Each loExpiry As ContractExpiry In poContract.Expiries
                    loList.Add(loExpiry)
                Next
                If InvokeRequired Then
                    BeginInvoke(New Action(Sub() GlobalCore.NewOptionSheetWindow(Nothing, loList)))
                Else
                    GlobalCore.NewOptionSheetWindow(Nothing, loList)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Shows or hides the comparison chart under the grid, at its saved height.</summary>
        Private Sub ToggleComparisonChart(ByVal pbShow As Boolean)
            Try
                If pbShow Then
                    If miChartHeight <= 0 Then miChartHeight = DefaultChartHeight
                    pnlChart.Height = Math.Min(miChartHeight, Math.Max(50, Me.Height - 100))
                ElseIf pnlChart.Visible Then
                    miChartHeight = pnlChart.Height
                End If
                pnlChart.Visible = pbShow
                Splitter1.Visible = pbShow
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub Splitter1_SplitterMoved(ByVal sender As Object, ByVal e As SplitterEventArgs) Handles Splitter1.SplitterMoved
            If pnlChart.Visible Then miChartHeight = pnlChart.Height
        End Sub

#End Region

#Region "Tabs"

        ''' <summary>The checked tab (Nothing while none is).</summary>
        Private Function GetCurrentTab() As ToolStripBetterButton
            For Each loItem As ToolStripItem In tsTabs.Items
                Dim loTab As ToolStripBetterButton = TryCast(loItem, ToolStripBetterButton)
                If loTab IsNot Nothing AndAlso loTab IsNot tsbAddTab AndAlso loTab.Checked Then Return loTab
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The tab menu acts on the tab under the mouse, which it checks first; Remove is offered
        ''' while another tab would remain. Off a tab the menu stays closed.
        ''' </summary>
        Private Sub cmsTabs_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmsTabs.Opening
            Try
                Dim loTab As ToolStripBetterButton = TryCast(tsTabs.GetItemAt(tsTabs.PointToClient(Cursor.Position)), ToolStripBetterButton)
                If loTab Is Nothing OrElse loTab Is tsbAddTab Then
                    e.Cancel = True
                    Return
                End If
                loTab.Checked = True
                mnuRemoveTab.Enabled = tsTabs.Items.Count > 2
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Keeps the grid's grouping, group definitions and sorts in the tab's TabState.</summary>
        Private Sub UpdateTabState(ByVal poTab As ToolStripBetterButton)
            Try
                If poTab Is Nothing Then Return
                Dim loState As TabState = TryCast(poTab.Tag, TabState)
                If loState Is Nothing Then
                    loState = New TabState
                    poTab.Tag = loState
                End If
                Dim loGroupColumn As GridColumn = pgMarkets.Columns(MColDataIndex.GroupIndex.ToString)
                loState.IsGrouped = loGroupColumn IsNot Nothing AndAlso loGroupColumn.IsGrouped
                loState.GroupDefintions = moGroupDefinitions
                loState.ColumSorts = New List(Of ColumnSort)
                For Each loColumn As GridColumn In pgMarkets.SortedGridColumns()
                    If loColumn.SortDirection <> T4Grid.SortDirection.None Then
                        loState.ColumSorts.Add(New ColumnSort With {.ColumnName = loColumn.Name, .SortDirection = loColumn.SortDirection})
                    End If
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

#Region "Tools"

        Private Sub InitTools()
            Try
                tsTools.Renderer = StandardRenderer.DefaultRenderer()
                tsTabs.Renderer = StandardRenderer.DefaultRenderer()
                tssbTools.DropDown.Renderer = StandardRenderer.DefaultRenderer()
                tssbTools.DropDownItems.Clear()
                AddTool("Print", "Print", PngResource.IMG_PRINT)
                AddTool("Copy", "Copy to clipboard", PngResource.IMG_COPY)
                AddTool("Excel", "Save to Excel", PngResource.IMG_EXCEL)
                tssbTools.ImageResource = PngResource.IMG_PRINT
                tssbTools.Tag = "Print"
                tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Print")
                AddHandler tssbTools.ButtonClick, AddressOf ToolClick
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>The item's Name is the key LoadSettings looks up and SaveSettings writes.</summary>
        Private Sub AddTool(ByVal psName As String, ByVal psText As String, ByVal peImage As PngResource)
            Dim loItem As ToolStripBetterMenuItem = tssbTools.AddItem(ResourceManager.GetResourceString(Me.GetType, psText), peImage, AddressOf ToolClick)
            loItem.Name = psName
            loItem.ToolTipText = ResourceManager.GetResourceString(Me.GetType, psText)
            loItem.AutoToolTip = True
        End Sub

        ''' <summary>A menu pick becomes the split button's tool; a button click repeats it.</summary>
        Private Sub ToolClick(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Dim loItem As ToolStripBetterMenuItem = TryCast(sender, ToolStripBetterMenuItem)
                If loItem IsNot Nothing Then
                    tssbTools.Tag = loItem.Name
                    tssbTools.ToolTipText = loItem.ToolTipText
                    tssbTools.ImageResource = loItem.ImageResource
                End If
                Dim lsTitle As String = ResourceManager.GetResourceString(Me.GetType(), "Quote Board")
                Dim loTab As ToolStripBetterButton = GetCurrentTab()
                Dim lsTab As String = If(loTab Is Nothing, "", loTab.Text)
                Select Case CStr(tssbTools.Tag)
                    Case "Print"
                        pgMarkets.PrintDialog(ParentForm, PointToScreen(New Point(tssbTools.Bounds.X, tssbTools.Bounds.Bottom)))
                    Case "Copy"
                        modGlobal.GridToClipboard(pgMarkets, ParentForm, lsTitle, lsTab)
                    Case "Excel"
                        OpenXMLUtil.GridToExcel(pgMarkets, ParentForm, lsTitle, lsTab)
                End Select
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

#Region "Ticket and accounts"

        Private Sub InitTicket()
            moTktAccountComboController = New AccountComboController(cboAccount, acctSearch)
            moTktAccountComboController.Init()
            pnlTicket.Enabled = False
        End Sub

        Private Sub PopulateTicketAccounts()
            If moTktAccountComboController IsNot Nothing Then moTktAccountComboController.Init()
        End Sub

        ''' <summary>The account whose positions the rows show: the alternate account when one is in use.</summary>
        Private Function GetRowAccount() As Account
            Dim loAccount As Account = Nothing
            If mblnHasAlternateAccount AndAlso aaAltAccountPicker.TryGetAccount(loAccount) Then Return loAccount
            If GlobalCore IsNot Nothing Then Return GlobalCore.Account
            Return Nothing
        End Function

        Private Sub SetRowsAccount()
            Dim loAccount As Account = GetRowAccount()
            For Each loGridRow As GridRow In pgMarkets.Rows
                Dim loRow As MarketGridRow = TryCast(loGridRow(MColDataIndex.Row), MarketGridRow)
                If loRow IsNot Nothing AndAlso loRow.Account IsNot loAccount Then loRow.Account = loAccount
            Next
        End Sub

        ''' <summary>The accounts setting: with an alternate account the picker shows and the rows follow it.</summary>
        Public Sub ApplyAccountsConfig()
            Try
                mblnHasAlternateAccount = moQuoteboardConfig.AlternateAccount
                aaAltAccountPicker.Visible = mblnHasAlternateAccount
                aaAltAccountPicker.TradingEnabled = mblnHasAlternateAccount
                UpdateToolDisplay()
                SetRowsAccount()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub aaAltAccountPicker_AccountChanged(ByVal poAccount As Account) Handles aaAltAccountPicker.AccountChanged
            SetRowsAccount()
            ShowAlternateAccountInTicket()
        End Sub

        Protected Overrides Sub OnCoreAccountChanged()
            MyBase.OnCoreAccountChanged()
            If Not mblnHasAlternateAccount Then SetRowsAccount()
        End Sub

#End Region

    End Class
End Namespace
