Imports DALLEDEX.APIPlus

''' <summary>
''' The ticket's behaviour: bound to a ContractPosition, the price pickers follow the best bid and
''' offer while tracking is on; the buttons raise SubmitOrder / PullAllOrders for the window to
''' act on, and Revise sends the order being revised at the picker's price. The working grids list
''' the position's working buys and sells; a click on one raises WorkingOrder (on an order's row)
''' or WorkingOrders (elsewhere in the grid: all of that side) and the ticket's MouseUp.
''' </summary>
Partial Public Class ContractTicket

    ''' <summary>
    ''' Holds the OrderRevise that the last buy-side Revise press got back from SendRevise. It is
    ''' Nothing when that press had no order or no picker price.
    ''' </summary>
    Private moBuyRevise As OrderRevise
    ''' <summary>
    ''' The buy order being revised. While it is set, Revise and X take the place of Buy and the
    ''' first buy pull, and the next Revise press sends this order.
    ''' </summary>
    Private moBuyReviseOrder As Order
    ''' <summary>
    ''' The sell order being revised. It works like moBuyReviseOrder, but for the sell picker and
    ''' the sell buttons.
    ''' </summary>
    Private moSellReviseOrder As Order

#Region " Position "

    ''' <summary>
    ''' Deregisters before the field is replaced, so handlers are removed from the old position and
    ''' not left on it. It then registers on the new one and refreshes the pickers, tracking and
    ''' grids at once, without waiting for a market event. Passing Nothing unbinds the ticket:
    ''' registering returns early, Market() gives Nothing and the grids are emptied.
    ''' </summary>
    Public Sub Init(ByVal poContractPosition As ContractPosition)
        DeregisterContractPositionEvents()
        moContractPosition = poContractPosition
        RegisterContractPositionEvents()
        UpdateMarket()
    End Sub

    Private Sub RegisterContractPositionEvents()
        ' The registered flag keeps each handler from being added twice, which would run every
        ' handler twice per event. DeregisterContractPositionEvents tests the same flag, so the
        ' two methods must stay paired.
        If moContractPosition Is Nothing OrElse mbContractPositionRegistered Then Return
        AddHandler moContractPosition.MarketChanged, AddressOf moContractPosition_MarketChanged
        AddHandler moContractPosition.Loaded, AddressOf UpdateMarket
        AddHandler moContractPosition.MarketDepthUpdate, AddressOf moContractPosition_MarketDepthUpdate
        AddHandler moContractPosition.WorkingRefresh, AddressOf UpdateWorkingOrders
        AddHandler moContractPosition.AccountChanged, AddressOf UpdateWorkingOrders
        AddHandler moContractPosition.WorkingUpdate, AddressOf moContractPosition_WorkingUpdate
        mbContractPositionRegistered = True
    End Sub

    Private Sub DeregisterContractPositionEvents()
        ' Must run while moContractPosition is still the position the handlers were added to. This
        ' is why Init calls it before assigning the new position.
        If moContractPosition Is Nothing OrElse Not mbContractPositionRegistered Then Return
        RemoveHandler moContractPosition.MarketChanged, AddressOf moContractPosition_MarketChanged
        RemoveHandler moContractPosition.Loaded, AddressOf UpdateMarket
        RemoveHandler moContractPosition.MarketDepthUpdate, AddressOf moContractPosition_MarketDepthUpdate
        RemoveHandler moContractPosition.WorkingRefresh, AddressOf UpdateWorkingOrders
        RemoveHandler moContractPosition.AccountChanged, AddressOf UpdateWorkingOrders
        RemoveHandler moContractPosition.WorkingUpdate, AddressOf moContractPosition_WorkingUpdate
        mbContractPositionRegistered = False
    End Sub

    ''' <summary>
    ''' The centre price is not used; any market change leads to a full refresh.
    ''' </summary>
    Private Sub moContractPosition_MarketChanged(ByVal poCenterPrice As Price?)
        UpdateMarket()
    End Sub

    Private Function Market() As Market
        ' An unbound ticket yields Nothing here. TrackPrices, BestPrice and the pickers then do
        ' nothing, or show no market.
        If moContractPosition Is Nothing Then Return Nothing
        Return moContractPosition.Market
    End Function

    Private Sub UpdateMarket()
        ' Position events can arrive off the UI thread. The method re-posts itself through
        ' GUIInvoke and returns, so the control work below runs only on the UI thread.
        If Me.InvokeRequired Then
            GUIInvoke(Me, New MethodInvoker(AddressOf UpdateMarket), Nothing, False)
            Return
        End If
        npBuyPrice.Market = Market()
        npSellPrice.Market = Market()
        ' With reset on, every refresh (Init, Loaded, MarketChanged) turns tracking back on for
        ' both sides, which also undoes the tracking stop made by BeginRevise. A change of Checked
        ' runs the CheckedChanged handlers, which track at once.
        If mbResetPriceTracking Then
            bcbBuyTrack.Checked = True
            bcbSellTrack.Checked = True
        End If
        ' Tracking runs before the grids are rebuilt, and UpdateWorkingOrders reads Market() for
        ' its price cells.
        TrackPrices()
        UpdateWorkingOrders()
    End Sub

    ''' <summary>The pickers that track follow the book.</summary>
    Private Sub moContractPosition_MarketDepthUpdate(ByVal poDepth As MarketDepth)
        ' TrackPrices has no InvokeRequired check of its own, so this handler always marshals
        ' through GUIInvoke. The depth argument is ignored; TrackPrices fetches the depth again
        ' from the market.
        GUIInvoke(Me, New MethodInvoker(AddressOf TrackPrices), Nothing, False)
    End Sub

    ''' <summary>
    ''' The per-price updates are ignored, and both grids are rebuilt whole.
    ''' </summary>
    Private Sub moContractPosition_WorkingUpdate(ByVal poTicks As PositionWorkingOrders.PriceUpdates)
        UpdateWorkingOrders()
    End Sub

    ''' <summary>The working grids: one row a working order of the position, buys and sells apart.</summary>
    Private Sub UpdateWorkingOrders()
        ' Marshals to the UI thread in the same way as UpdateMarket.
        If Me.InvokeRequired Then
            GUIInvoke(Me, New MethodInvoker(AddressOf UpdateWorkingOrders), Nothing, False)
            Return
        End If
        ' The grids are cleared before the null check, so an unbound ticket, or a position without
        ' working orders, shows empty grids and not stale rows.
        flxBuyWorking.ClearRows()
        flxSellWorking.ClearRows()
        If moContractPosition Is Nothing OrElse moContractPosition.WorkingOrders Is Nothing Then Return
        ' The host's read lock is held for the whole walk over the working orders. The Finally
        ' releases it even if adding a row throws.
        GlobalCore.Host.EnterReadLock("ContractTicket::UpdateWorkingOrders", -1)
        Try
            For Each loLevel As PriceOrders In moContractPosition.WorkingOrders
                ' Buys come first, then sells, for each price level. Each order goes to a grid by
                ' its own Order.BuySell, not by the list it came from.
                For Each loOrder As PriceOrder In loLevel.Buys.Concat(loLevel.Sells)
                    Dim loGrid As DALLEDEX.T4Grid.T4Grid = If(loOrder.Order.BuySell = BuySell.Buy, flxBuyWorking, flxSellWorking)
                    ' The value order must match the GridData indexes that InitializeGrids sets as
                    ' each column's DataIndex: UniqueID, Working, Price, SubmitTime. The price is
                    ' wrapped in OrderBook.NumericSortString together with the market.
                    loGrid.AddRow(New Object() {loOrder.Order.UniqueID, loOrder.WorkingVolume, New OrderBook.NumericSortString(loOrder.Price, Market()), loOrder.Order.SubmitTime})
                Next
            Next
        Finally
            GlobalCore.Host.ExitLock("ContractTicket::UpdateWorkingOrders")
        End Try
    End Sub

    ''' <summary>Puts the best bid / best offer into the pickers whose tracking is on.</summary>
    Public Sub TrackPrices()
        ' Returns without change when the ticket is unbound or the market has no depth. A side is
        ' updated only if its box is checked and its best level is not empty, so an empty side
        ' keeps the last price shown.
        Dim loMarket As Market = Market()
        If loMarket Is Nothing Then Return
        Dim loDepth As MarketDepth = loMarket.GetDepth()
        If loDepth Is Nothing Then Return
        If bcbBuyTrack.Checked AndAlso Not loDepth.BestBid.IsEmpty Then
            npBuyPrice.ValueAsPrice = loDepth.BestBid.Price
        End If
        If bcbSellTrack.Checked AndAlso Not loDepth.BestOffer.IsEmpty Then
            npSellPrice.ValueAsPrice = loDepth.BestOffer.Price
        End If
    End Sub

    ''' <summary>
    ''' The argument names the side of the book, not the side of the order: Buy reads the best bid
    ''' and Sell the best offer. It returns Nothing when the ticket is unbound, there is no depth,
    ''' or that level is empty.
    ''' </summary>
    Private Function BestPrice(ByVal penBuySell As BuySell) As Price?
        Dim loMarket As Market = Market()
        If loMarket Is Nothing Then Return Nothing
        Dim loDepth As MarketDepth = loMarket.GetDepth()
        If loDepth Is Nothing Then Return Nothing
        Dim loBest As PriceVolume = If(penBuySell = BuySell.Buy, loDepth.BestBid, loDepth.BestOffer)
        If loBest.IsEmpty Then Return Nothing
        Return loBest.Price
    End Function

#End Region

#Region " Set up "

    Private Sub InitializeGrids()
        ' This runs on each ApplyConfig and LoadSettings. Visibility is set every time, but
        ' columns are added only while a grid has none, so loading settings again does not
        ' duplicate them.
        For Each loGrid As DALLEDEX.T4Grid.T4Grid In New DALLEDEX.T4Grid.T4Grid() {flxBuyWorking, flxSellWorking}
            loGrid.Visible = mbShowWorkingOrders
            If loGrid.Columns.Count > 0 Then Continue For
            loGrid.SetFindDataIndex(GridData.UniqueID)
            ' UniqueID and SubmitTime have width 0 and stay hidden. UniqueID is still in each
            ' row's data, and flxWorking_MouseUp uses it to identify the order.
            AddWorkingColumn(loGrid, GridData.UniqueID, "UniqueID", "Unique ID", 0)
            AddWorkingColumn(loGrid, GridData.Working, "Working", "Vol", 32)
            AddWorkingColumn(loGrid, GridData.Price, "Price", "Price", 72)
            AddWorkingColumn(loGrid, GridData.SubmitTime, "SubmitTime", "Submit Time", 0)
        Next
    End Sub

    ''' <summary>A column of the working grids; width 0 keeps it hidden.</summary>
    Private Sub AddWorkingColumn(ByVal poGrid As DALLEDEX.T4Grid.T4Grid, ByVal piIndex As Integer, ByVal psName As String, ByVal psCaption As String, ByVal piWidth As Integer)
        ' The caption is looked up as a resource of the ticket's type. The name is the key that
        ' flxWorking_MouseUp uses to find the "Price" column.
        Dim loColumn As DALLEDEX.T4Grid.GridColumn = poGrid.AddColumn(psName, ResourceManager.GetResourceString(Me.GetType(), psCaption))
        loColumn.DataIndex = piIndex
        loColumn.Visible = piWidth > 0
        If piWidth > 0 Then loColumn.Width = piWidth
    End Sub

    ''' <summary>
    ''' Adds both MouseDown and MouseUp to each of the 22 trade buttons, and the mode decides which
    ''' of the two acts. A second call would add the handlers again, so each press would act twice.
    ''' The Revise and X buttons are wired through their own Handles clauses.
    ''' </summary>
    Private Sub AddHandlers()
        For Each loButton As BetterButton2 In New BetterButton2() {bbBuy1, bbBuy2, bbBuy3, bbBuy4, bbBuy5, bbBuy6,
                                                                    bbSell1, bbSell2, bbSell3, bbSell4, bbSell5, bbSell6,
                                                                    bbBuy, bbSell, bbBuyHitOffer, bbSellHitBid, bbBuyJoinBid, bbSellJoinOffer,
                                                                    bbBuyPull, bbBuyPull2, bbSellPull, bbSellPull2}
            AddHandler loButton.MouseDown, AddressOf TradeButton_MouseDown
            AddHandler loButton.MouseUp, AddressOf TradeButton_MouseUp
        Next
        UpdateVolumeButtons()
        UpdateReviseButtons()
    End Sub

    ''' <summary>
    ''' Indexes 1 to 5 map to their own fields. Any other value, including 0 or 7, returns the sixth
    ''' volume.
    ''' </summary>
    Private Function TradeVolume(ByVal piIndex As Integer) As Integer
        Select Case piIndex
            Case 1 : Return miTradeVolume1
            Case 2 : Return miTradeVolume2
            Case 3 : Return miTradeVolume3
            Case 4 : Return miTradeVolume4
            Case 5 : Return miTradeVolume5
            Case Else : Return miTradeVolume6
        End Select
    End Function

    Private Sub UpdateVolumeButtons()
        Dim loBuys() As BetterButton2 = {bbBuy1, bbBuy2, bbBuy3, bbBuy4, bbBuy5, bbBuy6}
        Dim loSells() As BetterButton2 = {bbSell1, bbSell2, bbSell3, bbSell4, bbSell5, bbSell6}
        ' Button i shows volume i + 1, and both sides share the same six volumes. Tag holds the
        ' Integer that TradeButton reads back with CInt.
        For i As Integer = 0 To 5
            loBuys(i).Tag = TradeVolume(i + 1)
            loBuys(i).Text = TradeVolume(i + 1).ToString()
            loSells(i).Tag = TradeVolume(i + 1)
            loSells(i).Text = TradeVolume(i + 1).ToString()
        Next
    End Sub

#End Region

#Region " Buttons "

    ''' <summary>
    ''' A trade button acts as it goes down when mouse-down trading is on (read as it is pressed),
    ''' else as it comes up: one press, one action.
    ''' </summary>
    Private Sub TradeButton_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' The setting is read again on each press and kept in mbMouseDownTrading, so the matching
        ' MouseUp uses the same mode. If the setting changed between press and release, reading it
        ' again there could trade twice or not at all.
        mbMouseDownTrading = APIPlus.Settings.MouseDownTrading
        If mbMouseDownTrading Then TradeButton(CType(sender, BetterButton2), e.Button)
    End Sub

    Private Sub TradeButton_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        If Not mbMouseDownTrading Then TradeButton(CType(sender, BetterButton2), e.Button)
    End Sub

    ''' <summary>
    ''' The preset volumes: that volume at the side's picker price; Buy / Sell: the picker price,
    ''' volume 0 leaving the volume to the window; Hit Offer / Join Offer: the best offer, Hit Bid /
    ''' Join Bid: the best bid; the pulls: all the side's working orders.
    ''' </summary>
    Private Sub TradeButton(ByVal poButton As BetterButton2, ByVal penButton As MouseButtons)
        ' The side comes from the name prefix. Every buy control, pulls and hit/join included,
        ' starts with "bbBuy", and everything else counts as Sell, so renaming a button changes
        ' its side.
        Dim leSide As BuySell = If(poButton.Name.StartsWith("bbBuy"), BuySell.Buy, BuySell.Sell)
        Dim loPicker As NumPicker2 = If(leSide = BuySell.Buy, npBuyPrice, npSellPrice)
        ' Cases match exact control names. The preset buttons bbBuy1 to bbSell6 fall through to
        ' Case Else.
        Select Case poButton.Name
            Case "bbBuyPull", "bbBuyPull2", "bbSellPull", "bbSellPull2"
                RaiseEvent PullAllOrders(leSide, penButton)
            Case "bbBuy", "bbSell"
                RaiseEvent SubmitOrder(leSide, loPicker.ValueAsPrice, penButton, 0)
            Case "bbBuyHitOffer", "bbSellHitBid", "bbBuyJoinBid", "bbSellJoinOffer"
                ' A name ending in "Offer" reads the best offer, otherwise the best bid. For
                ' example, bbSellJoinOffer gives side Sell at the best offer, and bbBuyJoinBid
                ' gives side Buy at the best bid. If that book side is empty, no order is raised.
                Dim loPrice As Price? = BestPrice(If(poButton.Name.EndsWith("Offer"), BuySell.Sell, BuySell.Buy))
                If loPrice.HasValue Then RaiseEvent SubmitOrder(leSide, loPrice, penButton, 0)
            Case Else
                ' Tag holds the volume set by UpdateVolumeButtons. For example, bbSell3 with
                ' miTradeVolume3 = 5 raises SubmitOrder(Sell, sell picker price, button, 5).
                RaiseEvent SubmitOrder(leSide, loPicker.ValueAsPrice, penButton, CInt(poButton.Tag))
        End Select
    End Sub

    ''' <summary>A price typed, stepped or tracked into a picker is told as the bid / offer price.</summary>
    Private Sub npBuyPrice_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles npBuyPrice.TextChanged
        RaiseEvent BidPriceChanged(npBuyPrice.ValueAsPrice)
    End Sub

    Private Sub npSellPrice_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles npSellPrice.TextChanged
        RaiseEvent OfferPriceChanged(npSellPrice.ValueAsPrice)
    End Sub

    Private Sub bcbBuyTrack_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bcbBuyTrack.CheckedChanged
        ' Only turning tracking on acts: the picker snaps to the current best at once. Turning it
        ' off leaves the price where it is.
        If bcbBuyTrack.Checked Then TrackPrices()
    End Sub

    Private Sub bcbSellTrack_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bcbSellTrack.CheckedChanged
        If bcbSellTrack.Checked Then TrackPrices()
    End Sub

#End Region

#Region " Revise "

    ''' <summary>
    ''' Starts revising a working order: its side's picker takes the order's price, tracking stops
    ''' and Revise / X show until the revision is sent or cancelled.
    ''' </summary>
    Public Sub BeginRevise(ByVal poOrder As Order)
        ' Tracking is switched off before the price is set, so the next depth update cannot
        ' overwrite the order's limit price in the picker. A second call for the same side
        ' replaces the earlier order.
        If poOrder Is Nothing Then Return
        If poOrder.BuySell = BuySell.Buy Then
            moBuyReviseOrder = poOrder
            bcbBuyTrack.Checked = False
            npBuyPrice.ValueAsPrice = poOrder.CurrentLimitPrice
        Else
            moSellReviseOrder = poOrder
            bcbSellTrack.Checked = False
            npSellPrice.ValueAsPrice = poOrder.CurrentLimitPrice
        End If
        UpdateReviseButtons()
    End Sub

    ''' <summary>Revise and X stand where the side's Buy / Sell and pull stand, in their place while an order is revised.</summary>
    Private Sub UpdateReviseButtons()
        ' Only bbBuyPull and bbSellPull give way; bbBuyPull2 and bbSellPull2 stay visible during a
        ' revision.
        bbBuyRevise.Visible = moBuyReviseOrder IsNot Nothing
        bbBuyReviseCancel.Visible = moBuyReviseOrder IsNot Nothing
        bbBuy.Visible = moBuyReviseOrder Is Nothing
        bbBuyPull.Visible = moBuyReviseOrder Is Nothing
        bbSellRevise.Visible = moSellReviseOrder IsNot Nothing
        bbSellReviseCancel.Visible = moSellReviseOrder IsNot Nothing
        bbSell.Visible = moSellReviseOrder Is Nothing
        bbSellPull.Visible = moSellReviseOrder Is Nothing
    End Sub

    Private Sub bbBuyRevise_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles bbBuyRevise.MouseUp
        ' Sends the picker price as it stands at release. The revise order is cleared whether or
        ' not anything was sent (SendRevise returns Nothing when the picker has no price), and
        ' tracking stays off.
        moBuyRevise = SendRevise(moBuyReviseOrder, npBuyPrice.ValueAsPrice)
        moBuyReviseOrder = Nothing
        UpdateReviseButtons()
    End Sub

    Private Sub bbSellRevise_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles bbSellRevise.MouseUp
        moSellRevise = SendRevise(moSellReviseOrder, npSellPrice.ValueAsPrice)
        moSellReviseOrder = Nothing
        UpdateReviseButtons()
    End Sub

    Private Sub bbBuyReviseCancel_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles bbBuyReviseCancel.MouseUp
        ' Unlike Revise, cancel turns tracking back on. If tracking was off, CheckedChanged makes
        ' the picker jump back to the best bid.
        moBuyReviseOrder = Nothing
        bcbBuyTrack.Checked = True
        UpdateReviseButtons()
    End Sub

    Private Sub bbSellReviseCancel_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles bbSellReviseCancel.MouseUp
        moSellReviseOrder = Nothing
        bcbSellTrack.Checked = True
        UpdateReviseButtons()
    End Sub

    ''' <summary>Sends the order's revision to the new limit price through an OrderRevise.</summary>
    Private Function SendRevise(ByVal poOrder As Order, ByVal poPrice As Price?) As OrderRevise
        ' With no order, or no picker price, nothing is sent.
        If poOrder Is Nothing OrElse Not poPrice.HasValue Then Return Nothing
        Dim loRevise As OrderRevise = GlobalCore.Host.AccountData.OrderRevise()
        ' Only the limit price changes; volume, stop, trail, activation and max show are taken
        ' from the order's current values.
        loRevise.Add(poOrder, poOrder.CurrentVolume, poPrice, poOrder.CurrentStopPrice, poOrder.TrailPrice, poOrder.Activation, poOrder.CurrentMaxShow, 0)
        ' Passes True for a sell order and False for a buy.
        GlobalCore.ReviseOrder(ParentForm, loRevise, Rectangle.Empty, Nothing, Font, poOrder.BuySell = BuySell.Sell, False, TradeConfirm.None)
        Return loRevise
    End Function

#End Region

#Region " Working grids "

    ''' <summary>Each row in its side's order colour.</summary>
    Private Sub flxWorking_CustomRowStyle(ByVal sender As Object, ByVal e As DALLEDEX.T4Grid.CustomRowStyleEventArgs) Handles flxBuyWorking.CustomRowStyle, flxSellWorking.CustomRowStyle
        ' The colour depends on which grid raised the event, not on the row's order.
        e.Style.ForeColor = If(sender Is flxBuyWorking, Theme.Instance.Styles.BuyOrderDisplay.FontColor, Theme.Instance.Styles.SellOrderDisplay.FontColor)
    End Sub

    ''' <summary>The press is kept so the release acts only where it went down.</summary>
    Private Sub flxWorking_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles flxBuyWorking.MouseDown, flxSellWorking.MouseDown
        ' One field serves both grids. A press on one grid and a release on the other are still
        ' compared, and the release grid decides the side.
        moMouseDownHitTest = CType(sender, DALLEDEX.T4Grid.T4Grid).ComputeHitInfo(e.Location)
    End Sub

    ''' <summary>
    ''' Released on the order's row it was pressed on: WorkingOrder with the screen rectangle of the
    ''' order's price; on the grid below its rows: WorkingOrders for all of the side's orders. The
    ''' release goes on as the ticket's MouseUp.
    ''' </summary>
    Private Sub flxWorking_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles flxBuyWorking.MouseUp, flxSellWorking.MouseUp
        Dim loGrid As DALLEDEX.T4Grid.T4Grid = CType(sender, DALLEDEX.T4Grid.T4Grid)
        Dim loHit As DALLEDEX.T4Grid.HitInfo = loGrid.ComputeHitInfo(e.Location)
        Dim loDown As DALLEDEX.T4Grid.HitInfo = moMouseDownHitTest
        ' Cleared before the checks, so a press is used by one release only and never pairs with a
        ' later one.
        moMouseDownHitTest = Nothing
        ' A press or release on a column header raises neither event.
        If loDown IsNot Nothing AndAlso Not loHit.InColumnHeader AndAlso Not loDown.InColumnHeader Then
            ' Press and release both outside any row means all of the releasing grid's side.
            If loHit.Row Is Nothing AndAlso loDown.Row Is Nothing Then
                RaiseEvent WorkingOrders(If(loGrid Is flxBuyWorking, BuySell.Buy, BuySell.Sell), Nothing, e.Button)
            ElseIf loHit.Row IsNot Nothing AndAlso loDown.Row IsNot Nothing AndAlso Equals(loHit.Row(GridData.UniqueID), loDown.Row(GridData.UniqueID)) Then
                ' "Price" is the column name given in InitializeGrids, and the cell rectangle is
                ' converted to screen coordinates.
                Dim loPriceRect As Rectangle = loGrid.RectangleToScreen(loGrid.GetCellRect(loHit.Row, loGrid.Columns("Price")))
                RaiseEvent WorkingOrder(CStr(loHit.Row(GridData.UniqueID)), e.Button, loPriceRect)
            End If
        End If
        ' Raised on every release, whether or not a working-order event was raised.
        RaiseEvent MouseUp(sender, e)
    End Sub

#End Region

#Region " Settings "

    ''' <summary>The window's Ticket settings: the six preset volumes, the working grids shown or not, price tracking reset.</summary>
    Public Sub ApplyConfig(ByVal poConfig As ContractWindow.Config.TicketConfig)
        ' Assigns the values, then refreshes the button captions and tags and the grid visibility,
        ' so the new settings show at once.
        miTradeVolume1 = poConfig.TradeVolume1
        miTradeVolume2 = poConfig.TradeVolume2
        miTradeVolume3 = poConfig.TradeVolume3
        miTradeVolume4 = poConfig.TradeVolume4
        miTradeVolume5 = poConfig.TradeVolume5
        miTradeVolume6 = poConfig.TradeVolume6
        mbShowWorkingOrders = poConfig.ShowWorkingOrders
        mbShowOrderSummary = poConfig.ShowOrderSummary
        mbResetPriceTracking = poConfig.ResetPriceTracking
        UpdateVolumeButtons()
        InitializeGrids()
    End Sub

    Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        If poNode Is Nothing Then Return
        ' Attribute names must match those LoadSettings reads back.
        SaveAttribute(poNode, "TV1", miTradeVolume1.ToString())
        SaveAttribute(poNode, "TV2", miTradeVolume2.ToString())
        SaveAttribute(poNode, "TV3", miTradeVolume3.ToString())
        SaveAttribute(poNode, "TV4", miTradeVolume4.ToString())
        SaveAttribute(poNode, "TV5", miTradeVolume5.ToString())
        SaveAttribute(poNode, "TV6", miTradeVolume6.ToString())
        SaveAttribute(poNode, "ShowWorking", mbShowWorkingOrders.ToString())
        SaveAttribute(poNode, "ResetTracking", mbResetPriceTracking.ToString())
    End Sub

    Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements ISettings.LoadSettings
        ' With no node, the current values and buttons stay as they are.
        If poNode Is Nothing Then Return
        ' A missing attribute falls back to its DEF_ default. Text that cannot convert makes CInt
        ' or CBool throw, which stops the load part way through.
        miTradeVolume1 = CInt(GetAttribute(poNode, "TV1", DEF_TRADEVOLUME1.ToString()))
        miTradeVolume2 = CInt(GetAttribute(poNode, "TV2", DEF_TRADEVOLUME2.ToString()))
        miTradeVolume3 = CInt(GetAttribute(poNode, "TV3", DEF_TRADEVOLUME3.ToString()))
        miTradeVolume4 = CInt(GetAttribute(poNode, "TV4", DEF_TRADEVOLUME4.ToString()))
        miTradeVolume5 = CInt(GetAttribute(poNode, "TV5", DEF_TRADEVOLUME5.ToString()))
        miTradeVolume6 = CInt(GetAttribute(poNode, "TV6", DEF_TRADEVOLUME6.ToString()))
        mbShowWorkingOrders = CBool(GetAttribute(poNode, "ShowWorking", DEF_SHOWWORKINGORDERS.ToString()))
        mbResetPriceTracking = CBool(GetAttribute(poNode, "ResetTracking", DEF_RESETPRICETRACKING.ToString()))
        UpdateVolumeButtons()
        InitializeGrids()
    End Sub

#End Region

End Class
