' Backs the option board grid's clipboard link export, its keyboard-driven order ticket, focus
' handling, row refresh from option rows, localized captions and header sizing. The ticket's
' shared state is moOrderTicketSubmit and moTicketMarket. A SetupTicket overload creates the order
' and fills pnlTicket's controls. SubmitTicket or bbTicket_Click copy the controls back into that
' order's first action and send it on, and DisableTicket drops it again. InitTicket must run
' before any ticket use, because SetupTicket and GetTicketAccount rely on
' moAccountComboController, and SetupTicket relies on the Call/Put item order it creates.
' TicketOnKeyDown and TicketOnKeyPress return False when they consume a key and True when the
' caller should keep processing it.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.OrderGrid
Imports DALLEDEX.T4Grid

Namespace OptionBoard2
Partial Public Class OptionBoardGrid2
    Inherits ctlCoreBase
    Implements DALLEDEX.APIPlus.ISettings

    ''' <summary>
    ''' Maps a grid column name to a quote field name by stripping a "Call" or "Put" prefix, matched
    ''' without regard to case, from the name as written. For example, "CallBid" becomes "Bid" (Mid
    ''' is 1-based, so position 5 is the first character after "Call") and "PutLast" becomes "Last".
    ''' "StrikeValue" becomes "StrikePrice". A bare "Call" or "Put" and any other name give "", and
    ''' an exception is traced and also gives "".
    ''' </summary>
    Private Function GetDDEName(ByVal columnname As String) As String
        Const ddeStrikeValue As String = "StrikeValue"
        Const ddeStrikePrice As String = "StrikePrice"
        Dim ddeValue As String = ""

        Try

            If columnname.ToUpper.StartsWith("CALL") AndAlso columnname.Length > 4 Then
                ddeValue = Mid(columnname, 5)

            ElseIf columnname.ToUpper.StartsWith("PUT") AndAlso columnname.Length > 3 Then
                ddeValue = Mid(columnname, 4)

            ElseIf columnname = ddeStrikeValue Then
                ddeValue = ddeStrikePrice

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return ddeValue
    End Function

    ''' <summary>
    ''' Copies one link for the cell held in moMouseRow and moMouseCol. The link is an RTD link when
    ''' the RTD server is enabled and a DDE link otherwise.
    ''' </summary>
    Private Sub mnuCopyDDELink_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCopyDDELink.Click
        Try
            If moMouseRow IsNot Nothing AndAlso moMouseCol IsNot Nothing Then
                Dim oMarket As Market = GetMarketFromCell(moMouseRow, moMouseCol)
                If oMarket IsNot Nothing Then
                    Dim strLinkString As String = ""
                    If GlobalCore.Settings.RTDSettings.EnableRTDServer Then
                        RTD.TryGetMarketLink(oMarket, GetDDEName(moMouseCol.Name), GlobalCore.Settings.RTDSettings.PriceDisplay, strLinkString)
                    Else
                        DDE.TryGetMarketLink(oMarket, GetDDEName(moMouseCol.Name), strLinkString)

                    End If
                    ' strLinkString starts as "", so a failed lookup still replaces the clipboard
                    ' contents. Passing True keeps the data on the clipboard after the application
                    ' exits.
                    Clipboard.SetDataObject(strLinkString, True)
                End If

            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a tab-separated table for the clipboard. The first line holds the captions of visible
    ''' columns whose mapped field DDE supports. Each visible row then gives one line of links in
    ''' the same column order.
    ''' </summary>
    Private Sub tsbDDE_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbDDE.Click
        Try
            Dim oSB As New Text.StringBuilder()
            Dim strDDE As String = ""

            'build a string of dde links from the visible quote columns from each of the visible rows
            For Each col As T4Grid.GridColumn In Me.pgMarkets.Columns
                If col.Visible Then
                    ' Support is always checked against DDE, even when the links themselves come
                    ' from RTD, so header and rows use the same column set.
                    If DDE.IsMarketFieldSupported(GetDDEName(col.Name)) Then
                        If strDDE <> "" Then
                            strDDE = String.Format("{0}{1}{2}", strDDE, Chr(9), col.Caption)
                        Else
                            strDDE = col.Caption
                        End If
                    End If
                End If
            Next

            oSB.AppendLine(strDDE)

            For Each row As GridRow In Me.pgMarkets.Rows
                ' Rows are walked in collection order, and only those in VisibleRows are exported.
                If pgMarkets.Rows.VisibleRows.Contains(row) Then
                    Dim strRowDDE As String = ""
                    Dim blnFirstCell As Boolean = True

                    For Each col As T4Grid.GridColumn In Me.pgMarkets.Columns
                        If col.Visible Then
                            If DDE.IsMarketFieldSupported(GetDDEName(col.Name)) Then
                                Dim oMarket As Market = GetMarketFromCell(row, col)
                                Dim strCellDDE As String = ""
                                ' A cell with no market still contributes an empty entry, so the
                                ' row keeps one tab per column and lines up under the header.
                                If oMarket IsNot Nothing Then
                                    If GlobalCore.Settings.RTDSettings.EnableRTDServer Then
                                        RTD.TryGetMarketLink(oMarket, GetDDEName(col.Name), GlobalCore.Settings.RTDSettings.PriceDisplay, strCellDDE)
                                    Else
                                        DDE.TryGetMarketLink(oMarket, GetDDEName(col.Name), strCellDDE)
                                    End If
                                End If

                                ' A flag is used instead of testing strRowDDE for "" because the
                                ' first cell's link may itself be empty. For example, links "",
                                ' "L2" must give a tab followed by L2 and not just L2.
                                If Not blnFirstCell Then
                                    strRowDDE = String.Format("{0}{1}{2}", strRowDDE, Chr(9), strCellDDE)
                                Else
                                    strRowDDE = strCellDDE
                                End If
                                blnFirstCell = False
                            End If
                        End If
                    Next

                    oSB.AppendLine(strRowDDE)
                End If
            Next

            Clipboard.SetDataObject(oSB.ToString, True)

        Catch ex As Exception
            Trace.WriteLine("OptionBoardGrid2::bbCopyDDELinks_Click Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Redirects focus arriving on the control to the grid, which in turn triggers SetFocus through
    ''' pgMarkets_GotFocus.
    ''' </summary>
    Private Sub OptionBoardGrid_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        Me.ActiveControl = Me.pgMarkets
    End Sub

    ''' <summary>
    ''' Does nothing unless the ticket panel is visible and a row is selected. The panel is only
    ''' disabled, not hidden, by DisableTicket, so these keys still work and can re-open a ticket
    ''' through SetupTicket. Keys not matched below leave the return value True. If an exception is
    ''' traced, the function ends without a Return and yields the Boolean default, False.
    ''' </summary>
    Friend Function TicketOnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs) As Boolean
        Try
            Dim blnReturn As Boolean = True
            Dim oOptionGridRow As OptionGridRow2 = Nothing

            If Me.pnlTicket.Visible AndAlso Me.TryGetSelectedRow(oOptionGridRow) Then 'i.e. the order ticket is visible
                Dim oMarket As Market = oOptionGridRow.CallMarket
                ' Without Shift the keys act on the selected row's call market, and with Shift on
                ' its put market.
                If e.Shift = True Then  'if shift
                    oMarket = oOptionGridRow.PutMarket
                End If

                Select Case e.KeyCode
                    Case Keys.Up    'UP ARROW  'need to move behind control focus test so doesn't handle arrows when ticket has focus (i.e. keypress events)
                        ' TicketInputHasFocus is True for the volume, price and account inputs, so
                        ' the arrow keys stay with those controls.
                        If Not TicketInputHasFocus() Then
                            Me.pgMarkets.FocusPreviousRow()
                            e.Handled = True
                            blnReturn = False
                        End If
                    Case Keys.Down  'DOWN ARROW  'need to move behind control focus test so doesn't handle arrows when ticket has focus (i.e. keypress events)
                        If Not TicketInputHasFocus() Then
                            Me.pgMarkets.FocusNextRow()
                            e.Handled = True
                            blnReturn = False
                        End If
                    Case Keys.Prior   'Page Up; increase limit price
                        ' Select Case True picks whichever control is active. With focus anywhere
                        ' else, Page Up and Page Down stay unhandled.
                        Select Case True
                            Case Me.ActiveControl Is Me.numVol
                                Me.numVol.PageUpButton()
                                e.Handled = True
                                blnReturn = False

                            Case Me.ActiveControl Is Me.numPrice
                                Me.numPrice.PageUpButton()
                                e.Handled = True
                                blnReturn = False
                        End Select
                    Case Keys.Next  'Page Down; decrease limit price
                        Select Case True
                            Case Me.ActiveControl Is Me.numVol
                                Me.numVol.PageDownButton()
                                e.Handled = True
                                blnReturn = False
                            Case Me.ActiveControl Is Me.numPrice
                                Me.numPrice.PageDownButton()
                                e.Handled = True
                                blnReturn = False
                        End Select
                    Case Keys.F5    'Set Buy to current bid price
                        ' False joins the order's own side of the book, while F9 and F10 pass True
                        ' to cross the spread.
                        SetupTicket(oMarket, BuySell.Buy, False)
                        e.Handled = True
                        blnReturn = False
                    Case Keys.F6    'Set Sell to current offer price
                        SetupTicket(oMarket, BuySell.Sell, False)
                        e.Handled = True
                        blnReturn = False
                    Case Keys.F9    'Set Buy to lift offer
                        SetupTicket(oMarket, BuySell.Buy, True)
                        e.Handled = True
                        blnReturn = False
                    Case Keys.F10   'Set Sell to hit bid
                        SetupTicket(oMarket, BuySell.Sell, True)
                        e.Handled = True
                        blnReturn = False
                    Case Keys.Home
                        ' Needs more than one visible row; with one or none, Home is left to the
                        ' caller.
                        If pgMarkets.Rows.VisibleRows.Count > 1 Then
                            Me.pgMarkets.FocusFirstRow()
                            e.Handled = True
                            blnReturn = False
                        End If
                    Case Keys.End
                        If pgMarkets.Rows.VisibleRows.Count > 1 Then
                            Me.pgMarkets.FocusLastRow()
                            e.Handled = True
                            blnReturn = False
                        End If
                    ' These keys are matched but do nothing, so they are not marked handled and
                    ' the function returns True.
                    Case Keys.Left
                    Case Keys.Right
                    Case Keys.F7
                    Case Keys.F8

                End Select

            End If
            Return blnReturn

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Function

    ''' <summary>
    ''' Handles character keys for the ticket under the same visibility and selection condition as
    ''' TicketOnKeyDown. "+" and "-" step the active numeric input, flip cboCallPut, or otherwise
    ''' rebuild the ticket on moTicketMarket as a buy or a sell.
    ''' </summary>
    Friend Function TicketOnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs) As Boolean
        Try
            Dim blnReturn As Boolean = True
            Dim oOptionGridRow As OptionGridRow2 = Nothing

            If Me.pnlTicket.Visible AndAlso Me.TryGetSelectedRow(oOptionGridRow) Then 'i.e. the order ticket is visible

                Select Case e.KeyChar
                    Case "+"c
                        If Me.ActiveControl Is Me.numVol Then
                            Me.numVol.UpButton()
                        ElseIf Me.ActiveControl Is Me.numPrice Then
                            Me.numPrice.UpButton()
                        ElseIf Me.ActiveControl.Name = "cboCallPut" Then   'user wants to toggle call/put value

                            ' Index 0 is "Call" and 1 is "Put", as added in InitTicket, so this
                            ' flips between them.
                            If Me.cboCallPut.SelectedIndex = 0 Then
                                Me.cboCallPut.SelectedIndex = 1
                            Else
                                Me.cboCallPut.SelectedIndex = 0
                            End If
                        Else
                            'Buy Market at current Limit price
                            SetupTicket(moTicketMarket, BuySell.Buy, False)
                        End If
                        e.Handled = True
                        blnReturn = False

                    Case "-"c
                        If Me.ActiveControl Is Me.numVol Then
                            Me.numVol.DownButton()
                        ElseIf Me.ActiveControl Is Me.numPrice Then
                            Me.numPrice.DownButton()
                        ElseIf Me.ActiveControl.Name = "cboCallPut" Then   'user wants to toggle call/put value
                            If Me.cboCallPut.SelectedIndex = 0 Then
                                Me.cboCallPut.SelectedIndex = 1
                            Else
                                Me.cboCallPut.SelectedIndex = 0
                            End If
                        Else
                            'Sell Market at current Limit price
                            SetupTicket(moTicketMarket, BuySell.Sell, False)
                        End If
                        e.Handled = True
                        blnReturn = False

                    Case ControlChars.Cr    ' <-- The [ENTER] key
                        SubmitTicket()
                        e.Handled = True
                        blnReturn = False

                    ' ChrW(Keys.Escape) is the Escape character, and "/" cancels as well.
                    Case ChrW(Keys.Escape), "/"c
                        'Cancel Ticket
                        DisableTicket()
                        e.Handled = True
                        blnReturn = False

                    Case "*"c
                        ' Moves forward to the next tab-stop control, searching nested controls
                        ' and wrapping past the last one.
                        Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
                        e.Handled = True
                        blnReturn = False

                    ' "," and "." are matched but take no action, so they are not marked handled
                    ' and the function returns True.
                    Case ","c

                    Case "."c

                End Select
            End If
            Return blnReturn

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Function

    ''' <summary>
    ''' Loads the ticket from an existing action. The action is added to a newly requested
    ''' OrderSubmit, and the controls take their volume and limit price from it; a missing limit
    ''' price gives the Price default. The combo is set to match call or put, and any other contract
    ''' type leaves it unchanged. Unlike the other overload, this one has no exception handling of
    ''' its own.
    ''' </summary>
    Private Sub SetupTicket(ByVal poAction As OrderSubmitAction)
        moOrderTicketSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.Order_Board, OrderSourceMethod.MouseClick)
        moTicketMarket = poAction.Market
        Call moOrderTicketSubmit.Add(poAction)

        Me.numVol.Value = CDec(poAction.Volume)
        Me.numPrice.Market = poAction.Market
        Me.numPrice.Value = CDec(poAction.LimitPrice.GetValueOrDefault)
        moAccountComboController.SelectAccount(GlobalCore.Account)
        If poAction.Market.ContractType = ContractType.Call Then
            If Me.cboCallPut.SelectedIndex <> 0 Then
                Me.cboCallPut.SelectedIndex = 0
            End If
        ElseIf poAction.Market.ContractType = ContractType.Put Then
            If Me.cboCallPut.SelectedIndex <> 1 Then
                Me.cboCallPut.SelectedIndex = 1
            End If
        End If

        Me.pnlTicket.Enabled = True
        If poAction.BuySell = BuySell.Buy Then
            Me.pnlTicket.BackColor = Me.moBidColorBackground
        Else
            Me.pnlTicket.BackColor = Me.moOfferColorBackground
        End If
        SetTicketColor(poAction.BuySell)
        ' Labels treat a single "&" as a mnemonic marker, so it is doubled to show literally.
        Me.lblMarket.Text = poAction.Market.Display.Description(True).Replace("&", "&&")
        Me.cboCallPut.Focus()
    End Sub

    ''' <summary>
    ''' Starts a one-leg Day limit order on poMarket, with the volume taken from LeftVolume and the
    ''' price taken from the depth. For example, with a best bid of 5 and a best offer of 6, a Buy
    ''' joins at 5 but a Buy with pblnHit set lifts at 6, and a Sell joins at 6 but hits at 5. A
    ''' Nothing market disables the ticket.
    ''' </summary>
    Private Sub SetupTicket(ByVal poMarket As Market, penBuySell As BuySell, Optional ByVal pblnHit As Boolean = False)
        Dim decValue As Nullable(Of Price)

        Try
            If poMarket IsNot Nothing Then
                moOrderTicketSubmit = GlobalCore.Host.AccountData.OrderSubmit(OrderSource.Order_Board, OrderSourceMethod.MouseClick)
                Dim oMarket As Market = poMarket
                moTicketMarket = poMarket
                Me.numVol.Value = CDec(Me.LeftVolume)
                Me.numPrice.Market = oMarket

                decValue = Nothing
                Dim deDepth As DALLEDEX.APIPlus.MarketDepth = oMarket.GetDepth
                If pblnHit = False Then
                    If penBuySell = BuySell.Buy Then
                        decValue = deDepth.DisplayBestBid.Price
                    Else
                        decValue = deDepth.DisplayBestOffer.Price
                    End If
                Else
                    If penBuySell = BuySell.Buy Then
                        decValue = deDepth.DisplayBestOffer.Price
                    Else
                        decValue = deDepth.DisplayBestBid.Price
                    End If
                End If

                ' The order is built from numPrice.ValueAsPrice and numVol, not from decValue
                ' directly, so the ticket controls and the new action start from the same values.
                Me.numPrice.Value = CDec(decValue.Value)

                moOrderTicketSubmit.Add(GlobalCore.Account, oMarket, penBuySell, PriceType.Limit, TimeType.Day, CInt(Me.numVol.Value.GetValueOrDefault),
                Me.numPrice.ValueAsPrice, Nothing, OpenClose.Undefined, "", Nothing, Nothing, True, 0, "", 0)
                ' Index 0 is the action the rest of this file treats as the ticket's order;
                ' SubmitTicket and bbTicket_Click read the same index.
                Dim oOrderSubmitAction As OrderSubmitAction = moOrderTicketSubmit(0)
                moAccountComboController.SelectAccount(GlobalCore.Account)

                If oMarket.ContractType = ContractType.Call Then
                    If Me.cboCallPut.SelectedIndex <> 0 Then
                        Me.cboCallPut.SelectedIndex = 0
                    End If
                ElseIf oMarket.ContractType = ContractType.Put Then
                    If Me.cboCallPut.SelectedIndex <> 1 Then
                        Me.cboCallPut.SelectedIndex = 1
                    End If
                End If
                SetTicketColor(penBuySell)
                Me.pnlTicket.Enabled = True
                If oOrderSubmitAction.BuySell = BuySell.Buy Then
                    Me.pnlTicket.BackColor = Me.moBidColorBackground
                Else
                    Me.pnlTicket.BackColor = Me.moOfferColorBackground
                End If
                Me.lblMarket.Text = oOrderSubmitAction.Market.Display.Description(True).Replace("&", "&&")
            Else   ' Market is nothing
                DisableTicket()
            End If
            Me.cboCallPut.Focus()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub bbSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbSubmit.Click
        SubmitTicket()
    End Sub

    ''' <summary>
    ''' Runs on Enter and the Submit button. It copies the ticket controls into action 0,
    ''' overwriting the values SetupTicket placed there: limit price type, GTC or Day from cbkGTC,
    ''' price, volume and account. Controls edited after setup therefore only reach the order here.
    ''' With no action, or with the panel hidden, the ticket is disabled instead.
    ''' </summary>
    Private Sub SubmitTicket()
        Try
            Dim oAction As OrderSubmitAction = Nothing
            If moOrderTicketSubmit IsNot Nothing AndAlso moOrderTicketSubmit.Count > 0 Then
                oAction = moOrderTicketSubmit(0)
            End If

            If oAction IsNot Nothing AndAlso Me.pnlTicket.Visible = True Then
                oAction.PriceType = PriceType.Limit
                If Me.cbkGTC.Checked Then
                    oAction.TimeType = TimeType.GoodTillCancel
                Else
                    oAction.TimeType = TimeType.Day
                End If
                Dim blnValid As Boolean = True

                oAction.LimitPrice = Me.numPrice.ValueAsPrice
                ' An empty volume becomes 0, and CInt rounds half to even, so 2.5 gives 2 and 3.5
                ' gives 4.
                oAction.Volume = CInt(Me.numVol.Value.GetValueOrDefault)
                oAction.Account = GetTicketAccount()

                blnValid = moOrderTicketSubmit.IsValid()

                If blnValid = True Then
                    Dim eResult As OrderSendResult = GlobalCore.SubmitOrder(Me.ParentForm, moOrderTicketSubmit, Nothing, False)
                    ' The ticket closes once the order is sent, or whenever confirmations are set
                    ' to Action_Only. Otherwise it stays open with its values for another attempt.
                    If eResult = OrderSendResult.Sent OrElse GlobalCore.Settings.OrderEntrySettings.TradeConfirmations = TradeConfirm.Action_Only Then
                        DisableTicket()
                    End If
                Else
                    ' Only the first validation message is shown, and the ticket stays open for
                    ' correction.
                    If moOrderTicketSubmit.FirstMessage IsNot Nothing Then
                        Dialogs.Tip(Me.ParentForm, moOrderTicketSubmit.FirstMessage.Message, 1000)
                    End If
                End If

            Else   ' Don't submit a null order, Disable Ticket (for safety).
                DisableTicket()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub bbCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbCancel.Click
        DisableTicket()
    End Sub

    ''' <summary>
    ''' Resets the ticket to its idle state: it drops the pending order, clears the side colour and
    ''' the label, unchecks GTC and returns focus to the grid. The panel stays visible, only
    ''' disabled.
    ''' </summary>
    Private Sub DisableTicket()
        Try
            Me.moOrderTicketSubmit = Nothing
            Me.pnlTicket.BackColor = SystemColors.Control
            Me.lblMarket.Text = ""
            Me.pnlTicket.Enabled = False
            SetTicketColor(BuySell.Undefined)

            Me.cbkGTC.Checked = False
            Me.pgMarkets.Focus()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Creates the account controller and fills cboCallPut in the order Call, Put, which the index
    ''' 0 and 1 checks elsewhere depend on.
    ''' </summary>
    Private Sub InitTicket()
        Me.moAccountComboController = New AccountComboController(Me.cboAccount, Me.acctSearch)
        Me.moAccountComboController.Init()
        Me.DisableTicket()

        Me.cboCallPut.Items.Clear()
        Me.cboCallPut.Items.Add("Call")
        Me.cboCallPut.Items.Add("Put")
    End Sub

    ''' <summary>
    ''' Does nothing until InitTicket has created the controller.
    ''' </summary>
    Private Sub PopulateTicketAccounts()
        If Me.moAccountComboController IsNot Nothing Then
            Me.moAccountComboController.Init()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the controller yields no account or throws, and SubmitTicket's
    ''' validation then decides the outcome.
    ''' </summary>
    Private Function GetTicketAccount() As Account
        Dim oAccount As Account = Nothing

        Try
            Me.moAccountComboController.TryGetAccount(oAccount)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return oAccount
    End Function

    ''' <summary>
    ''' Selecting all the text lets the next typed value replace the current one.
    ''' </summary>
    Private Sub vudVolume_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles numVol.GotFocus
        Me.numVol.SelectAll()
    End Sub

    Private Sub pudPrice_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles numPrice.GotFocus
        Me.numPrice.SelectAll()
    End Sub

    ''' <summary>
    ''' Acts only when the keyboard ticket setting is on. It focuses the first visible row when none
    ''' is focused, and with zero visible rows it clears selection and focus.
    ''' </summary>
    Private Sub SelectDefaultRow()
        Try
            If GlobalCore.Settings.OrderTicketSettings.KeyboardTicket Then
                If Me.pgMarkets.Rows.VisibleRows.Count > 0 Then
                    If Me.pgMarkets.FocusedRow Is Nothing Then
                        Me.pgMarkets.FocusFirstRow()
                    End If
                Else   ' If there are zero rows then there is nothing selected but we still want the current values to show, (e.g. realtime updating).
                    ClearSelection()
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    'Public Always Focus (Select First or Restore last selection)
    Private Sub pgMarkets_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles pgMarkets.GotFocus
        SetFocus()
    End Sub

    ''' <summary>
    ''' Three cases. With an enabled ticket, focus goes to numVol unless a ticket input already has
    ''' it. With a disabled ticket, focus goes back to the grid and a default row is chosen. With
    ''' the grid already active, a default row is chosen only when none is focused.
    ''' </summary>
    Public Sub SetFocus()
        Try
            If Me.ActiveControl IsNot Me.pgMarkets Then  'then the ticket or header has focus
                If Me.pnlTicket.Enabled Then  'Attempting to get Focus from an active Ticket.
                    If Not TicketInputHasFocus() Then  'no ticket control has input focus.
                        Me.numVol.Focus()
                    End If
                Else     'Attempting to get Focus from an Inactive Ticket
                    Me.pgMarkets.Focus()
                    SelectDefaultRow()
                End If
            Else  'the grid has focus
                ' This needs more than one visible row, so a single unfocused row is left as it is
                ' here, although SelectDefaultRow alone would focus it.
                If Me.pgMarkets.Rows.VisibleRows.Count > 1 AndAlso Me.pgMarkets.FocusedRow Is Nothing Then SelectDefaultRow()
            End If

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' True when numVol, numPrice or cboAccount is active, or when the active control's parent is
    ''' cboAccount. Any other control, cboCallPut included, gives False. For example, with
    ''' cboCallPut active all three comparisons pass and the parent test fails, so the arrow keys
    ''' move grid rows.
    ''' </summary>
    Private Function TicketInputHasFocus() As Boolean
        Dim blnComboAccountDroppedDown As Boolean = ((Me.ActiveControl IsNot Nothing) AndAlso (Me.ActiveControl.Parent Is Me.cboAccount))
        Return If((Me.ActiveControl IsNot Me.numVol) AndAlso (Me.ActiveControl IsNot Me.numPrice) AndAlso (Me.ActiveControl IsNot Me.cboAccount), blnComboAccountDroppedDown, True)
    End Function

    ''' <summary>
    ''' Has no Handles clause, so it only runs if it is attached with AddHandler.
    ''' </summary>
    Private Sub cboAccount_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.cboAccount.DroppedDown = True
    End Sub

    ''' <summary>
    ''' Sends the ticket to the full order dialog. The controls are copied into action 0 as in
    ''' SubmitTicket, except that the time type is always Day here. DisableTicket clears
    ''' moOrderTicketSubmit, but the local oOrderSubmit still holds the order, so the dialog
    ''' receives it.
    ''' </summary>
    Private Sub bbTicket_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bbTicket.Click
        If moOrderTicketSubmit IsNot Nothing AndAlso moOrderTicketSubmit.Count > 0 AndAlso Me.pnlTicket.Visible = True Then
            Dim oOrderSubmit As OrderSubmit = moOrderTicketSubmit
            Dim oAction As OrderSubmitAction = oOrderSubmit(0)
            oAction.PriceType = PriceType.Limit
            oAction.TimeType = TimeType.Day
            oAction.LimitPrice = Me.numPrice.ValueAsPrice

            oAction.Volume = CInt(Me.numVol.Value.GetValueOrDefault)
            oAction.Account = GetTicketAccount()

            Me.DisableTicket()
            GlobalCore.NewOrderDialog(oOrderSubmit, False)

        End If
    End Sub

    ''' <summary>
    ''' Element 2 of the row's value array is the key for finding its grid row. An unknown key adds
    ''' a row, and a known one updates it in place, so repeated updates never duplicate rows.
    ''' </summary>
    Private Sub OnMarketUpdate(ByVal poOptionGridRow As OptionGridRow2)
        Try
            Dim oValues As Object() = poOptionGridRow.ToArray
            Dim oRow As T4Grid.GridRow = Me.pgMarkets.FindRow(oValues(2))
            If oRow Is Nothing Then  'create a new row
                oRow = Me.pgMarkets.AddRow(oValues)
            Else
                Me.pgMarkets.UpdateRow(oRow, oValues)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same find-or-add path as OnMarketUpdate, so loading a market that already has a
    ''' row only refreshes it.
    ''' </summary>
    Private Sub OnMarketLoaded(ByVal poOptionGridRow As OptionGridRow2)
        Try
            Dim oValues As Object() = poOptionGridRow.ToArray
            Dim oRow As T4Grid.GridRow = Me.pgMarkets.FindRow(oValues(2))
            If oRow Is Nothing Then  'create a new row
                oRow = Me.pgMarkets.AddRow(oValues)
            Else
                Me.pgMarkets.UpdateRow(oRow, oValues)
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Captions and tooltips come from the resource manager keyed by this type, and label captions
    ''' use the ControlCaption format type.
    ''' </summary>
    Protected Sub InitializeScreenText()
        Me.mnuTradeMarket.Text = ResourceManager.GetResourceString(Me.GetType(), "Trade Contract")
        Me.mnuChart.Text = ResourceManager.GetResourceString(Me.GetType(), "Chart")
        Me.mnuMarketHistory.Text = ResourceManager.GetResourceString(Me.GetType(), "Market History")
        Me.mnuCopyDDELink.Text = ResourceManager.GetResourceString(Me.GetType(), "Copy DDE Link")

        Me.bbSubmit.Text = ResourceManager.GetResourceString(Me.GetType(), "Submit")
        Me.bbCancel.Text = ResourceManager.GetResourceString(Me.GetType(), "Cancel")
        Me.bbTicket.Text = ResourceManager.GetResourceString(Me.GetType(), "TKT")

        Me.cbkGTC.Text = ResourceManager.GetResourceString(Me.GetType(), "GTC", ResourceStringFormatType.ControlCaption)
        Me.lblTktAccount.Text = ResourceManager.GetResourceString(Me.GetType(), "Acct", ResourceStringFormatType.ControlCaption)
        Me.lblTktLimitPrice.Text = ResourceManager.GetResourceString(Me.GetType(), "Limit", ResourceStringFormatType.ControlCaption)
        Me.lblTktVolume.Text = ResourceManager.GetResourceString(Me.GetType(), "Vol", ResourceStringFormatType.ControlCaption)

        Me.ttTips.SetToolTip(Me.bbSubmit, ResourceManager.GetResourceString(Me.GetType(), "Submit"))
        Me.ttTips.SetToolTip(Me.bbCancel, ResourceManager.GetResourceString(Me.GetType(), "Cancel"))
        Me.ttTips.SetToolTip(Me.bbTicket, ResourceManager.GetResourceString(Me.GetType(), "Order Ticket"))
        Me.ttTips.SetToolTip(Me.numLeftVolume, ResourceManager.GetResourceString(Me.GetType(), "Left Click Volume"))

        Me.tsbProperties.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Properties") : Me.tsbProperties.AutoToolTip = True
        Me.ttTips.SetToolTip(Me.cboAccount, ResourceManager.GetResourceString(Me.GetType(), "Account"))
        Me.tsbDDE.ToolTipText = ResourceManager.GetResourceString(Me.GetType(), "Copy DDE links to the clipboard") : Me.tsbDDE.AutoToolTip = True

    End Sub

    ''' <summary>
    ''' Clears both selection and focused row, then repaints so no stale highlight remains.
    ''' </summary>
    Public Sub ClearSelection()
        Try
            If Me.pgMarkets IsNot Nothing Then
                Me.pgMarkets.ClearSelection()
                Me.pgMarkets.ClearFocus()

                Me.pgMarkets.Refresh()

            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

    End Sub

    ''' <summary>
    ''' Keeps the header controls as tall as TabPicker1. pnlOrderControls also adds its vertical
    ''' padding; for example, a tab height of 24 with padding of 2 top and 2 bottom gives 28. Each
    ''' height is set only when it differs.
    ''' </summary>
    Private Sub TabPicker1_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabPicker1.SizeChanged
        If Me.pnlHeader.Height <> Me.TabPicker1.Height Then
            Me.pnlHeader.Height = Me.TabPicker1.Height
        End If

        If Me.pnlOrderControls.Height <> Me.TabPicker1.Height + Me.pnlOrderControls.Padding.Top + Me.pnlOrderControls.Padding.Bottom Then
            Me.pnlOrderControls.Height = Me.TabPicker1.Height + Me.pnlOrderControls.Padding.Top + Me.pnlOrderControls.Padding.Bottom
        End If

        If Me.wsbNew.Height <> Me.TabPicker1.Height Then
            Me.wsbNew.Height = Me.TabPicker1.Height
        End If

        If Me.tsbProperties.Height <> Me.TabPicker1.Height Then
            Me.tsbProperties.Height = Me.TabPicker1.Height
        End If

        If Me.tsbDDE.Height <> Me.TabPicker1.Height Then
            Me.tsbDDE.Height = Me.TabPicker1.Height
        End If

        If Me.tssbTools.Height <> Me.TabPicker1.Height Then
            Me.tssbTools.Height = Me.TabPicker1.Height
        End If
    End Sub

    ''' <summary>
    ''' The tab's Tag is taken as an Integer and passed to DisplayMarkets. Tabs without a Tag are
    ''' ignored, and a Tag that cannot be converted throws, which is traced.
    ''' </summary>
    Private Sub TabPicker1_TabSelected(ByVal sender As Object, ByVal e As T4Controls.Controls.TabSelectedEventArgs) Handles TabPicker1.TabSelected
        Try
            If e.SelectedTab.Tag IsNot Nothing Then
                If Not Me.wsbNew.Enabled Then Me.wsbNew.Enabled = True
                Me.DisplayMarkets(CType(e.SelectedTab.Tag, Integer))
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

End Class
End Namespace
