Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid

Namespace QuoteBoard
    ''' <summary>
    ''' The quote board's keyboard ticket (a click on a bid or offer fills it in: a price click
    ''' joins that side, a volume click hits it), the remaining context-menu commands (add next,
    ''' remove, remove duplicates, solver, RFQ, groups) and the DDE/RTD links of the board.
    ''' </summary>
    Partial Public Class QuoteBoardGrid

#Region "Ticket"

        ''' <summary>The row pressed on: a click counts only when the button comes up on the same row.</summary>
        Private Sub pgMarkets_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pgMarkets.MouseDown
            ' The pressed row is kept for MouseUp to compare against; a press that hits nothing
            ' leaves the field as it was, and MouseUp clears it after every release.
            Dim loHit As HitInfo = pgMarkets.ComputeHitInfo(e.X, e.Y)
            If loHit IsNot Nothing Then moMouseDownRow = loHit.Row
        End Sub

        ''' <summary>
        ''' A left click on a bid or offer cell opens an order on it (ticket or order dialog); a right
        ''' click on a row or a group header opens the row menu there.
        ''' </summary>
        Private Sub pgMarkets_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pgMarkets.MouseUp
            Try
                Dim loHit As HitInfo = pgMarkets.ComputeHitInfo(e.X, e.Y)
                ' The pressed row is copied and cleared first, so each press is matched by one
                ' release only; a drag that ends on another row, or off any row, does nothing.
                Dim loDownRow As GridRow = moMouseDownRow
                moMouseDownRow = Nothing
                If loHit Is Nothing OrElse loHit.Row Is Nothing OrElse Not loHit.Row.Equals(loDownRow) Then Return
                ' A right click shows the menu at the pointer and then falls through to the next
                ' test, which returns because the button is not Left.
                If e.Button = MouseButtons.Right Then mnuContext.Show(pgMarkets, e.Location)
                ' Only left clicks on a real column count; group headers and space outside the
                ' columns are ignored.
                If e.Button <> MouseButtons.Left OrElse loHit.Column Is Nothing OrElse loHit.InGroupHeader Then Return
                ' The MarketGridRow lives in the hidden Row cell; grid rows without one, or whose
                ' market is not loaded, are ignored.
                Dim loRow As MarketGridRow = TryCast(loHit.Row(MColDataIndex.Row), MarketGridRow)
                If loRow Is Nothing OrElse loRow.Market Is Nothing Then Return
                Dim loDepth As MarketDepth = loRow.Market.GetDepth
                ' A price click joins that side and a volume click trades against it. With a bid
                ' of 100.25 and an offer of 100.50, a click on the bid volume sells at 100.25 and
                ' a click on the offer volume buys at 100.50. Other columns do nothing.
                Select Case loHit.Column.DataIndex
                    Case MColDataIndex.BestBidPrice : OpenTicket(loRow, BuySell.Buy, loDepth.DisplayBestBid.Price)
                    Case MColDataIndex.BestBidVolume : OpenTicket(loRow, BuySell.Sell, loDepth.DisplayBestBid.Price)
                    Case MColDataIndex.BestOfferPrice : OpenTicket(loRow, BuySell.Sell, loDepth.DisplayBestOffer.Price)
                    Case MColDataIndex.BestOfferVolume : OpenTicket(loRow, BuySell.Buy, loDepth.DisplayBestOffer.Price)
                End Select
            Catch ex As Exception
                ' Errors are traced and not raised out of the mouse handler; the same pattern is
                ' used by the other handlers here.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' A limit order at poPrice for the row's volume (1 when it has none): into the keyboard
        ''' ticket when that is shown, else into the order dialog.
        ''' </summary>
        Private Sub OpenTicket(ByVal poRow As MarketGridRow, ByVal peBuySell As BuySell, ByVal poPrice As Price?)
            ' A row volume of 0 or less gives 1; a row volume of 5 gives 5.
            Dim liVolume As Integer = If(poRow.Volume > 0, poRow.Volume, 1)
            ' This runs before the order is built, so the account combo already shows the
            ' alternate account when GetTicketAccount reads it on the next lines.
            ShowAlternateAccountInTicket()
            ' A new OrderSubmit replaces any order the ticket still held, so a second click on the
            ' board discards the unsent one.
            moOrderTicketSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.T4Screen, OrderSourceMethod.MouseClick)
            ' The order starts as a limit day or GTC order, as the GTC box reads now;
            ' bcbGTC_CheckedChanged and SubmitTicket keep the time type in step with later
            ' changes.
            moOrderTicketSubmit.Add(GetTicketAccount(), poRow.Market, peBuySell, PriceType.Limit, If(bcbGTC.Checked, TimeType.GoodTillCancel, TimeType.Day),
                                    liVolume, poPrice, Nothing, OpenClose.Undefined, "", Nothing, Nothing, GlobalCore.IsPrimaryUser)
            ' With the ticket panel hidden, the field is cleared before the dialog takes the
            ' order. The ticket then holds nothing, so Submit and Ticket find no order and return.
            If Not pnlTicket.Visible Then
                Dim loSubmit As OrderSubmit = moOrderTicketSubmit
                moOrderTicketSubmit = Nothing
                GlobalCore.NewOrderDialog(loSubmit, False)
                Return
            End If
            numPrice.Market = poRow.Market
            numPrice.ValueAsPrice = poPrice
            numVol.Value = liVolume
            ' Each ampersand is doubled so the label shows it as text and not as a mnemonic
            ' marker.
            lblMarket.Text = poRow.Market.Display.Description(True).Replace("&", "&&")
            ' The panel is enabled and coloured by side. Focus goes to the volume box, whose
            ' GotFocus handler selects its text so a typed quantity replaces it.
            pnlTicket.Enabled = True
            SetTicketColor(peBuySell)
            numVol.Focus()
        End Sub

        ''' <summary>The account the ticket shows (the alternate account when one is in use, unless picked over), else the current one.</summary>
        Private Function GetTicketAccount() As Account
            ' The account comes from the first source that gives one: the ticket's combo, then the
            ' alternate picker when alternate accounts are in use, then GlobalCore.Account. A
            ' source whose TryGetAccount fails falls through to the next.
            Dim loAccount As Account = Nothing
            If moTktAccountComboController IsNot Nothing AndAlso moTktAccountComboController.TryGetAccount(loAccount) Then Return loAccount
            If mblnHasAlternateAccount AndAlso aaAltAccountPicker.TryGetAccount(loAccount) Then Return loAccount
            Return GlobalCore.Account
        End Function

        ''' <summary>The ticket's account box shows the alternate account, when one is in use.</summary>
        Private Sub ShowAlternateAccountInTicket()
            Dim loAccount As Account = Nothing
            ' All three conditions must hold; otherwise the combo keeps the account it already
            ' showed.
            If mblnHasAlternateAccount AndAlso moTktAccountComboController IsNot Nothing AndAlso aaAltAccountPicker.TryGetAccount(loAccount) Then moTktAccountComboController.SelectAccount(loAccount)
        End Sub

        ''' <summary>Sends the ticket with the price, volume, account and GTC the ticket now shows.</summary>
        Private Sub SubmitTicket()
            Try
                ' No order means the ticket was never filled, or was already sent, cancelled or
                ' handed on; the ticket is only reset.
                If moOrderTicketSubmit Is Nothing OrElse moOrderTicketSubmit.Count = 0 Then
                    DisableTicket()
                    Return
                End If
                ' Only the first action is used, as OpenTicket adds a single action. Price,
                ' volume, account and time type are read again from the controls, so edits made
                ' after the click are what gets sent.
                Dim loAction As OrderSubmitAction = moOrderTicketSubmit(0)
                loAction.PriceType = PriceType.Limit
                loAction.TimeType = If(bcbGTC.Checked, TimeType.GoodTillCancel, TimeType.Day)
                loAction.LimitPrice = numPrice.ValueAsPrice
                ' An empty volume box gives 0, and IsValid below decides whether that can go.
                loAction.Volume = CInt(numVol.Value.GetValueOrDefault)
                loAction.Account = GetTicketAccount()
                If moOrderTicketSubmit.IsValid() Then
                    ' The ticket is cleared only when the result is Sent; any other result leaves
                    ' it filled so the user can change it and try again.
                    Dim leResult As OrderSendResult = GlobalCore.SubmitOrder(ParentForm, moOrderTicketSubmit, Nothing, False)
                    If leResult = OrderSendResult.Sent Then DisableTicket()
                ElseIf moOrderTicketSubmit.FirstMessage IsNot Nothing Then
                    ' An invalid order shows its first message briefly as a tip and stays in the
                    ' ticket.
                    Dialogs.Tip(ParentForm, moOrderTicketSubmit.FirstMessage.Message, 1000)
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Drops the order, blanks the label, disables the panel, sets the neutral colour and
        ''' returns focus to the board so the keys go to the grid again. Cancel, a sent order, a
        ''' hand-off to the dialog and an empty submit all end here.
        ''' </summary>
        Private Sub DisableTicket()
            moOrderTicketSubmit = Nothing
            lblMarket.Text = ""
            pnlTicket.Enabled = False
            SetTicketColor(BuySell.None)
            pgMarkets.Focus()
        End Sub

        Private Sub bbSubmit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bbSubmit.Click
            SubmitTicket()
        End Sub

        Private Sub bbCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bbCancel.Click
            DisableTicket()
        End Sub

        ''' <summary>Hands the ticket's order to the full order dialog.</summary>
        Private Sub bbTicket_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bbTicket.Click
            ' The edited price, volume and account are copied into the action; its time type is
            ' already kept current by bcbGTC_CheckedChanged.
            If moOrderTicketSubmit Is Nothing OrElse moOrderTicketSubmit.Count = 0 Then Return
            Dim loAction As OrderSubmitAction = moOrderTicketSubmit(0)
            loAction.LimitPrice = numPrice.ValueAsPrice
            loAction.Volume = CInt(numVol.Value.GetValueOrDefault)
            loAction.Account = GetTicketAccount()
            ' The reference is taken before DisableTicket, which sets the field to Nothing.
            Dim loSubmit As OrderSubmit = moOrderTicketSubmit
            DisableTicket()
            GlobalCore.NewOrderDialog(loSubmit, False)
        End Sub

        ''' <summary>The order in the ticket is good till cancelled while GTC is checked, a day order otherwise.</summary>
        Private Sub bcbGTC_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bcbGTC.CheckedChanged
            ' With no order in the ticket there is nothing to change; the next OpenTicket reads
            ' the box itself.
            If moOrderTicketSubmit Is Nothing OrElse moOrderTicketSubmit.Count = 0 Then Return
            moOrderTicketSubmit(0).TimeType = If(bcbGTC.Checked, TimeType.GoodTillCancel, TimeType.Day)
        End Sub

        ''' <summary>While Queued is checked the order in the ticket is queued (held until activated), not sent to work.</summary>
        Private Sub bcbQueued_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bcbQueued.CheckedChanged
            If moOrderTicketSubmit Is Nothing OrElse moOrderTicketSubmit.Count = 0 Then Return
            Dim loAction As OrderSubmitAction = moOrderTicketSubmit(0)
            ' A checked box sets a queue activation that is not submitted with the order; an
            ' unchecked box replaces it with a fresh default activation for the same market.
            loAction.Activation = If(bcbQueued.Checked, New Activation(loAction.Market, ActivationType.Queue) With {.QueueSubmit = False}, New Activation(loAction.Market))
        End Sub

        ''' <summary>Selecting all lets a typed value replace the one the ticket shows.</summary>
        Private Sub numVol_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles numVol.GotFocus
            numVol.SelectAll()
        End Sub

        Private Sub numPrice_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles numPrice.GotFocus
            numPrice.SelectAll()
        End Sub

#End Region

#Region "Rows"

        Private Sub mnuRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRemove.Click
            ' The row comes from MouseGridRow. It goes through RemoveMarketGridRow and from the
            ' grid by its UniqueID, then the rows that remain are reindexed.
            Dim loRow As MarketGridRow = MouseGridRow()
            If loRow Is Nothing Then Return
            RemoveMarketGridRow(loRow)
            pgMarkets.RemoveRow(CObj(loRow.UniqueID))
            ReindexRows(True)
        End Sub

        ''' <summary>Keeps the first row of each market on the current tab and removes the others.</summary>
        Private Sub mnuRemoveDups_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRemoveDups.Click
            Try
                ' HashSet.Add returns False for a MarketID already seen, so the first row in
                ' visible order is kept. With visible rows A, B, A, only the third is removed;
                ' rows without a MarketID are never removed.
                Dim loSeen As New HashSet(Of String)
                Dim loRemove As New List(Of MarketGridRow)
                For Each loGridRow As GridRow In pgMarkets.Rows.VisibleRows
                    Dim loRow As MarketGridRow = TryCast(loGridRow(MColDataIndex.Row), MarketGridRow)
                    If loRow Is Nothing OrElse String.IsNullOrEmpty(loRow.MarketID) Then Continue For
                    If Not loSeen.Add(loRow.MarketID) Then loRemove.Add(loRow)
                Next
                ' Rows are gathered first and removed afterwards, so VisibleRows does not change
                ' while it is being walked.
                For Each loRow As MarketGridRow In loRemove
                    RemoveMarketGridRow(loRow)
                    pgMarkets.RemoveRow(CObj(loRow.UniqueID))
                Next
                ' Rows are reindexed once, after all the removals.
                ReindexRows(True)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Adds the contract's next expiry after the (continuation) row's market, under it.</summary>
        Private Sub mnuAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuAdd.Click
            Try
                Dim loRow As MarketGridRow = MouseGridRow()
                Dim loTab As ToolStripBetterButton = GetCurrentTab()
                If loRow Is Nothing OrElse loRow.Market Is Nothing OrElse loTab Is Nothing Then Return
                Dim lbFound As Boolean = False
                ' The flag is set only after the row's own market has been checked, so the first
                ' later market of the same strategy type is chosen. With sorted markets H, M, U
                ' and the row on M, U is added; a row on the last market adds nothing.
                For Each loMarket As Market In loRow.Market.Contract.Markets.Sorted
                    If lbFound AndAlso loMarket.StrategyType = loRow.Market.StrategyType Then
                        ReindexRows(True)
                        ' The new market takes the clicked row's group, index, volume and tab.
                        LoadMarket(loMarket.Contract.ExchangeID, loMarket.Contract.ContractID, loMarket.MarketID, loMarket.Display.ShortDescription(False), "", loRow.GroupIndex, loRow.Index, loRow.Volume, loTab.Name, Nothing)
                        Exit For
                    End If
                    If loMarket Is loRow.Market Then lbFound = True
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Private Sub mnuSendToSolver_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSendToSolver.Click
            Dim loMarket As Market = MouseMarket()
            ' Nothing happens when no market is under the menu.
            If loMarket IsNot Nothing Then GlobalCore.OptionStrategySolverAddStrategyItem(OptionStrategies.StrategyItem.FromMarket(loMarket))
        End Sub

        ''' <summary>A user-defined strategy not yet listed goes through SubmitUDS; anything else gets a plain RFQ.</summary>
        Private Sub mnuRFQ_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRFQ.Click
            Try
                Dim loMarket As Market = MouseMarket()
                If loMarket Is Nothing Then Return
                ' The UDS path needs a strategy that is neither None nor Combo, a depth mode of
                ' None or Expired, and an exchange with UDS; any other market gets the RFQ below.
                Dim leMode As MarketMode = loMarket.GetDepth().Mode
                If loMarket.StrategyType <> StrategyType.None AndAlso loMarket.StrategyType <> StrategyType.Combo AndAlso (leMode = MarketMode.None OrElse leMode = MarketMode.Expired) AndAlso loMarket.Exchange.UDS Then
                    GlobalCore.SubmitUDS(loMarket, OrderSource.T4Screen)
                Else
                    Dim loSubmit As OrderSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.T4Screen, OrderSourceMethod.RFQMenu)
                    ' The RFQ has no side and zero volume, and it uses the same account the ticket
                    ' would use.
                    loSubmit.Add(GetTicketAccount(), loMarket, BuySell.None, PriceType.RFQ, TimeType.Day, 0, Nothing, Nothing, OpenClose.None, "", Nothing, Nothing, True, 0, "")
                    loSubmit.Submit()
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

#Region "Groups"

        ''' <summary>Puts rows into groups by the key poKey gives (one group per distinct key, named by it).</summary>
        Private Sub GroupRows(ByVal poRows As IEnumerable(Of MarketGridRow), ByVal poKey As Func(Of MarketGridRow, String))
            Try
                ' Keys match only within one call. Grouping by contract twice makes new groups
                ' with the same names.
                Dim loIndexes As New Dictionary(Of String, Integer)
                Dim liNext As Integer = 1
                ' New indexes start above the highest defined one, so existing definitions are
                ' never overwritten; with none defined they start at 1. With groups 1 and 2
                ' defined and keys A, B, A, A becomes 3 and B becomes 4.
                If moGroupDefinitions.Count > 0 Then liNext = moGroupDefinitions.Keys.Max() + 1
                For Each loRow As MarketGridRow In poRows
                    Dim lsKey As String = poKey(loRow)
                    Dim liIndex As Integer
                    If Not loIndexes.TryGetValue(lsKey, liIndex) Then
                        liIndex = liNext
                        liNext += 1
                        loIndexes(lsKey) = liIndex
                        moGroupDefinitions(liIndex) = New RowGroup With {.Name = lsKey}
                    End If
                    loRow.GroupIndex = liIndex
                    ' Each row is passed to AddRow again, carrying its new GroupIndex.
                    pgMarkets.AddRow(loRow.ToArray())
                Next
                ' Grouping on the GroupIndex column is switched on; if that column is not found,
                ' the rows keep their new indexes but the grid does not group them.
                Dim loColumn As GridColumn = pgMarkets.Columns(MColDataIndex.GroupIndex.ToString)
                If loColumn IsNot Nothing Then loColumn.IsGrouped = True
                UpdateTabState(GetCurrentTab())
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Only rows with a loaded market are returned, so the key functions of the group handlers
        ''' can read r.Market.
        ''' </summary>
        Private Function VisibleMarketRows() As List(Of MarketGridRow)
            Dim loRows As New List(Of MarketGridRow)
            For Each loGridRow As GridRow In pgMarkets.Rows.VisibleRows
                Dim loRow As MarketGridRow = TryCast(loGridRow(MColDataIndex.Row), MarketGridRow)
                If loRow IsNot Nothing AndAlso loRow.Market IsNot Nothing Then loRows.Add(loRow)
            Next
            Return loRows
        End Function

        Private Sub mnuGroupThisRow_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuGroupThisRow.Click
            Dim loRow As MarketGridRow = TryCast(mnuGroupThisRow.Tag, MarketGridRow)
            ' The row comes from the menu item's Tag and is grouped alone, under its market's
            ' short description.
            If loRow IsNot Nothing AndAlso loRow.Market IsNot Nothing Then GroupRows(New MarketGridRow() {loRow}, Function(r) r.Market.Display.ShortDescription(False))
        End Sub

        Private Sub mnuGroupExchange_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuGroupExchange.Click
            GroupRows(VisibleMarketRows(), Function(r) r.Market.Display.ExchangeDescription)
        End Sub

        Private Sub mnuGroupContract_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuGroupContract.Click
            GroupRows(VisibleMarketRows(), Function(r) r.Market.Display.ContractDescription)
        End Sub

        Private Sub mnuGroupExpiry_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuGroupExpiry.Click
            GroupRows(VisibleMarketRows(), Function(r) r.Market.Display.ExpiryDate)
        End Sub

        ''' <summary>Edits the name and colour of the group whose header was clicked (its Tag holds the group index).</summary>
        Private Sub mnuRenameGroup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRenameGroup.Click
            Try
                ' The Tag must hold a boxed Integer group index; any other value does nothing.
                If Not TypeOf mnuRenameGroup.Tag Is Integer Then Return
                Dim liIndex As Integer = CInt(mnuRenameGroup.Tag)
                Dim loGroup As RowGroup = Nothing
                ' A missing definition is created and stored before the dialog opens, so it stays
                ' even when the dialog is cancelled.
                If Not moGroupDefinitions.TryGetValue(liIndex, loGroup) Then
                    loGroup = New RowGroup
                    moGroupDefinitions(liIndex) = loGroup
                End If
                Using loDialog As New frmCustomizeGroup
                    loDialog.GroupName = loGroup.Name
                    loDialog.GroupColor = loGroup.Color
                    If loDialog.ShowDialog(ParentForm) = DialogResult.OK Then
                        loGroup.Name = loDialog.GroupName
                        loGroup.Color = loDialog.GroupColor
                        ' The grid is repainted so the header picks up the new name and colour
                        ' through the format and style handlers below.
                        pgMarkets.Invalidate()
                    End If
                End Using
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>Ungroups the tab: its rows leave their groups (the index a new row has), so later groups number afresh.</summary>
        Private Sub mnuRemoveGroups_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuRemoveGroups.Click
            ' With the definitions emptied, the next GroupRows numbers groups from 1 again.
            pgMarkets.ClearGrouping()
            moGroupDefinitions = New Dictionary(Of Integer, RowGroup)
            Dim loTab As ToolStripBetterButton = GetCurrentTab()
            ' The rows are copied to a list first, because AddRow is called on the grid while the
            ' loop runs. Rows on other tabs keep their GroupIndex.
            For Each loRow As MarketGridRow In pgMarkets.Rows.Cast(Of GridRow).Select(Function(r) TryCast(r(MColDataIndex.Row), MarketGridRow)).ToList()
                If loRow Is Nothing OrElse loTab Is Nothing OrElse loRow.TabID <> loTab.Name Then Continue For
                loRow.GroupIndex = Integer.MaxValue
                pgMarkets.AddRow(loRow.ToArray())
            Next
            UpdateTabState(GetCurrentTab())
        End Sub

        ''' <summary>A group header shows its group's name.</summary>
        Private Sub pgMarkets_CustomFormatGroupRowText(ByVal sender As Object, ByVal e As CustomFormatGroupRowTextEventArgs) Handles pgMarkets.CustomFormatGroupRowText
            Dim loGroup As RowGroup = Nothing
            ' The name replaces the header text only when the index is an Integer with a
            ' definition and a non-empty name; otherwise the grid's own text stays.
            If TypeOf e.GroupRow(MColDataIndex.GroupIndex) Is Integer AndAlso moGroupDefinitions.TryGetValue(CInt(e.GroupRow(MColDataIndex.GroupIndex)), loGroup) AndAlso Not String.IsNullOrEmpty(loGroup.Name) Then
                e.FormattedValue = loGroup.Name
            End If
        End Sub

        ''' <summary>The definition of the group whose header row this is (Nothing for a group without one).</summary>
        Private Function GroupDefinition(ByVal poGroupRow As GridRow) As RowGroup
            Dim loGroup As RowGroup = Nothing
            ' When no definition exists, TryGetValue leaves loGroup as Nothing.
            If poGroupRow IsNot Nothing AndAlso TypeOf poGroupRow(MColDataIndex.GroupIndex) Is Integer Then moGroupDefinitions.TryGetValue(CInt(poGroupRow(MColDataIndex.GroupIndex)), loGroup)
            Return loGroup
        End Function

        ''' <summary>A group header takes its group's colour, its text in black or white, whichever reads.</summary>
        Private Sub pgMarkets_CustomGroupRowStyle(ByVal sender As Object, ByVal e As CustomGroupRowStyleEventArgs) Handles pgMarkets.CustomGroupRowStyle
            Dim loGroup As RowGroup = GroupDefinition(e.GroupRow)
            ' An empty or fully transparent colour keeps the grid's default header style.
            If loGroup Is Nothing OrElse loGroup.Color.IsEmpty OrElse loGroup.Color.A = 0 Then Return
            e.Style.BackColor = loGroup.Color
            ' GetBrightness gives the HSL lightness from 0 to 1. Light grey (211, 211, 211) gives
            ' about 0.83 and takes black text; pure yellow gives exactly 0.5, which is not above
            ' 0.5, so it takes white.
            e.Style.ForeColor = If(loGroup.Color.GetBrightness() > 0.5F, Color.Black, Color.White)
        End Sub

        ''' <summary>A group header shows its name cut with an ellipsis to the header, then how many markets it holds.</summary>
        Private Sub pgMarkets_CustomDrawGroupRow(ByVal sender As Object, ByVal e As CustomDrawGroupRowEventArgs) Handles pgMarkets.CustomDrawGroupRow
            Try
                ' The grid draws the background, borders and glyph; only the text is drawn here,
                ' as for example "Energy (3)".
                e.DrawGroupRowBackgroundAndBorders()
                e.DrawExpandCollapseGlyph()
                Using loFormat As New StringFormat(StringFormatFlags.NoWrap)
                    loFormat.Trimming = StringTrimming.EllipsisCharacter
                    loFormat.LineAlignment = StringAlignment.Center
                    Using loBrush As New SolidBrush(e.Style.ForeColor)
                        ' With NoWrap and EllipsisCharacter set, a long name is cut inside
                        ' GroupTextRect, and the count is the number of rows in the group.
                        e.Graphics.DrawString(String.Format("{0} ({1})", e.FormattedGroupRowValue, e.GetGroupRows().Length), e.GraphicsCache.GetFont(e.Style, pgMarkets.Font), loBrush, e.GroupTextRect, loFormat)
                    End Using
                End Using
                ' Handled stops the grid from drawing the header again over this.
                e.Handled = True
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>A click on a group header collapses or expands the group; its definition keeps the state for the tab and the workspace.</summary>
        Private Sub pgMarkets_GroupHeaderRowClick(ByVal sender As Object, ByVal e As GroupHeaderRowClickEventArgs) Handles pgMarkets.GroupHeaderRowClick
            Try
                If Not TypeOf e.GroupRow(MColDataIndex.GroupIndex) Is Integer Then Return
                Dim liIndex As Integer = CInt(e.GroupRow(MColDataIndex.GroupIndex))
                Dim loGroup As RowGroup = Nothing
                If Not moGroupDefinitions.TryGetValue(liIndex, loGroup) Then
                    loGroup = New RowGroup
                    moGroupDefinitions(liIndex) = loGroup
                End If
                ' The stored state is the reverse of the state at the click. Every grid group with
                ' that index gets it, inside one BeginUpdate/EndUpdate pair.
                loGroup.Collapsed = Not e.GroupCollapsed
                pgMarkets.BeginUpdate()
                For Each loGridGroup As T4Grid.Group In pgMarkets.Groups
                    If TypeOf loGridGroup.GroupRow(MColDataIndex.GroupIndex) Is Integer AndAlso CInt(loGridGroup.GroupRow(MColDataIndex.GroupIndex)) = liIndex Then
                        loGridGroup.GroupState = If(loGroup.Collapsed, GroupState.Collapsed, GroupState.Expanded)
                    End If
                Next
                pgMarkets.EndUpdate()
                ' Handled tells the grid the toggle is done, so its own handling is skipped.
                e.Handled = True
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

#Region "DDE/RTD"

        ''' <summary>Copies a DDE (or RTD) link for every linkable visible cell of the shown rows, with a caption line.</summary>
        Private Sub tsbDDERTD_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsbDDERTD.Click
            Try
                ' The RTD server setting picks the link kind. Only visible columns whose name that
                ' service supports are used, in the grid's column order.
                Dim lbRTD As Boolean = GlobalCore.Settings.RTDSettings.EnableRTDServer
                Dim loColumns As New List(Of GridColumn)
                For Each loColumn As GridColumn In pgMarkets.Columns
                    If loColumn.Visible AndAlso If(lbRTD, RTD.IsMarketFieldSupported(loColumn.Name), DDE.IsMarketFieldSupported(loColumn.Name)) Then loColumns.Add(loColumn)
                Next
                Dim loText As New System.Text.StringBuilder
                ' The first line holds the column captions, separated by tabs.
                loText.AppendLine(String.Join(vbTab, loColumns.Select(Function(c) c.Caption)))
                For Each loRow As MarketGridRow In VisibleMarketRows()
                    Dim loCells As New List(Of String)
                    ' One cell is added for each chosen column, so every row lines up under the
                    ' caption line.
                    For Each loColumn As GridColumn In loColumns
                        Dim lsLink As String = ""
                        If lbRTD Then
                            RTD.TryGetMarketLink(loRow.Market, loColumn.Name, GlobalCore.Settings.RTDSettings.PriceDisplay, lsLink)
                        Else
                            DDE.TryGetMarketLink(loRow.Market, loColumn.Name, lsLink)
                        End If
                        loCells.Add(lsLink)
                    Next
                    loText.AppendLine(String.Join(vbTab, loCells))
                Next
                ' With copy set to True, the text stays on the clipboard after the application
                ' exits.
                Clipboard.SetDataObject(loText.ToString, True)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

#End Region

    End Class
End Namespace
