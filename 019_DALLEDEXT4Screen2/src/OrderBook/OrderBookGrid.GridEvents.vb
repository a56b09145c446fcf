' Wires the order book grid's screen events: localized captions and tooltips, mouse and toolbar
' handlers, export and report actions, the filter bar, the exchange filter, and MBO subscriptions.
' Row add and remove, resize, scroll and filter or sort events all lead to MBOSubscriptionCheck.
' That method uses the displayed columns and the current OrderView to decide whether to rebuild
' the per-market subscription list or drop every subscription. UpdateMBOSubscriptions builds that
' list from the grid rows, and MBOMarketUpdate writes rows back into the grid when MarketByOrder
' data for a market arrives. The handlers share state through mblnMBOSubscriptionRequired,
' moMBOSubscriptionManager, moFilterExchanges and the Tag of tssbTools, which holds the last tool
' chosen.
#Region " Imports "

Imports System.Collections.Generic

Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Definitions
Imports DALLEDEX.T4Plugin
Imports DALLEDEX.MessageUtilities
Imports DALLEDEX.SpreadUtilities
Imports DALLEDEX.Utilities
Imports DALLEDEX.CoreSvc
Imports DALLEDEX.SharedExport.Client
Imports DALLEDEX.Trace
Imports DALLEDEX.T4Message
Imports DALLEDEX.T4Screen

#End Region

Namespace OrderBook

Partial Public Class OrderBookGrid : Inherits ctlCoreBase : Implements ISettings

#Region " Screen Text Routines "

    ''' <summary>
    ''' Each caption is looked up in the resource manager using this control's runtime type and the
    ''' English text as the key. Where a ResourceStringFormatType is passed, it goes along with the
    ''' key. Every control here is dereferenced, so this must run after the designer has created
    ''' them.
    ''' </summary>
    Protected Sub InitializeScreenText()
        mnuSwitchAccount.Text = ResourceManager.GetResourceString(Me.GetType, "Switch Account To")
        mnuShowOrders.Text = ResourceManager.GetResourceString(Me.GetType, "Show Orders")
        mnuShowFills.Text = ResourceManager.GetResourceString(Me.GetType, "Show Fills")
        mnuAccountReport.Text = ResourceManager.GetResourceString(Me.GetType, "Show Account Report")
        mnuQuoteBoardFromAccount.Text = ResourceManager.GetResourceString(Me.GetType, "Show Quote Board For Account")
        mnuQuoteBoardFromOrders.Text = ResourceManager.GetResourceString(Me.GetType, "Show Quote Board For Orders")
        mnuAcctActivity.Text = ResourceManager.GetResourceString(Me.GetType, "Show Account Activity")
        mnuAccountContract.Text = ResourceManager.GetResourceString(Me.GetType, "Show Account Contract")
        mnuDetails.Text = ResourceManager.GetResourceString(Me.GetType, "Details")
        mnuContract.Text = ResourceManager.GetResourceString(Me.GetType, "Trade Contract")
        mnuRevise.Text = ResourceManager.GetResourceString(Me.GetType, "Revise")
        mnuRequestStatus.Text = ResourceManager.GetResourceString(Me.GetType, "Request Status")
        mnuPull.Text = ResourceManager.GetResourceString(Me.GetType, "Pull")
        mnuActivateQueuedOrder.Text = ResourceManager.GetResourceString(Me.GetType, "Activate Queued Order")
        mnuManageQueuedOrder.Text = ResourceManager.GetResourceString(Me.GetType, "Manage Queued Order")
        mnuWorkingToQueued.Text = ResourceManager.GetResourceString(Me.GetType, "Working to Queued")
        mnuBustFilledQueued.Text = ResourceManager.GetResourceString(Me.GetType, "Bust Filled Queued")
        mnuQuoteBoardFromOrders.Text = ResourceManager.GetResourceString(Me.GetType, "Show Quote Board For Orders")
        mnuReviseToMarket.Text = ResourceManager.GetResourceString(Me.GetType, "Revise to Market")
        ' The check box shows one caption when unchecked and another when checked, so its text
        ' follows the toggle between all accounts and the current account.
        chkSelectedAccount.Text = ResourceManager.GetResourceString(Me.GetType, "All Acts")
        chkSelectedAccount.TextChecked = ResourceManager.GetResourceString(Me.GetType, "My Act")
        bbCancel.Text = ResourceManager.GetResourceString(Me.GetType, "Cancel")
        bbTicketPull.Text = ResourceManager.GetResourceString(Me.GetType, "Pull")
        bbRevise.Text = ResourceManager.GetResourceString(Me.GetType, "Revise")
        bbTicket.Text = ResourceManager.GetResourceString(Me.GetType, "TKT")
        ddcbFirms.UncheckItemText = ResourceManager.GetResourceString(Me.GetType, "(All)")
        ddcbChk.UncheckItemText = ResourceManager.GetResourceString(Me.GetType, "All", ResourceStringFormatType.Parentheses)
        lblLimit.Text = ResourceManager.GetResourceString(Me.GetType, "Limit", ResourceStringFormatType.Colon)
        lblVol.Text = ResourceManager.GetResourceString(Me.GetType, "Vol", ResourceStringFormatType.Colon)
        ' The leading spaces are part of the lookup key, so trimming them would change which
        ' resource string is found.
        bldlChk.Text = ResourceManager.GetResourceString(Me.GetType, "     Orders", ResourceStringFormatType.Colon)
        bldlFirm.Text = ResourceManager.GetResourceString(Me.GetType, "     Firm", ResourceStringFormatType.Colon)
        bldlExchange.Text = ResourceManager.GetResourceString(Me.GetType, "     Ex", ResourceStringFormatType.Colon)
        bldlContract.Text = ResourceManager.GetResourceString(Me.GetType, "     C", ResourceStringFormatType.Colon)
        bcbExchanges.Text = ResourceManager.GetResourceString(Me.GetType, "All")
        bcbContracts.Text = ResourceManager.GetResourceString(Me.GetType, "All")
        ttTips.SetToolTip(lblCount, ResourceManager.GetResourceString(Me.GetType, "Number of Orders Displayed In This View"))
        ttTips.SetToolTip(chkSelectedAccount, ResourceManager.GetResourceString(Me.GetType, "All Accounts vs. My Current Account"))
        ttTips.SetToolTip(bbCancel, ResourceManager.GetResourceString(Me.GetType, "Hide The Keyboard Order Entry Bar"))
        ttTips.SetToolTip(bbTicketPull, ResourceManager.GetResourceString(Me.GetType, "Pull Order"))
        ttTips.SetToolTip(bbRevise, ResourceManager.GetResourceString(Me.GetType, "Revise Order"))
        ttTips.SetToolTip(bbTicket, ResourceManager.GetResourceString(Me.GetType, "Open Order Ticket"))
        ttTips.SetToolTip(ddcbFirms, ResourceManager.GetResourceString(Me.GetType, "Firm Filter"))
        ttTips.SetToolTip(ddcbChk, ResourceManager.GetResourceString(Me.GetType, "Checked Row Filter"))
        ' ToolStrip items are not Controls, so they cannot go through ttTips.SetToolTip and get
        ' their tooltip through ToolTipText and AutoToolTip instead.
        tscbLock.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Scrollbar Lock")
        tscbLock.AutoToolTip = True
        ttTips.SetToolTip(bbTicket, ResourceManager.GetResourceString(Me.GetType, "Open Order Ticket"))
        ttTips.SetToolTip(numVol, ResourceManager.GetResourceString(Me.GetType, "Volume"))
        ttTips.SetToolTip(numPrice, ResourceManager.GetResourceString(Me.GetType, "Limit Price"))
        tssbTools.ToolTipText = ResourceManager.GetResourceString(Me.GetType, "Tools")
        tssbTools.AutoToolTip = True
    End Sub

#End Region

#Region " Orderbook/Fill Grids "

#Region " Saved Tasks "

#End Region

#Region " Orderbook Grid "

    ''' <summary>
    ''' Selection is cleared only when keyboard ticket entry is off, the hit test returns something,
    ''' the point lies outside a cell (no column or no row), and the left button was used.
    ''' </summary>
    Private Sub pgOrders_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pgOrders.MouseUp
        If Not GlobalCore.Settings.OrderTicketSettings.KeyboardTicket() Then

            Dim loHitInfo As HitInfo = Me.pgOrders.ComputeHitInfo(e.X, e.Y)
            If loHitInfo IsNot Nothing AndAlso (loHitInfo.Column Is Nothing OrElse loHitInfo.Row Is Nothing) Then
                If e.Button = MouseButtons.Left Then
                    'bug fix 17028 Remove highlight when clicked in blank grid area
                    ClearSelection()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' sets focus off the pgOrders selection and rows
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearSelection()
        ' Clears both the selection and the focused cell, then repaints so the highlight
        ' disappears at once. Exceptions are traced and not rethrown, so a failure here cannot
        ' escape into the mouse handler.
        Try
            If Me.pgOrders IsNot Nothing Then
                Me.pgOrders.ClearSelection()
                Me.pgOrders.ClearFocus()
                Me.pgOrders.Refresh()
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles both the split button face and its drop-down items. Clicking an item copies that
    ''' item's name, tooltip and image onto the split button, and the Select below then runs the
    ''' action stored in the Tag. Clicking the face afterwards repeats the remembered action. For
    ''' example, choosing the Excel item stores "Excel", so a later click on the face exports to
    ''' Excel again.
    ''' </summary>
    Private Sub ToolClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            If Not (TypeOf sender Is ToolStripSplitButton) Then
                ' Any sender that is not the split button is assumed to be a
                ' ToolStripBetterMenuItem. A different sender makes the cast throw, and that is
                ' caught and traced below.
                Dim loButton As ToolStripBetterMenuItem = CType(sender, ToolStripBetterMenuItem)
                Me.tssbTools.Tag = loButton.Name
                Me.tssbTools.ToolTipText = loButton.ToolTipText
                Me.tssbTools.AutoToolTip = True
                Me.tssbTools.ImageResource = loButton.ImageResource
            End If

            Select Case CStr(Me.tssbTools.Tag)
                ' The dialog is placed at the button's bottom-left corner, converted by
                ' PointToScreen. With Bounds (10, 0, 80, 25), the point passed in before
                ' conversion is (10, 25).
                Case "Print" : pgOrders.PrintDialog(ParentForm, PointToScreen(New Point(tssbTools.Bounds.X, tssbTools.Bounds.Y + tssbTools.Bounds.Height)))
                Case "Copy"
                    ' Copy, Excel and Reports take the text of the currently selected ddTabs item
                    ' as an extra argument and do nothing when no item is selected. PDF does not
                    ' need that item.
                    Dim loItem As DropDownItem = ddTabs.DropDownItem
                    If loItem IsNot Nothing Then GridToClipboard(pgOrders, ParentForm, ResourceManager.GetResourceString(Me.GetType, "Order Book"), loItem.TextDropdown)
                Case "Excel"
                    Dim loItem As DropDownItem = ddTabs.DropDownItem
                    If loItem IsNot Nothing Then OpenXMLUtil.GridToExcel(pgOrders, ParentForm, ResourceManager.GetResourceString(Me.GetType, "Order Book"), loItem.TextDropdown)
                Case "PDF" : GridToPDF(pgOrders, ParentForm, ResourceManager.GetResourceString(Me.GetType, "Order Book"))
                Case "OpenChecked" : OpenChecked()
                Case "SaveChecked" : SaveChecked()
                Case "Reports"
                    Dim loItem As DropDownItem = ddTabs.DropDownItem
                    If loItem IsNot Nothing Then
                        ' Only the Default and Html viewer types produce a report. Any other
                        ' ReportViewer value makes the Reports action do nothing.
                        If GlobalCore.Settings.ReportSettings.ReportViewer = ReportViewerType.Default Then
                            GridToEmailReport(pgOrders, ParentForm, ResourceManager.GetResourceString(Me.GetType, "Orders"), loItem.TextDropdown, GlobalCore.Settings.ReportSettings, False)
                        ElseIf GlobalCore.Settings.ReportSettings.ReportViewer = ReportViewerType.Html Then
                            GridToHTMLReport(pgOrders, ParentForm, ResourceManager.GetResourceString(Me.GetType, "Orders"), loItem.TextDropdown, GlobalCore.Settings.ReportSettings, False)
                        End If
                    End If
            End Select
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Adding or removing rows, resizing, scrolling, and changing the filter or sort can all change
    ''' which rows are on screen, so each of these events re-runs the subscription check.
    ''' </summary>
    Private Sub pgOrders_EndAddRow(ByVal sender As Object, ByVal e As AsyncCompletionEventArgs) Handles pgOrders.EndAddRow
        MBOSubscriptionCheck()
    End Sub

    Private Sub pgOrders_EndRemoveRow(ByVal sender As Object, ByVal e As AsyncCompletionEventArgs) Handles pgOrders.EndRemoveRow
        MBOSubscriptionCheck()
    End Sub

    Private Sub pgOrders_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pgOrders.SizeChanged
        MBOSubscriptionCheck()
    End Sub

    Private Sub pgOrders_ScrollPositionChanged(ByVal sender As Object, ByVal e As ScrollPositionChangedEventArgs) Handles pgOrders.ScrollPositionChanged
        MBOSubscriptionCheck()
    End Sub

    Private Sub pgOrders_FilterSortChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pgOrders.FilterSortChanged
        MBOSubscriptionCheck()
    End Sub

    ''' <summary>
    ''' Does nothing for users who are not in the MBO role. Otherwise it records whether any
    ''' displayed column has DataIndex 86 or 87. In the listed views it either rebuilds the
    ''' subscriptions or unsubscribes everything, depending on that flag. In every other view it
    ''' unsubscribes everything.
    ''' </summary>
    Private Sub MBOSubscriptionCheck()
        If GlobalCore.Host.UserData.InRoleMBO Then
            ' UpdateMBOSubscriptions also reads this field, so it must be set before that method
            ' is called.
            mblnMBOSubscriptionRequired = (pgOrders.DisplayedColumns.Where(Function(x) x.DataIndex = 87 Or x.DataIndex = 86).Count > 0)
            Select Case OrderView
                Case OrderViewType.All, OrderViewType.Working, OrderViewType.WorkingGTC, OrderViewType.WorkingNoGTC, OrderViewType.CurrentDayAll, OrderViewType.WorkingAndHeld
                    If mblnMBOSubscriptionRequired Then
                        UpdateMBOSubscriptions()
                    Else
                        moMBOSubscriptionManager.UnsubscribeAll()
                    End If
                Case Else
                    moMBOSubscriptionManager.UnsubscribeAll()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Builds a map from each market that has at least one row to whether any working order in that
    ''' market is currently visible. The whole map then goes to the subscription manager. Rows whose
    ''' order is no longer in Orderbook are skipped. Exceptions are traced, and the manager is then
    ''' not updated.
    ''' </summary>
    Private Sub UpdateMBOSubscriptions()
        Try
            Dim marketMap As New Dictionary(Of Market, Boolean)
            For Each row As GridRow In pgOrders.Rows
                Dim displayed As Boolean = False
                ' Cell 0 of each row is read as the key into Orderbook.
                Dim oOrder As Order = Orderbook.Item(CStr(row.Item(0)))
                If oOrder IsNot Nothing Then ' quote order may have been removed from orderbook
                    If oOrder.Status = OrderStatus.Working AndAlso mblnMBOSubscriptionRequired Then
                        ' When the parent form is minimized, no row counts as displayed, so every
                        ' market in the map gets False.
                        Dim isMinimized As Boolean = False
                        If Me.ParentForm IsNot Nothing Then
                            isMinimized = (Me.ParentForm.WindowState = FormWindowState.Minimized)
                        End If
                        If isMinimized Then
                            displayed = False
                        Else
                            ' The visible rows are copied into a list so that Contains can test
                            ' this row against them by comparing each element.
                            Dim displayedRows As New List(Of GridRow)
                            displayedRows.AddRange(pgOrders.GetDisplayedRows)
                            If displayedRows.Contains(row) Then
                                displayed = True
                            Else
                                displayed = False
                            End If
                        End If
                    Else
                        displayed = False
                    End If
                    ' Flags for the same market are combined with Or, so one visible working order
                    ' is enough to mark the market True. For example, market A with a visible
                    ' working row and a filled row maps to True. Market B with only an off-screen
                    ' working row maps to False.
                    If marketMap.ContainsKey(oOrder.Market) Then
                        marketMap(oOrder.Market) = (marketMap(oOrder.Market) Or displayed)
                    Else
                        marketMap.Add(oOrder.Market, displayed)
                    End If
                End If
            Next row

            moMBOSubscriptionManager.UpdateMarketList(marketMap)
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the order book into a list through its enumerator. Each entry is cast to Order, and a
    ''' non-Order entry throws and is traced. Only orders on the updated market are kept, and each
    ''' one is paired with the incoming MarketByOrder data in an OrderPosition.
    ''' </summary>
    Private Sub MBOMarketUpdate(ByVal poMarket As Market, ByVal poMBO As APIPlus.MarketByOrder)
        Try
            Dim oEnumerator As IEnumerator = Orderbook.GetEnumerator
            Dim oOrders As New List(Of Order)
            While oEnumerator.MoveNext
                oOrders.Add(CType(oEnumerator.Current, Order))
            End While
            ' Markets are matched by MarketID, not by object identity, so different Market
            ' instances for the same market still match.
            oOrders = oOrders.Where(Function(x) x.Market.MarketID = poMarket.MarketID).ToList
            For Each oOrder As Order In oOrders
                Dim oPosition As New OrderPosition(oOrder, poMBO)
                ' Only orders whose position in the market-by-order data is non-empty and that the
                ' view selects are added (or updated) as rows.
                If Not oPosition.IsEmpty AndAlso IsOrderInView(oOrder) Then
                    Dim data As Object() = GetArrayFromOrder(oOrder)
                    pgOrders.AddRow(data)
                End If
            Next
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Runs each time before the tools drop-down opens. Save Checked and Open Checked are enabled
    ''' only while column Chk1 or Chk2 is visible. If either column name or menu key is missing, the
    ''' lookup throws, the exception is traced, and the items keep their previous state.
    ''' </summary>
    Private Sub tssbTools_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles tssbTools.DropDownOpening
        Try
            Dim ToggleMenus As Boolean = CBool(pgOrders.Columns("Chk1").Visible OrElse pgOrders.Columns("Chk2").Visible)
            Me.tssbTools.DropDownItems("SaveChecked").Enabled = ToggleMenus
            Me.tssbTools.DropDownItems("OpenChecked").Enabled = ToggleMenus
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a quote board for the account of the focused order. It uses only the account's
    ''' positions that report HasData, and opens no window when there are none. The account ID is
    ''' passed along with the markets.
    ''' </summary>
    Private Sub mnuQuoteBoardFromAccount_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuoteBoardFromAccount.Click
        Try
            Dim oOrder As Order = Nothing
            If TryGetFocusedOrder(oOrder) Then
                Dim markets As New List(Of Market)
                For Each pos As Position In oOrder.Account.Positions
                    If pos.HasData Then
                        markets.Add(pos.Market)
                    End If
                Next
                If markets.Count > 0 Then
                    GlobalCore.NewQuoteBoardWindow(markets, oOrder.Account.AccountID, Nothing)
                End If
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Collects the distinct markets of the selected orders by MarketID and keeps them in
    ''' first-seen order. For example, orders on X, Y and X give the list [X, Y]. No window opens
    ''' when nothing is selected.
    ''' </summary>
    Private Sub mnuQuoteBoardFromOrders_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuQuoteBoardFromOrders.Click
        Try
            Dim orders As New List(Of Order)
            If TryGetSelectedOrders(orders) Then
                Dim marketSet As New HashSet(Of String)
                Dim markets As New List(Of Market)
                For Each oOrder As Order In orders
                    If Not marketSet.Contains(oOrder.Market.MarketID) Then
                        marketSet.Add(oOrder.Market.MarketID)
                        markets.Add(oOrder.Market)
                    End If
                Next
                If markets.Count > 0 Then
                    GlobalCore.NewQuoteBoardWindow(markets, Nothing)
                End If
            End If
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    Private Sub pgOrders_CustomFormatGroupRowText(ByVal sender As Object, ByVal e As CustomFormatGroupRowTextEventArgs) Handles pgOrders.CustomFormatGroupRowText
        Dim sGroupName As String = TryCast(e.GroupRow(72), String)
        If Not String.IsNullOrEmpty(sGroupName) Then
        End If
    End Sub

    ''' <summary>
    ''' Columns with data index 78 to 81 rebuild the tag picker each time an editor is requested, so
    ''' edits to the OrderTags setting appear the next time a cell is edited. Other columns keep the
    ''' grid's default editor.
    ''' </summary>
    Private Sub pgOrders_CustomGridCellEditor(ByVal sender As Object, ByVal e As DALLEDEX.T4Grid.CustomGridCellEditorEventArgs) Handles pgOrders.CustomGridCellEditor
        Try
            Dim nDataIndex As Int32 = e.Column.DataIndex
            Select Case nDataIndex
                Case 78, 79, 80, 81
                    InitOrderTagPickerEditor()
                Case Else

            End Select
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the semicolon-separated OrderTags setting through GetSafeXMLAttributeValue and splits
    ''' it. Blank entries and repeats are dropped, using the HashSet's default case-sensitive string
    ''' comparison, and first-seen order is kept. A single-space entry is then put at the top. For
    ''' example, "A;B;;A" gives [" ", "A", "B"]. DropDownList style limits the choice to these
    ''' entries.
    ''' </summary>
    Private Sub InitOrderTagPickerEditor()
        moOrderTagEditor.Items.Clear()
        With moOrderTagEditor
            .DropDownStyle = ComboBoxStyle.DropDownList
            Dim sOrderTags As String = ""
            sOrderTags = GetSafeXMLAttributeValue(GlobalCore.Settings.OrderbookSettings.OrderTags)
            Dim asOrderTags() As String = Split(sOrderTags, ";")
            Dim SeenTag As New HashSet(Of String)
            If asOrderTags.Length > 0 Then
                For Each sOrderTag As String In asOrderTags
                    If Not SeenTag.Contains(sOrderTag) AndAlso Not String.IsNullOrWhiteSpace(sOrderTag) Then
                        SeenTag.Add(sOrderTag)
                        moOrderTagEditor.Items.Add(sOrderTag)
                    End If
                Next
                moOrderTagEditor.Items.Insert(0, " ")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Stretches every tool strip item to the strip's height whenever the strip is resized. An item
    ''' is assigned only when its height differs.
    ''' </summary>
    Private Sub tsTools_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsTools.SizeChanged
        For Each item As ToolStripItem In tsTools.Items
            If item.Height <> tsTools.Height Then
                item.Height = tsTools.Height
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shows the filter bar by giving its panel the header height plus the panel's vertical
    ''' padding, and hides it with height 0. For example, a header of 24 with 2 pixels of padding
    ''' top and bottom gives 28.
    ''' </summary>
    Private Sub tsbFilter_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbFilter.CheckedChanged
        Dim nHeight As Int32 = 0
        If tsbFilter.Checked Then
            nHeight = Math.Max(pnlHeader.Height + pnlFilterBar.Padding.Vertical, 1)
            '1 instead of 0 to obfuscate the grid such that its scrolling field hides.
        End If
        If pnlFilterBar.Height <> nHeight Then
            pnlFilterBar.Height = nHeight
        End If
        ' The setting is written and the change event raised only when the stored value differs,
        ' so re-applying the same state sends no extra notification.
        If GlobalCore.Settings.OrderbookSettings.ShowFilterBar <> tsbFilter.Checked Then
            GlobalCore.Settings.OrderbookSettings.ShowFilterBar = tsbFilter.Checked
            GlobalCore.Settings.RaiseSettingsChanged(T4Screen2.Settings.DefaultSettings.SettingType.Orderbook_Global)
        End If
    End Sub


    ''' <summary>
    ''' Lets the user edit the exchange filter. Holding Shift seeds the picker with every exchange
    ''' found in any account's positions, taken once per ExchangeID. Without Shift, the picker is
    ''' seeded with the current filter. The picker's result then replaces the filter completely, and
    ''' a Nothing result leaves it empty.
    ''' </summary>
    Private Sub bbExchanges_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bbEditExchanges.Click
        Try
            Dim loExchanges As List(Of Exchange)
            If System.Windows.Forms.Control.ModifierKeys = Keys.Shift Then
                loExchanges = New List(Of Exchange)
                Dim sExchangesChecked As New HashSet(Of String)
                For Each oAccount As Account In GlobalCore.Accounts
                    For Each Pos As Position In oAccount.Positions
                        If Not sExchangesChecked.Contains(Pos.Market.Exchange.ExchangeID) Then
                            sExchangesChecked.Add(Pos.Market.Exchange.ExchangeID)
                            loExchanges.Add(Pos.Market.Exchange)
                        End If
                    Next
                Next
            Else
                loExchanges = New List(Of Exchange)(moFilterExchanges.Values)
            End If

            Dim loNewExchangeset As List(Of Exchange) = GlobalCore.Host.MarketData.ExchangePicker(ResourceManager.GetResourceString(Me.GetType(), "Exchange Picker"),
                                                                                                  ResourceManager.GetResourceString(Me.GetType(), "Please select exchanges"),
                                                                                                  loExchanges,
                                                                                                  Nothing)
            moFilterExchanges.Clear()
            If loNewExchangeset IsNot Nothing Then
                For Each Exch As Exchange In loNewExchangeset
                    ' Entries are keyed by ExchangeID, so an exchange returned twice ends up as a
                    ' single entry.
                    moFilterExchanges(Exch.ExchangeID) = Exch
                Next
            End If

            UpdateFilterDisplay()
        Catch ex As Exception
            modTrace.TraceException(TraceLevel.Error, ex)
        End Try
        ' This call is outside the Try, so it runs even when the picker or the display update
        ' threw. An exception here is not caught by this handler.
        pgOrders.SetRowFilter(Nothing)
    End Sub
#End Region

#End Region

End Class

End Namespace
