Imports DALLEDEX.APIPlus

''' <summary>
''' The ticket's behaviour: bound to a ContractPosition, the price pickers follow the best bid and
''' offer while tracking is on; the buttons raise SubmitOrder / PullAllOrders for the window to
''' act on, and Revise sends the order being revised at the picker's price.
''' </summary>
Partial Public Class ContractTicket

    Private moBuyRevise As OrderRevise
    Private moBuyReviseOrder As Order
    Private moSellReviseOrder As Order

#Region " Position "

    Public Sub Init(ByVal poContractPosition As ContractPosition)
        DeregisterContractPositionEvents()
        moContractPosition = poContractPosition
        RegisterContractPositionEvents()
        UpdateMarket()
    End Sub

    Private Sub RegisterContractPositionEvents()
        If moContractPosition Is Nothing OrElse mbContractPositionRegistered Then Return
        AddHandler moContractPosition.MarketChanged, AddressOf moContractPosition_MarketChanged
        AddHandler moContractPosition.Loaded, AddressOf UpdateMarket
        mbContractPositionRegistered = True
    End Sub

    Private Sub DeregisterContractPositionEvents()
        If moContractPosition Is Nothing OrElse Not mbContractPositionRegistered Then Return
        RemoveHandler moContractPosition.MarketChanged, AddressOf moContractPosition_MarketChanged
        RemoveHandler moContractPosition.Loaded, AddressOf UpdateMarket
        mbContractPositionRegistered = False
    End Sub

    Private Sub moContractPosition_MarketChanged(ByVal poCenterPrice As Price?)
        UpdateMarket()
    End Sub

    Private Function Market() As Market
        If moContractPosition Is Nothing Then Return Nothing
        Return moContractPosition.Market
    End Function

    Private Sub UpdateMarket()
        If Me.InvokeRequired Then
            GUIInvoke(Me, New MethodInvoker(AddressOf UpdateMarket), Nothing, False)
            Return
        End If
        npBuyPrice.Market = Market()
        npSellPrice.Market = Market()
        If mbResetPriceTracking Then
            bcbBuyTrack.Checked = True
            bcbSellTrack.Checked = True
        End If
        TrackPrices()
    End Sub

    ''' <summary>Puts the best bid / best offer into the pickers whose tracking is on.</summary>
    Public Sub TrackPrices()
        Dim loMarket As Market = Market()
        If loMarket Is Nothing Then Return
        Dim loDepth As MarketDepth = loMarket.GetDepth()
        If loDepth Is Nothing Then Return
        If bcbBuyTrack.Checked AndAlso Not loDepth.BestBid.IsEmpty Then
            npBuyPrice.ValueAsPrice = loDepth.BestBid.Price
            RaiseEvent BidPriceChanged(npBuyPrice.ValueAsPrice)
        End If
        If bcbSellTrack.Checked AndAlso Not loDepth.BestOffer.IsEmpty Then
            npSellPrice.ValueAsPrice = loDepth.BestOffer.Price
            RaiseEvent OfferPriceChanged(npSellPrice.ValueAsPrice)
        End If
    End Sub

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
        For Each loGrid As DALLEDEX.T4Grid.T4Grid In New DALLEDEX.T4Grid.T4Grid() {flxBuyWorking, flxSellWorking}
            loGrid.Visible = mbShowWorkingOrders
        Next
    End Sub

    Private Sub AddHandlers()
        For Each loButton As BetterButton2 In New BetterButton2() {bbBuy1, bbBuy2, bbBuy3, bbBuy4, bbBuy5, bbBuy6,
                                                                    bbSell1, bbSell2, bbSell3, bbSell4, bbSell5, bbSell6}
            AddHandler loButton.MouseUp, AddressOf VolumeButton_MouseUp
        Next
        UpdateVolumeButtons()
    End Sub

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
        For i As Integer = 0 To 5
            loBuys(i).Tag = TradeVolume(i + 1)
            loBuys(i).Text = TradeVolume(i + 1).ToString()
            loSells(i).Tag = TradeVolume(i + 1)
            loSells(i).Text = TradeVolume(i + 1).ToString()
        Next
    End Sub

#End Region

#Region " Buttons "

    ''' <summary>The twelve preset-volume buttons: that volume at the side's picker price.</summary>
    Private Sub VolumeButton_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim loButton As BetterButton2 = CType(sender, BetterButton2)
        Dim lbBuy As Boolean = loButton.Name.StartsWith("bbBuy")
        If lbBuy Then
            RaiseEvent SubmitOrder(BuySell.Buy, npBuyPrice.ValueAsPrice, e.Button, CInt(loButton.Tag))
        Else
            RaiseEvent SubmitOrder(BuySell.Sell, npSellPrice.ValueAsPrice, e.Button, CInt(loButton.Tag))
        End If
    End Sub

    ''' <summary>Buy / Sell at the picker price; volume 0 leaves the volume to the window.</summary>
    Private Sub bbBuy_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles bbBuy.MouseUp
        RaiseEvent SubmitOrder(BuySell.Buy, npBuyPrice.ValueAsPrice, e.Button, 0)
    End Sub

    Private Sub bbSell_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles bbSell.MouseUp
        RaiseEvent SubmitOrder(BuySell.Sell, npSellPrice.ValueAsPrice, e.Button, 0)
    End Sub

    Private Sub bbBuyHitOffer_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles bbBuyHitOffer.MouseUp
        Dim loPrice As Price? = BestPrice(BuySell.Sell)
        If loPrice.HasValue Then RaiseEvent SubmitOrder(BuySell.Buy, loPrice, e.Button, 0)
    End Sub

    Private Sub bbSellHitBid_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles bbSellHitBid.MouseUp
        Dim loPrice As Price? = BestPrice(BuySell.Buy)
        If loPrice.HasValue Then RaiseEvent SubmitOrder(BuySell.Sell, loPrice, e.Button, 0)
    End Sub

    Private Sub bbBuyJoinBid_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles bbBuyJoinBid.MouseUp
        Dim loPrice As Price? = BestPrice(BuySell.Buy)
        If loPrice.HasValue Then RaiseEvent SubmitOrder(BuySell.Buy, loPrice, e.Button, 0)
    End Sub

    Private Sub bbSellJoinOffer_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles bbSellJoinOffer.MouseUp
        Dim loPrice As Price? = BestPrice(BuySell.Sell)
        If loPrice.HasValue Then RaiseEvent SubmitOrder(BuySell.Sell, loPrice, e.Button, 0)
    End Sub

    Private Sub bbBuyPull_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles bbBuyPull.MouseUp, bbBuyPull2.MouseUp
        RaiseEvent PullAllOrders(BuySell.Buy, e.Button)
    End Sub

    Private Sub bbSellPull_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles bbSellPull.MouseUp, bbSellPull2.MouseUp
        RaiseEvent PullAllOrders(BuySell.Sell, e.Button)
    End Sub

    Private Sub bcbBuyTrack_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles bcbBuyTrack.CheckedChanged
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

    Private Sub UpdateReviseButtons()
        bbBuyRevise.Visible = moBuyReviseOrder IsNot Nothing
        bbBuyReviseCancel.Visible = moBuyReviseOrder IsNot Nothing
        bbSellRevise.Visible = moSellReviseOrder IsNot Nothing
        bbSellReviseCancel.Visible = moSellReviseOrder IsNot Nothing
    End Sub

    Private Sub bbBuyRevise_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bbBuyRevise.Click
        moBuyRevise = SendRevise(moBuyReviseOrder, npBuyPrice.ValueAsPrice)
        moBuyReviseOrder = Nothing
        UpdateReviseButtons()
    End Sub

    Private Sub bbSellRevise_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bbSellRevise.Click
        moSellRevise = SendRevise(moSellReviseOrder, npSellPrice.ValueAsPrice)
        moSellReviseOrder = Nothing
        UpdateReviseButtons()
    End Sub

    Private Sub bbBuyReviseCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bbBuyReviseCancel.Click
        moBuyReviseOrder = Nothing
        bcbBuyTrack.Checked = True
        UpdateReviseButtons()
    End Sub

    Private Sub bbSellReviseCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles bbSellReviseCancel.Click
        moSellReviseOrder = Nothing
        bcbSellTrack.Checked = True
        UpdateReviseButtons()
    End Sub

    ''' <summary>Sends the order's revision to the new limit price through 012's OrderRevise.</summary>
    Private Function SendRevise(ByVal poOrder As Order, ByVal poPrice As Price?) As OrderRevise
        If poOrder Is Nothing OrElse Not poPrice.HasValue Then Return Nothing
        Dim loRevise As OrderRevise = GlobalCore.Host.AccountData.OrderRevise()
        loRevise.Add(poOrder, poOrder.CurrentVolume, poPrice, poOrder.CurrentStopPrice, poOrder.TrailPrice, poOrder.Activation, poOrder.CurrentMaxShow, 0)
        GlobalCore.ReviseOrder(ParentForm, loRevise, Rectangle.Empty, Nothing, Font, poOrder.BuySell = BuySell.Sell, False, TradeConfirm.None)
        Return loRevise
    End Function

#End Region

#Region " Settings "

    Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings
        If poNode Is Nothing Then Return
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
        If poNode Is Nothing Then Return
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
