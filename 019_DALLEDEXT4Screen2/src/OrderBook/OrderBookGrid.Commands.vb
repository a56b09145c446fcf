Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid

Namespace OrderBook
    ''' <summary>
    ''' The order book's commands: the context menu on the focused or selected orders (details,
    ''' revise, pull, status, windows of the order's account or contract), the toolbar buttons and
    ''' the revise ticket (volume and price of the focused order).
    ''' </summary>
    Partial Public Class OrderBookGrid

#Region "Revise ticket"

        ''' <summary>Opens the ticket on the focused working order with its volume and price.</summary>
        Private Sub OpenReviseTicket()
            Dim loOrder As Order = Nothing
            If Not TryGetFocusedOrder(loOrder) OrElse Not loOrder.IsWorking Then Return
            ' The ticket's revise is kept in moOrderRevise. ReviseFromTicket, bbTicket_Click and
            ' bbTicketPull_Click all act on it. InitTicket sets it back to Nothing, and each of
            ' them then returns without doing anything.
            moOrderRevise = GlobalCore.Host.AccountData.OrderRevise
            moOrderRevise.Add(loOrder)
            ' The label shows the market's short description followed by the side's enum name from
            ' BuySell.ToString.
            lblMarket.Text = loOrder.Market.Display.ShortDescription(False) & " " & loOrder.BuySell.ToString
            numPrice.Market = loOrder.Market
            ' A stop order shows its stop price and any other order shows its limit price.
            ' ReviseFromTicket writes the edited price back into the field picked by the same
            ' IsStop test, so the two tests must stay in step.
            numPrice.ValueAsPrice = If(loOrder.IsStop, loOrder.CurrentStopPrice, loOrder.CurrentLimitPrice)
            numVol.Value = loOrder.CurrentVolume
            pnlTicket.Visible = True
            pnlTicket.Enabled = True
            ' Focus on the volume field fires numVol_GotFocus, which sets moTicketField. From then
            ' on TicketOnKeyPress stops redirecting digits, and they are typed straight into the
            ' field.
            numVol.Focus()
        End Sub

        ''' <summary>Sends the ticket's volume and price as a revision of its order.</summary>
        Private Sub ReviseFromTicket()
            Try
                ' An empty or closed ticket returns here, inside the Try, so it also skips the
                ' InitTicket and focus steps that follow the Try.
                If moOrderRevise Is Nothing OrElse moOrderRevise.Count = 0 Then Return
                For Each loAction As OrderReviseAction In moOrderRevise
                    ' GetValueOrDefault keeps the order's own volume when the volume field holds
                    ' no value. For example, an emptied field on a 5-lot order still sends 5.
                    loAction.Volume = CInt(numVol.Value.GetValueOrDefault(loAction.Volume))
                    If loAction.IsStop Then
                        loAction.StopPrice = numPrice.ValueAsPrice
                    Else
                        loAction.LimitPrice = numPrice.ValueAsPrice
                    End If
                Next
                ' Every action goes in this one call. The seventh argument, which ReviseEach fills
                ' from its pbConfirm, is False here.
                GlobalCore.ReviseOrder(ParentForm, moOrderRevise, Rectangle.Empty, Nothing, Font, False, False, TradeConfirm.None)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            ' This runs after a send and after a traced exception alike, so the ticket closes
            ' either way. pgOrders.Focus then clears moTicketField through pgOrders_GotFocus.
            InitTicket()
            pgOrders.Focus()
        End Sub

        Private Sub bbRevise_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bbRevise.Click
            ReviseFromTicket()
        End Sub

        Private Sub bbCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bbCancel.Click
            ' Cancel does what Escape does in TicketOnKeyDown, and then gives the keyboard back to
            ' the grid.
            InitTicket()
            pgOrders.Focus()
        End Sub

        ''' <summary>Hands the ticket's order to the full revise dialog.</summary>
        Private Sub bbTicket_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bbTicket.Click
            If moOrderRevise Is Nothing OrElse moOrderRevise.Count = 0 Then Return
            ' The revise is copied to a local first because InitTicket clears moOrderRevise. This
            ' way the dialog still gets the ticket's order after the ticket has closed.
            Dim loRevise As OrderRevise = moOrderRevise
            InitTicket()
            GlobalCore.ReviseOrderDialog(loRevise)
        End Sub

        Private Sub bbTicketPull_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bbTicketPull.Click
            ' This pulls the ticket's order, not the grid selection. The ticket closes whether or
            ' not there was an order to pull.
            If moOrderRevise IsNot Nothing AndAlso moOrderRevise.Count > 0 Then GlobalCore.PullOrders(ParentForm, moOrderRevise, "")
            InitTicket()
        End Sub

#End Region

#Region "Context menu"

        ''' <summary>The selected (or focused) orders that are working, as one revise.</summary>
        Private Function GetWorkingSelection() As OrderRevise
            Return GetSelection(Function(o) o.IsWorking)
        End Function

        ''' <summary>The selected (or focused) orders that pass the test, as one revise.</summary>
        Private Function GetSelection(ByVal poTest As Func(Of Order, Boolean)) As OrderRevise
            ' TryGetSelectedOrders falls back to the focused row when no row is selected, so a
            ' single focused row still yields its order.
            Dim loOrders As New List(Of Order)
            Dim loRevise As OrderRevise = GlobalCore.Host.AccountData.OrderRevise
            If TryGetSelectedOrders(loOrders) Then
                For Each loOrder As Order In loOrders
                    If poTest(loOrder) Then loRevise.Add(loOrder)
                Next
            End If
            ' The revise comes back even when empty, when nothing is selected or no order passed
            ' poTest; the menu handlers check Count before acting.
            Return loRevise
        End Function

        Private Sub PullSelectedOrders()
            Try
                ' Delete in TicketOnKeyDown and the Pull menu item both come here. Both therefore
                ' act on the whole working selection, not on the ticket's order.
                GlobalCore.PullOrders(ParentForm, GetWorkingSelection(), "")
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub mnuPull_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPull.Click
            PullSelectedOrders()
        End Sub

        ''' <summary>Pulls every working order the grid shows.</summary>
        Private Sub tsbPull_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbPull.Click
            Try
                If moOrderbook Is Nothing Then Return
                Dim loRevise As OrderRevise = GlobalCore.Host.AccountData.OrderRevise
                ' Each visible row is traced back to its order through the UniqueID cell. A row
                ' whose order is no longer in the orderbook, or is not working, is skipped.
                For Each loRow As GridRow In pgOrders.Rows.VisibleRows
                    Dim loOrder As Order = moOrderbook(CStr(loRow(OColDataIndex.UniqueID)))
                    If loOrder IsNot Nothing AndAlso loOrder.IsWorking Then loRevise.Add(loOrder)
                Next
                GlobalCore.PullOrders(ParentForm, loRevise, "")
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub mnuRevise_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRevise.Click
            Dim loRevise As OrderRevise = GetWorkingSelection()
            If loRevise.Count > 0 Then GlobalCore.ReviseOrderDialog(loRevise)
        End Sub

        ''' <summary>Revises the selected working orders to market orders.</summary>
        Private Sub mnuReviseToMarket_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuReviseToMarket.Click
            ' True asks ReviseOrder for confirmation. The ticket and the two activation changes
            ' pass False.
            ReviseEach(GetWorkingSelection(), Sub(a) a.ReviseToMarket = True, True)
        End Sub

        ''' <summary>Revises the orders, each changed first (pbConfirm: as the revise's confirmation asks).</summary>
        Private Sub ReviseEach(ByVal poRevise As OrderRevise, ByVal poChange As Action(Of OrderReviseAction), ByVal pbConfirm As Boolean)
            Try
                ' Every action is changed before the single ReviseOrder call, so all the orders go
                ' as one revise. An empty revise is never sent.
                For Each loAction As OrderReviseAction In poRevise
                    poChange(loAction)
                Next
                If poRevise.Count > 0 Then GlobalCore.ReviseOrder(ParentForm, poRevise, Rectangle.Empty, Nothing, Font, False, pbConfirm, TradeConfirm.None)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Asks the exchange for the status of the selected orders (listeners may handle it instead).</summary>
        Private Sub mnuRequestStatus_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRequestStatus.Click
            Try
                Dim loOrders As New List(Of Order)
                If Not TryGetSelectedOrders(loOrders) Then Return
                Dim lbDefault As Boolean = True
                ' The listeners get the orders as a new ArrayList. A handler that sets the flag to
                ' False keeps the default request below from running.
                RaiseEvent RequestStatusOrder(New ArrayList(loOrders), lbDefault)
                If lbDefault Then
                    ' The default path puts every selected order into one revise, working or not,
                    ' and asks for all their statuses in one StatusRequest call.
                    Dim loRevise As OrderRevise = GlobalCore.Host.AccountData.OrderRevise
                    For Each loOrder As Order In loOrders
                        loRevise.Add(loOrder)
                    Next
                    loRevise.StatusRequest()
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>A queued order: held on the server by its Queue activation until it is released.</summary>
        Private Shared Function IsQueued(ByVal poOrder As Order) As Boolean
            ' Both tests are needed. An inactive order with another activation type does not count
            ' as queued, and neither does a Queue activation on an order whose status is not
            ' Inactive.
            Return poOrder.Status = OrderStatus.Inactive AndAlso poOrder.Activation.Type = ActivationType.Queue
        End Function

        ''' <summary>The selected queued orders' activation becomes immediate: they go to the market.</summary>
        Private Sub mnuActivateQueuedOrder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuActivateQueuedOrder.Click
            ' Each action gets a new Activation on its own market. No confirmation is asked.
            ReviseEach(GetSelection(AddressOf IsQueued), Sub(a) a.Activation = New Activation(a.Market, ActivationType.Immediate), False)
        End Sub

        ''' <summary>The selected working orders take a Queue activation: they leave the market, held on the server.</summary>
        Private Sub mnuWorkingToQueued_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuWorkingToQueued.Click
            ' Only working orders qualify. mnuContext_Opening shows this item only to users with
            ' the queue-orders role.
            ReviseEach(GetWorkingSelection(), Sub(a) a.Activation = New Activation(a.Market, ActivationType.Queue), False)
        End Sub

        ''' <summary>
        ''' This is set on first use by QueuedOrderTicket and then kept, so the same ticket form
        ''' serves later uses.
        ''' </summary>
        Private mfrmQueuedOrderTicket As frmQueuedOrderTicket

        ''' <summary>The queued order ticket (made on first use, hidden between uses), reset for this window.</summary>
        Private Function QueuedOrderTicket() As frmQueuedOrderTicket
            ' A ticket that has been disposed since its last use is replaced rather than reused.
            If mfrmQueuedOrderTicket Is Nothing OrElse mfrmQueuedOrderTicket.IsDisposed Then
                mfrmQueuedOrderTicket = New frmQueuedOrderTicket(New WindowStartupParams(T4ClientWindow.Undefined, Nothing))
                ' Adding the form to components ties its disposal to this control's components
                ' container.
                components.Add(mfrmQueuedOrderTicket)
            End If
            ' Reset runs on every use, for a new or a reused form, with the current ParentForm.
            mfrmQueuedOrderTicket.Reset(ParentForm)
            Return mfrmQueuedOrderTicket
        End Function

        Private Sub mnuManageQueuedOrder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuManageQueuedOrder.Click
            Dim loRevise As OrderRevise = GetSelection(AddressOf IsQueued)
            If loRevise.Count > 0 Then QueuedOrderTicket().ReviseOrder(loRevise)
        End Sub

        ''' <summary>The selected queued orders that have fills go to the queued order ticket, to bust.</summary>
        Private Sub mnuBustFilledQueued_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuBustFilledQueued.Click
            ' The filter matches the menu's visibility rule: a queued order with TotalFillVolume 0
            ' never reaches the bust.
            Dim loRevise As OrderRevise = GetSelection(Function(o) IsQueued(o) AndAlso o.TotalFillVolume > 0)
            If loRevise.Count > 0 Then QueuedOrderTicket().BustManualFills(loRevise)
        End Sub

        Private Sub mnuDetails_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuDetails.Click
            Dim loOrder As Order = Nothing
            If TryGetFocusedOrder(loOrder) Then Dialogs.DisplayOrderDetails(GlobalCore, loOrder, ResourceManager.GetResourceString(Me.GetType, "Order Details"))
        End Sub

        Private Sub pgOrders_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles pgOrders.DoubleClick
            ' A double-click on a row opens the same details dialog as the menu item.
            mnuDetails_Click(sender, e)
        End Sub

        Private Sub mnuSwitchAccount_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSwitchAccount.Click
            Dim loOrder As Order = Nothing
            ' The account is assigned only when the order's account is a different object from the
            ' selected one.
            If TryGetFocusedOrder(loOrder) AndAlso loOrder.Account IsNot GlobalCore.Account Then GlobalCore.Account = loOrder.Account
        End Sub

        Private Sub mnuContract_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuContract.Click
            Dim loOrder As Order = Nothing
            ' This and the window commands below use only the focused order's market or account,
            ' never the rest of the selection.
            If TryGetFocusedOrder(loOrder) Then GlobalCore.NewContractWindow(Nothing, loOrder.Market.Contract, loOrder.Market.MarketID, loOrder.Account.AccountID, Nothing, "")
        End Sub

        Private Sub mnuChart_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuChart.Click
            Dim loOrder As Order = Nothing
            If TryGetFocusedOrder(loOrder) Then GlobalCore.NewChartWindow(Nothing, loOrder.Market.Contract, loOrder.Market.MarketID)
        End Sub

        Private Sub mnuShowOrders_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuShowOrders.Click
            Dim loOrder As Order = Nothing
            ' The new order book opens on the order's account with this grid's current view.
            If TryGetFocusedOrder(loOrder) Then GlobalCore.NewOrderbookWindow(Nothing, loOrder.Account.AccountID, meOrderViewType)
        End Sub

        Private Sub mnuShowFills_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuShowFills.Click
            Dim loOrder As Order = Nothing
            If TryGetFocusedOrder(loOrder) Then GlobalCore.NewFillbookWindow(Nothing, loOrder.Account.AccountID)
        End Sub

        Private Sub mnuAccountReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAccountReport.Click
            Dim loOrder As Order = Nothing
            If TryGetFocusedOrder(loOrder) Then GlobalCore.NewAccountReport(Nothing, loOrder.Account)
        End Sub

        Private Sub mnuAccountContract_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAccountContract.Click
            Dim loOrder As Order = Nothing
            If TryGetFocusedOrder(loOrder) Then GlobalCore.NewAccountContractWindow(Nothing, loOrder.Market.Contract, loOrder.Account)
        End Sub

        Private Sub mnuAcctActivity_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAcctActivity.Click
            Dim loOrder As Order = Nothing
            If TryGetFocusedOrder(loOrder) Then GlobalCore.NewAccountActivityWindow(Nothing, loOrder.Account, AccountActivity.AccountActivityGrid.ActivityViewType.Orders)
        End Sub

        ''' <summary>
        ''' Order commands show only on an order row; revise, pull and (with the queue-orders role)
        ''' working to queued only for working orders; activate, manage and (with fills) bust only for queued ones.
        ''' </summary>
        Private Sub mnuContext_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles mnuContext.Opening
            Try
                Dim loOrder As Order = Nothing
                Dim lbOrder As Boolean = TryGetFocusedOrder(loOrder)
                ' The menu follows the focused row only, although Revise and Pull act on the whole
                ' working selection. A mixed selection therefore shows what the focused order
                ' allows.
                Dim lbWorking As Boolean = lbOrder AndAlso loOrder.IsWorking
                For Each loItem As ToolStripItem In New ToolStripItem() {mnuDetails, mnuRequestStatus, mnuSwitchAccount, mnuShowOrders, mnuShowFills, mnuAcctActivity,
                                                                          mnuAccountReport, mnuAccountContract, mnuContract, mnuChart, mnuQuoteBoardFromOrders, mnuQuoteBoardFromAccount}
                    ' These items are disabled rather than hidden without an order. Details and
                    ' Contract are also hidden, below.
                    loItem.Enabled = lbOrder
                Next
                mnuDetails.Visible = lbOrder
                mnuContract.Visible = lbOrder
                mnuRevise.Visible = lbWorking
                mnuReviseToMarket.Visible = lbWorking
                mnuPull.Visible = lbWorking
                Dim lbQueued As Boolean = lbOrder AndAlso IsQueued(loOrder)
                mnuActivateQueuedOrder.Visible = lbQueued
                mnuManageQueuedOrder.Visible = lbQueued
                mnuWorkingToQueued.Visible = lbWorking AndAlso GlobalCore.Host.UserData.InRoleQueueOrders
                ' Bust shows only for a queued order with fills, which matches
                ' mnuBustFilledQueued_Click's filter.
                mnuBustFilledQueued.Visible = lbQueued AndAlso loOrder.TotalFillVolume > 0
                GlobalCore.SetupChartMenuitem(mnuChart)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

#Region "Toolbar"

        Private Sub tsbProperties_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbProperties.Click
            Dim loForm As frmCore = TryCast(ParentForm, frmCore)
            ' Only a frmCore parent can show the properties.
            If loForm Is Nothing Then Return
            ' The callback repaints the grid after a change. The popup is placed at the button's
            ' location on screen and given the button's size.
            loForm.DisplayProperties(Sub(a) pgOrders.Invalidate(), tsTools.PointToScreen(tsbProperties.Bounds.Location), tsbProperties.Bounds.Size, pgOrders, moDisplayConfig, moColumnConfig)
        End Sub

        ''' <summary>Newest orders first.</summary>
        Private Sub tsbQuickSort_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbQuickSort.Click
            ' This is the same newest-first sort that SetView gives a layout with no sort.
            pgOrders.SortColumn(pgOrders.Columns(OColDataIndex.Time.ToString), T4Grid.SortDirection.Descending, False)
        End Sub

        ''' <summary>Locking freezes the sort, the column widths and the column order.</summary>
        Private Sub tscbLock_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles tscbLock.CheckedChanged
            ' Unchecking the lock restores all four settings.
            pgOrders.AllowUserSorting = Not tscbLock.Checked
            pgOrders.ColumnSizingEnabled = Not tscbLock.Checked
            pgOrders.ColumnDragEnabled = Not tscbLock.Checked
            ' Quick sort would change the sort, so it is disabled while locked.
            tsbQuickSort.Enabled = Not tscbLock.Checked
        End Sub

        Private Sub ddcbFirms_CheckedChanged(ByVal poDropDownItem As DropDownItem) Handles ddcbFirms.CheckedChanged
            ' The firm filtering itself is done in pgOrders_CustomFilterRow, which reads
            ' ddcbFirms.Checked and the picked item's Name.
            pgOrders.SetRowFilter(Nothing)
        End Sub

        Private Sub ddcbChk_CheckedChanged(ByVal poDropDownItem As DropDownItem) Handles ddcbChk.CheckedChanged
            ' The check filtering is done in pgOrders_CustomFilterRow through MatchesChkFilter and
            ' the picked item's Name.
            pgOrders.SetRowFilter(Nothing)
        End Sub

#End Region

    End Class
End Namespace
