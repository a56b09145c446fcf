' Handles the fill grid's context menu, its view tabs and its row filter. Each menu handler
' resolves the focused row through TryGetFocusedAccount, TryGetFocusedOrder or
' TryGetFocusedPosition. It then passes the account, order, position or contract to a GlobalCore
' factory that opens another window, and it traces and swallows its own exceptions.
' mnuContext_Opening first hides all of those items, then shows them again depending on whether
' the focused row resolves to an order or to a position. CreateTabs fills ddTabs with one item per
' FillViewType, and TabChanged casts the chosen item's Tag back into meFillViewType before calling
' SetView. IsRowFiltered answers the grid's CustomFilterRow event from firm, exchange and
' checkmark settings kept in class fields.
Imports System.ComponentModel
Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Charting
Imports DALLEDEX.T4Screen2.QuoteBoard

Namespace FillBook

    Partial Public Class FillBookGrid
        Inherits ctlCoreBase
        Implements APIPlus.ISettings

#Region " GRID EVENTS "

        ''' <summary>
        ''' User clicks "Show Fills" from account selected in the grid.
        ''' The isolated FillbookForm window should be opened.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub mnuShowFills_Click(ByVal sender As Object, e As EventArgs) Handles mnuShowFills.Click
            Try
                Dim loAccount As Account = Nothing
                ' When no account resolves from the focused row, nothing opens. Otherwise the
                ' fills window is scoped by the account ID only.
                If TryGetFocusedAccount(loAccount) Then
                    GlobalCore.NewFillbookWindow(Nothing, loAccount.AccountID)
                End If
            Catch Exp As Exception
                TraceException(TraceLevel.Error, Exp, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Create a new quote board with all positions in selected account if user clicks on an account context menu item
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub mnuQuoteBoardFromAccount_Click(ByVal sender As Object, e As EventArgs) Handles mnuQuoteBoardFromAccount.Click
            Try
                Dim lstMarkets As List(Of APIPlus.Market)
                Try
                    Dim loAccount As Account = Nothing

                    If TryGetFocusedAccount(loAccount) Then
                        ' Create a quote board from the positions in the selected account
                        lstMarkets = New List(Of APIPlus.Market)
                        ' Only positions whose HasData is True add their market. An account with
                        ' three positions, one of them without data, yields a two-market board.
                        For Each position As APIPlus.Position In loAccount.Positions
                            If position.HasData Then
                                lstMarkets.Add(position.Market)
                            End If
                        Next

                        ' An account with no positions, or whose positions all lack data, opens no
                        ' window at all rather than an empty board.
                        If lstMarkets.Count > 0 Then
                            ' The board is tied to this account by its ID, and Nothing is passed
                            ' with the XmlNode type for the last argument.
                            GlobalCore.NewQuoteBoardWindow(lstMarkets, loAccount.AccountID, CType(Nothing, XmlNode))
                        End If
                    End If
                Catch Exp As Exception
                    TraceException(TraceLevel.Error, Exp, "", "")
                End Try
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' User clicks "Copy Selected Rows to Clipboard"
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub mnuCopyPositionToolStripMenuItem_Click(ByVal sender As Object, e As EventArgs) Handles mnuCopySelected.Click
            Try
                Dim strTab As String = ""
                ' With no tab checked, an empty string is passed as the tab label for the copied
                ' rows.
                If ddTabs.DropDownItem IsNot Nothing Then
                    strTab = ddTabs.DropDownItem.TextUnChecked
                End If
                ' Copies pgFills' selected rows, passing the parent form, the localized "Fills"
                ' string and the tab label built above.
                modGlobal.GridSelectedRowsToClipboard(pgFills, Me.ParentForm, GetResourceString(Me.GetType(), "Fills"), strTab)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' User clicks "Show Account Activity For" in context menu
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub mnuAcctActivity_Click(ByVal sender As Object, e As EventArgs) Handles mnuAcctActivity.Click
            Try
                Dim loAccount As Account = Nothing
                If TryGetFocusedAccount(loAccount) Then
                    ' The activity window is opened on the All view type rather than a narrower
                    ' ActivityViewType.
                    GlobalCore.NewAccountActivityWindow(Nothing, loAccount, T4Screen2.AccountActivity.AccountActivityGrid.ActivityViewType.All)
                End If
            Catch Exp As Exception
                TraceException(TraceLevel.Error, Exp, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' User clicks "Show Account Report For"
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub mnuAccountReport_Click(ByVal sender As Object, e As EventArgs) Handles mnuAccountReport.Click
            Try
                Dim loAccount As Account = Nothing
                If TryGetFocusedAccount(loAccount) Then
                    ' Unlike the fills window, which takes only an ID, the report factory receives
                    ' the whole Account object.
                    GlobalCore.NewAccountReport(Nothing, loAccount)
                End If
            Catch Exp As Exception
                TraceException(TraceLevel.Error, Exp, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' User clicks "Show Account Contract"
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub mnuAccountContract_Click(ByVal sender As Object, e As EventArgs) Handles mnuAccountContract.Click
            Try
                Dim loPosition As Position = Nothing
                ' Both the contract and the account come from the focused position. When
                ' TryGetFocusedPosition fails, nothing opens.
                If TryGetFocusedPosition(loPosition) Then
                    GlobalCore.NewAccountContractWindow(Nothing, loPosition.Market.Contract, loPosition.Account)
                End If
            Catch Exp As Exception
                TraceException(TraceLevel.Error, Exp, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' User clicks "Details"
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub mnuDetails_Click(ByVal sender As Object, e As EventArgs) Handles mnuDetails.Click
            Try
                Dim lstOrders As ArrayList
                ' Does nothing when no rows are selected. Otherwise the orders are gathered first
                ' and shown afterwards, under the host read lock.
                If pgFills.SelectedRows.Length > 0 Then
                    lstOrders = New ArrayList()

                    ' The lookups sit in their own Try, so an exception partway through still lets
                    ' the orders collected so far be displayed.
                    Try

                        For Each GridRow As GridRow In pgFills.SelectedRows
                            ' Column 15 holds the key looked up in Orderbook, and rows whose key
                            ' no longer resolves are skipped. Selecting five rows, two of them
                            ' stale, shows three dialogs. Two fill rows of one order add that
                            ' order twice, since the ArrayList does not remove duplicates.
                            Dim orderTmp As Order = Orderbook(CStr(GridRow(15)))
                            If orderTmp IsNot Nothing Then
                                lstOrders.Add(orderTmp)
                            End If
                        Next

                    Catch Exp As Exception
                        TraceException(TraceLevel.Error, Exp, "", "")
                    End Try

                    Dim blnReadLock As Boolean = True

                    If blnReadLock Then

                        ' The read lock is taken once and held across every DisplayOrderDetails
                        ' call. The Finally releases it with the same caller tag even when a
                        ' dialog throws.
                        GlobalCore.Host.EnterReadLock("FillBookGrid::mnuDetails_Click", -1)
                        Try
                            For Each loOrder As Order In lstOrders
                                Dialogs.DisplayOrderDetails(GlobalCore, loOrder, "")
                            Next
                        Finally
                            GlobalCore.Host.ExitLock("FillBookGrid::mnuDetails_Click")
                        End Try

                    End If

                End If
            Catch Exp As Exception
                TraceException(TraceLevel.Error, Exp, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' User right-clicks on blotter and the context menu opens
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub mnuContext_Opening(ByVal sender As Object, ByVal e As CancelEventArgs) Handles mnuContext.Opening
            Try

                ' Every context-dependent item starts hidden, so anything not turned back on below
                ' for an order or a position row stays off.
                mnuDetails.Available = False
                mnuSwitchAccount.Available = False
                mnuShowOrders.Available = False
                mnuShowFills.Available = False
                mnuAcctActivity.Available = False
                mnuAccountReport.Available = False
                mnuAccountContract.Available = False
                mnuContract.Available = False
                mnuChart.Available = False
                mnuQuoteBoardFromFills.Available = False
                mnuQuoteBoardFromAccount.Available = False
                mnuCopySelected.Available = False

                ' Checkbox columns are looked up by name and may be absent. Each
                ' check-all/uncheck-all pair is shown only when its column exists and is visible,
                ' and any such column turns on mnuSeparator5.
                Dim oCol1 As GridColumn = pgFills.Columns("Chk1")
                Dim oCol2 As GridColumn = pgFills.Columns("Chk2")
                Dim oCol3 As GridColumn = pgFills.Columns("TradeChk1")
                Dim oCol4 As GridColumn = pgFills.Columns("TradeChk2")

                If oCol1 IsNot Nothing AndAlso oCol1.Visible Then
                    mnuCheck1All.Available = True
                    mnuUncheck1All.Available = True
                    mnuSeparator5.Available = True
                Else
                    mnuCheck1All.Available = False
                    mnuUncheck1All.Available = False
                End If

                If oCol2 IsNot Nothing AndAlso oCol2.Visible Then
                    mnuCheck2All.Available = True
                    mnuUncheck2All.Available = True
                    mnuSeparator5.Available = True
                Else
                    mnuCheck2All.Available = False
                    mnuUncheck2All.Available = False
                End If

                If oCol3 IsNot Nothing AndAlso oCol3.Visible Then
                    mnuTradesCheck1ALL.Available = True
                    mnuTradesUncheck1All.Available = True
                    mnuSeparator5.Available = True
                Else
                    mnuTradesCheck1ALL.Available = False
                    mnuTradesUncheck1All.Available = False
                End If

                If oCol4 IsNot Nothing AndAlso oCol4.Visible Then
                    mnuTradesCheck2All.Available = True
                    mnuTradesUncheck2All.Available = True
                    mnuSeparator5.Available = True
                Else
                    mnuTradesCheck2All.Available = False
                    mnuTradesUncheck2All.Available = False
                End If

                Dim loOrder As APIPlus.Order = Nothing
                Dim loPosition As APIPlus.Position = Nothing

                ' An order row takes priority. The position branch is tried only when no focused
                ' order resolves.
                If TryGetFocusedOrder(loOrder) Then

                    ' Accounts are compared by reference to the current account. When they match,
                    ' the item stays visible but disabled and reads as the current account rather
                    ' than a switch target.
                    If loOrder.Account Is GlobalCore.Account Then
                        mnuSwitchAccount.Enabled = False
                        mnuSwitchAccount.Text = String.Format("{0} [{1} - {2}]", GetResourceString(Me.GetType(), "Account Currently"), loOrder.Account.Display.Number(True), loOrder.Account.Display.Name(False))
                    Else
                        mnuSwitchAccount.Enabled = True
                        mnuSwitchAccount.Text = String.Format("{0} [{1} - {2}]", GetResourceString(Me.GetType(), "Switch Account To"), loOrder.Account.Display.Number(True), loOrder.Account.Display.Name(False))
                    End If

                    mnuShowOrders.Text = String.Format("{0} [{1}]", GetResourceString(Me.GetType(), "Show Orders For"), loOrder.Account.Display.Number(True))
                    mnuShowFills.Text = String.Format("{0} [{1}]", GetResourceString(Me.GetType(), "Show Fills For"), loOrder.Account.Display.Number(True))
                    mnuAccountReport.Text = String.Format("{0} [{1}]", GetResourceString(Me.GetType(), "Show Account Reports For"), loOrder.Account.Display.Number(True))
                    mnuAcctActivity.Text = String.Format("{0} [{1}]", GetResourceString(Me.GetType(), "Show Account Activity For"), loOrder.Account.Display.Number(True))
                    mnuQuoteBoardFromAccount.Text = String.Format("{0} [{1}]", GetResourceString(Me.GetType(), "Show Quote Board For Account"), loOrder.Account.Display.Number(True))
                    mnuQuoteBoardFromFills.Text = GetResourceString(Me.GetType(), "Show Quote Board From Fills")
                    mnuCopySelected.Text = GetResourceString(Me.GetType(), "Copy Selected Rows to Clipboard")
                    ' The report item's text comes from the report settings rather than a resource
                    ' string. Its availability is not changed by this handler.
                    mnuCreateReport.Text = GlobalCore.Settings.ReportSettings.ReportViewerDisplay

                    mnuAccountContract.Text = String.Format("{0} [{1} - {2}]", GetResourceString(Me.GetType(), "Show Account Contract for"), loOrder.Account.Display.Number(True), loOrder.Market.Contract.Display.Description(True))
                    Dim strText As String = GetResourceString(Me.GetType(), "Trade Contract for")
                    mnuContract.Text = String.Format("{0} [{1}]", strText, loOrder.Account.Display.Number(True))

                    mnuDetails.Available = True
                    mnuSeperator4.Available = True

                    mnuShowOrders.Available = True
                    mnuShowFills.Available = True
                    mnuAcctActivity.Available = True
                    mnuAccountReport.Available = True
                    mnuAccountContract.Available = True
                    mnuSwitchAccount.Available = True
                    mnuContract.Available = True

                    ' Charting is offered only when the user's role includes basic charting. Every
                    ' other item in this branch is shown unconditionally.
                    mnuChart.Available = GlobalCore.Host.UserData.InRoleBasicCharting
                    mnuQuoteBoardFromAccount.Available = True
                    mnuQuoteBoardFromFills.Available = True

                    ' Separators are derived from the items around them. Here mnuDetails is on, so
                    ' mnuSeparator1 follows the switch item.
                    mnuSeparator1.Available = mnuDetails.Available AndAlso mnuSwitchAccount.Available
                    mnuSeparator2.Available = mnuShowOrders.Available OrElse mnuShowFills.Available
                    mnuSeparator3.Available = True
                    mnuSeperator4.Available = True

                    mnuCopySelected.Available = True
                ElseIf TryGetFocusedPosition(loPosition) Then

                    ' Position rows get the same account items, and mnuShowOrders also names the
                    ' market. Details and the quote board from fills keep the hidden state set at
                    ' the start.
                    If loPosition.Account Is GlobalCore.Account Then
                        mnuSwitchAccount.Enabled = False
                        mnuSwitchAccount.Text = String.Format("{0} [{1} - {2}]", GetResourceString(Me.GetType(), "Account Currently"), loPosition.Account.Display.Number(True), loPosition.Account.Display.Name(False))
                    Else
                        mnuSwitchAccount.Enabled = True
                        mnuSwitchAccount.Text = String.Format("{0} [{1} - {2}]", GetResourceString(Me.GetType(), "Switch Account To"), loPosition.Account.Display.Number(True), loPosition.Account.Display.Name(False))
                    End If

                    mnuShowOrders.Text = String.Format("{0} [{1} - {2}]", GetResourceString(Me.GetType(), "Show Orders For"), loPosition.Account.Display.Number(True), loPosition.Market.Display.Description(True))
                    mnuShowFills.Text = String.Format("{0} [{1}]", GetResourceString(Me.GetType(), "Show Fills For"), loPosition.Account.Display.Number(True))
                    mnuAccountReport.Text = String.Format("{0} [{1}]", GetResourceString(Me.GetType(), "Show Account Reports For"), loPosition.Account.Display.Number(True))
                    mnuAcctActivity.Text = String.Format("{0} [{1}]", GetResourceString(Me.GetType(), "Show Account Activity For"), loPosition.Account.Display.Number(True))
                    mnuQuoteBoardFromAccount.Text = String.Format("{0} [{1}]", GetResourceString(Me.GetType(), "Show Quote Board For Account"), loPosition.Account.Display.Number(True))
                    mnuCopySelected.Text = GetResourceString(Me.GetType(), "Copy Selected Rows to Clipboard")
                    mnuCreateReport.Text = GlobalCore.Settings.ReportSettings.ReportViewerDisplay

                    mnuAccountContract.Text = String.Format("{0} [{1} - {2}]", GetResourceString(Me.GetType(), "Show Account Contract for"), loPosition.Account.Display.Number(True), loPosition.Market.Contract.Display.Description(True))
                    Dim strText As String = GetResourceString(Me.GetType(), "Trade Contract for")
                    mnuContract.Text = String.Format("{0} [{1}]", strText, loPosition.Account.Display.Number(True))

                    mnuSeperator4.Available = True

                    mnuShowOrders.Available = True
                    mnuShowFills.Available = True
                    mnuAcctActivity.Available = True
                    mnuAccountReport.Available = True
                    mnuAccountContract.Available = True

                    mnuSwitchAccount.Available = True
                    mnuContract.Available = True
                    mnuChart.Available = GlobalCore.Host.UserData.InRoleBasicCharting
                    mnuQuoteBoardFromAccount.Available = True

                    ' mnuDetails is still hidden in this branch, so mnuSeparator1 always ends up
                    ' hidden for position rows.
                    mnuSeparator1.Available = mnuDetails.Available AndAlso mnuSwitchAccount.Available
                    mnuSeparator2.Available = mnuShowOrders.Available OrElse mnuShowFills.Available
                    mnuSeparator3.Available = True
                    mnuSeperator4.Available = True

                    mnuCopySelected.Available = True
                Else
                    ' When the focus is on neither an order nor a position, cancelling the event
                    ' keeps the menu from opening at all.
                    e.Cancel = True
                End If

            Catch Exp As Exception
                TraceException(TraceLevel.Error, Exp, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' User clicks "Switch Account To"
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub mnuSwitchAccount_Click(ByVal sender As Object, e As EventArgs) Handles mnuSwitchAccount.Click
            Try
                Dim loOrder As Order = Nothing
                Dim loPosition As Position = Nothing

                ' Acts when the focused row resolves to an order, or else to a position. The reference check means
                ' the current account is never reassigned to itself.
                If TryGetFocusedOrder(loOrder) Then
                    If loOrder.Account IsNot GlobalCore.Account Then GlobalCore.Account = loOrder.Account
                ElseIf TryGetFocusedPosition(loPosition) AndAlso loPosition.Account IsNot GlobalCore.Account Then
                    GlobalCore.Account = loPosition.Account
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' User clicks on "Trade Contract for" in the context menu
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub mnuContract_Click(ByVal sender As Object, e As EventArgs) Handles mnuContract.Click
            Try
                Dim Position As Position = Nothing

                If TryGetFocusedPosition(Position) Then
                    ' The contract comes from the focused position's market. A market without a
                    ' contract opens nothing, and otherwise the window also receives that row's
                    ' market and account IDs.
                    Dim loContract As Contract = Position.Market.Contract

                    If loContract IsNot Nothing Then
                        GlobalCore.NewContractWindow(Nothing, loContract,
                                        Position.Market.MarketID, Position.Account.AccountID, Nothing, "")
                    End If

                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Builds four view tabs: two group fills by order and two by position, each in a
        ''' fills-only and a fills-with-leg-fills form. Each FillViewType value serves as the item
        ''' key, through its name, and as its Tag, which TabChanged casts back. Tabs of the same
        ''' grouping share the second string argument.
        ''' </summary>
        Private Sub CreateTabs()
            Try
                Dim oTabList As New List(Of DropDownItem)
                oTabList.Add(New DropDownItem(FillViewType.FillsByPriceGrpByOrder.ToString,
                                              "FilledByOrderByPrice",
                                              GetResourceString(Me.GetType(), "Orders"), Nothing, Nothing, Nothing, 60, Nothing,
                                              FillViewType.FillsByPriceGrpByOrder, PngResource.None, ContentAlignment.MiddleCenter, ImageLayout.Zoom))
                oTabList.Add(New DropDownItem(FillViewType.FillsAndLegFillsByPriceGrpByOrder.ToString,
                                              "FilledByOrderByPrice",
                                              GetResourceString(Me.GetType(), "Orders and Legs"), Nothing, Nothing, Nothing, 60, Nothing,
                                              FillViewType.FillsAndLegFillsByPriceGrpByOrder, PngResource.None, ContentAlignment.MiddleCenter, ImageLayout.Zoom))
                oTabList.Add(New DropDownItem(FillViewType.FillsByPriceGrpByPosition.ToString,
                                              "FilledByPositionByPrice",
                                              GetResourceString(Me.GetType(), "Positions"), Nothing, Nothing, Nothing, 80, Nothing,
                                              FillViewType.FillsByPriceGrpByPosition, PngResource.None, ContentAlignment.MiddleCenter, ImageLayout.Zoom))
                oTabList.Add(New DropDownItem(FillViewType.FillsAndLegFillsByPriceGrpByPosition.ToString,
                                              "FilledByPositionByPrice",
                                              GetResourceString(Me.GetType(), "Positions and Legs"), Nothing, Nothing, Nothing, 80, Nothing,
                                              FillViewType.FillsAndLegFillsByPriceGrpByPosition, PngResource.None, ContentAlignment.MiddleCenter, ImageLayout.Zoom))

                ddTabs.SetTabs(oTabList)
            Catch ex As Exception
                ' A failure while building the tabs is traced, and SetTabs is then skipped, so
                ' ddTabs keeps whatever tabs it already had.
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

        End Sub

#End Region

#Region " DROP DOWN AREA "

        ''' <summary>
        ''' User selects new tab on the drop down
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="poDropDownButton"></param>
        ''' <remarks></remarks>
        Private Sub ddTabs_CheckedChanged(sender As Object, poDropDownButton As DropDownItem) Handles ddTabs.CheckedChanged
            ' Every change of the checked tab is routed to TabChanged.
            TabChanged(poDropDownButton)
        End Sub

        ''' <summary>
        ''' User clicks on top of grid
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub ddTabs_MouseUp(sender As Object, e As MouseEventArgs) Handles ddTabs.MouseUp
            ' Clicking the tab strip clears the grid selection. The Details and copy items then
            ' act on no rows until rows are selected again.
            pgFills.ClearSelection()
        End Sub

        ''' <summary>
        ''' Height of tabs changed
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub ddTabs_SizeChanged(sender As Object, e As EventArgs) Handles ddTabs.SizeChanged
            ' Keeps the header panel as tall as the tab control. Comparing first avoids
            ' reassigning a height that already matches.
            If pnlHeader.Height <> ddTabs.Height Then
                pnlHeader.Height = ddTabs.Height
            End If
        End Sub

        ''' <summary>
        ''' User selects new tab on the drop down
        ''' </summary>
        ''' <param name="poDropDownItem"></param>
        ''' <remarks></remarks>
        Private Sub TabChanged(ByVal poDropDownItem As DropDownItem)
            Try
                ' The Tag must be a FillViewType, as CreateTabs sets it. Any other Tag makes the
                ' cast throw, which is traced and leaves both meFillViewType and the view
                ' unchanged.
                meFillViewType = CType(poDropDownItem.Tag, FillViewType)
                ' meFillViewType is assigned before SetView is called.
                Me.SetView()
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Must specify whether row is filtered or not
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub pgFillsCustomFilterRow(sender As Object, e As CustomFilterEventArgs) Handles pgFills.CustomFilterRow
            ' The grid asks once per row, and the result of IsRowFiltered is copied into
            ' e.Filtered.
            e.Filtered = IsRowFiltered(e.Row)
        End Sub

        ''' <summary>
        ''' Runs four tests in order: firm, exchange, order checkmarks, trade checkmarks. Once one
        ''' test marks the row, the rest are skipped. A test runs only when its flag is set and its
        ''' drop-down is visible, so a hidden drop-down switches its filter off even with the flag
        ''' set. On any exception the error is traced and the function ends without a Return,
        ''' yielding False.
        ''' </summary>
        Private Function IsRowFiltered(poRow As GridRow) As Boolean
            Try
                Dim blnFiltered As Boolean = False

                ' Firm
                If mblnFilterFirm AndAlso
                    blnFiltered = False AndAlso
                    ddcbFirms.Visible Then

                    ' Column 7 holds the firm text. String.CompareTo compares by the current
                    ' culture, so any nonzero result marks the row, including a difference in case
                    ' only. A Nothing cell throws from ToString and ends in the traced False
                    ' result.
                    Dim T As String = poRow(7).ToString()

                    If T.CompareTo(mstrFirm) <> 0 Then
                        blnFiltered = True
                    End If
                End If

                ' Exchange
                If mblnFilterExchange AndAlso
                    blnFiltered = False AndAlso
                    ddcbExchanges.Visible Then

                    ' Column 6 holds the exchange ID and is tested against mstrExchangeID in the
                    ' same way.
                    Dim T As String = poRow(6).ToString()

                    If T.CompareTo(mstrExchangeID) <> 0 Then
                        blnFiltered = True
                    End If
                End If

                'Order Checkmark
                If mblnOrderFilterChecked And blnFiltered = False AndAlso ddcbChk.Visible Then

                    'Get the TradeAggregate Object for this Row
                    Dim loFill As TradeAggregate = TryCast(poRow(20), TradeAggregate)

                    ' Column 20 carries the row's TradeAggregate. TryCast gives Nothing for any
                    ' other content, and such a row skips the checkmark test.
                    If loFill IsNot Nothing Then
                        ' C1, C2 and B mark rows where box 1, box 2 or either box is Unchecked.
                        ' UC1, UC2 and UB mark rows where box 1, box 2 or either box is not
                        ' Unchecked, so Indeterminate counts as checked. For example, with
                        ' OrderChecked1 Checked and OrderChecked2 Unchecked, both B and UB mark
                        ' the row. An unknown mode marks nothing.
                        Select Case mstrOrderChecked
                            Case "C1"
                                If loFill.OrderChecked1 = CheckState.Unchecked Then
                                    blnFiltered = True
                                End If
                            Case "C2"
                                If loFill.OrderChecked2 = CheckState.Unchecked Then
                                    blnFiltered = True
                                End If
                            Case "B"
                                If loFill.OrderChecked1 = CheckState.Unchecked OrElse loFill.OrderChecked2 = CheckState.Unchecked Then
                                    blnFiltered = True
                                End If
                            Case "UC1"
                                If loFill.OrderChecked1 <> CheckState.Unchecked Then blnFiltered = True
                            Case "UC2"
                                If loFill.OrderChecked2 <> CheckState.Unchecked Then blnFiltered = True
                            Case "UB"
                                If loFill.OrderChecked1 <> CheckState.Unchecked OrElse
                                    loFill.OrderChecked2 <> CheckState.Unchecked Then blnFiltered = True
                        End Select
                    End If
                End If

                'Trade Checkmark
                If mblnTradeFilterChecked And blnFiltered = False AndAlso ddcbTradeChk.Visible Then

                    'Get the TradeAggregate Object for this Row
                    Dim loFill As TradeAggregate = TryCast(poRow(20), TradeAggregate)

                    ' As with the order checkmarks, a row whose column 20 is not a TradeAggregate
                    ' is left unmarked.
                    If loFill IsNot Nothing Then
                        ' The same six modes, read from mstrTradeChecked, are applied to
                        ' TradeChecked1 and TradeChecked2.
                        Select Case mstrTradeChecked
                            Case "C1"
                                If loFill.TradeChecked1 = CheckState.Unchecked Then
                                    blnFiltered = True
                                End If
                            Case "C2"
                                If loFill.TradeChecked2 = CheckState.Unchecked Then
                                    blnFiltered = True
                                End If
                            Case "B"
                                If loFill.TradeChecked1 = CheckState.Unchecked OrElse loFill.TradeChecked2 = CheckState.Unchecked Then
                                    blnFiltered = True
                                End If
                            Case "UC1"
                                If loFill.TradeChecked1 <> CheckState.Unchecked Then blnFiltered = True
                            Case "UC2"
                                If loFill.TradeChecked2 <> CheckState.Unchecked Then blnFiltered = True
                            Case "UB"
                                If loFill.TradeChecked1 <> CheckState.Unchecked OrElse
                                    loFill.TradeChecked2 <> CheckState.Unchecked Then blnFiltered = True
                        End Select
                    End If
                End If

                ' False means no active test marked the row.
                Return blnFiltered
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Function


    End Class

End Namespace
