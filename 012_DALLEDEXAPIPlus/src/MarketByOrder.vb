' Keeps an order-by-order book for one market as an immutable value. Every Process call returns a
' new MarketByOrder and leaves the old one untouched, so callers must keep the returned instance.
' ProcessSnapshot rebuilds the orders dictionary and the bid and offer price levels from scratch,
' then replays any updates queued while a snapshot was awaited. ProcessUpdate checks each
' message's sequence against the last one seen, drops duplicates, and applies ADD, REMOVE and
' CLEAR entries to all three collections together. A sequence gap makes the returned book await a
' snapshot, so later updates are queued; ProcessReject resets the book to empty.
Imports System.Collections.Immutable


Public Class MarketByOrder

    Public ReadOnly Market As Market

    Public ReadOnly Property Time As DateTime

    Public ReadOnly Property Mode

    ''' <summary>
    ''' Orders keyed by OrderID; the same MBOOrder objects are also grouped by price in Bids or
    ''' Offers, and the Process methods change all three collections together.
    ''' </summary>
    Public ReadOnly Property Orders As ImmutableDictionary(Of ULong, MBOOrder)

    ''' <summary>
    ''' Bid price levels keyed by price; updates drop a level once its last order leaves, so only
    ''' levels holding orders are kept.
    ''' </summary>
    Public ReadOnly Property Bids As ImmutableDictionary(Of Price, MBOPriceLevel)

    Public ReadOnly Property Offers As ImmutableDictionary(Of Price, MBOPriceLevel)

    ' queue market by order messages received but snapshot message has not been received yet
    Private ReadOnly moUpdateQueue As ImmutableList(Of Messages.MsgMarketByOrderUpdate) = ImmutableList(Of Messages.MsgMarketByOrderUpdate).Empty

    ' flag to indicate if we are awaiting the arrival of market by order snapshot
    Private ReadOnly mbAwaitingSnapshot As Boolean

    ' sequence number of last message received
    Private miLastSequenceRecived As UInt64 = 0

    ''' <summary>
    ''' Starts a closed, empty book with last sequence 0 and no snapshot awaited, so a first update
    ''' with sequence 1 is applied directly while a higher first sequence counts as a gap.
    ''' </summary>
    Friend Sub New(poMarket As Market)
        Market = poMarket

        _Time = DateTime.MinValue
        _Mode = MarketMode.CLOSED
        _Orders = ImmutableDictionary(Of ULong, MBOOrder).Empty
        _Bids = ImmutableDictionary(Of Price, MBOPriceLevel).Empty
        _Offers = ImmutableDictionary(Of Price, MBOPriceLevel).Empty
    End Sub

    ''' <summary>
    ''' Builds each new state for the Process methods; the collections are passed in as they are,
    ''' and because they are immutable they can be shared between the old and new instances.
    ''' </summary>
    Private Sub New(poMarket As Market, pdtTime As DateTime, penMode As MarketMode, poOrders As ImmutableDictionary(Of ULong, MBOOrder), poBids As ImmutableDictionary(Of Price, MBOPriceLevel), poOffers As ImmutableDictionary(Of Price, MBOPriceLevel), pbAwaitingSnapshot As Boolean, piLastSequenceRecived As ULong, poUpdateQueue As ImmutableList(Of Messages.MsgMarketByOrderUpdate))
        Market = poMarket

        _Time = pdtTime
        _Mode = penMode
        _Orders = poOrders
        _Bids = poBids
        _Offers = poOffers
        mbAwaitingSnapshot = pbAwaitingSnapshot
        miLastSequenceRecived = piLastSequenceRecived
        moUpdateQueue = poUpdateQueue
    End Sub

    ''' <summary>
    ''' Replaces the whole book with the snapshot's orders, takes the snapshot's Time, Mode and
    ''' LastSequence, clears the awaiting flag, then replays queued updates on top.
    ''' </summary>
    Friend Function ProcessSnapshot(poMessage As Messages.MsgMarketByOrderSnapshot) As MarketByOrder
        Dim moOrders As ImmutableDictionary(Of ULong, MBOOrder) = ImmutableDictionary(Of ULong, MBOOrder).Empty
        Dim moBids As ImmutableDictionary(Of Price, MBOPriceLevel) = ImmutableDictionary(Of Price, MBOPriceLevel).Empty
        Dim moOffers As ImmutableDictionary(Of Price, MBOPriceLevel) = ImmutableDictionary(Of Price, MBOPriceLevel).Empty

        'add orders as is
        For Each o As Messages.MsgMarketByOrderSnapshot.Order In poMessage.Orders
            Dim oOrder As New MBOOrder(o)
            ' Add throws if the snapshot holds the same OrderID twice, since each pass creates a
            ' new MBOOrder that differs from the stored one.
            moOrders = moOrders.Add(o.OrderID, oOrder)

            'add order to the bids or offers
            If oOrder.BidOffer = BidOffer.BID Then
                Dim oPriceLevel As MBOPriceLevel = Nothing
                ' The first order at a price creates its level; later orders at that price go into
                ' that level, and the returned level is stored back because AddOrder gives a new
                ' instance.
                If moBids.TryGetValue(oOrder.Price, oPriceLevel) Then
                    oPriceLevel = oPriceLevel.AddOrder(oOrder)
                    moBids = moBids.SetItem(oOrder.Price, oPriceLevel)
                Else
                    oPriceLevel = New MBOPriceLevel(oOrder.Price)
                    oPriceLevel = oPriceLevel.AddOrder(oOrder)
                    moBids = moBids.Add(oOrder.Price, oPriceLevel)
                End If
            Else
                Dim oPriceLevel As MBOPriceLevel = Nothing
                ' Every side other than BID is grouped into the offers the same way.
                If moOffers.TryGetValue(oOrder.Price, oPriceLevel) Then
                    oPriceLevel = oPriceLevel.AddOrder(oOrder)
                    moOffers = moOffers.SetItem(oOrder.Price, oPriceLevel)
                Else
                    oPriceLevel = New MBOPriceLevel(oOrder.Price)
                    oPriceLevel = oPriceLevel.AddOrder(oOrder)
                    moOffers = moOffers.Add(oOrder.Price, oPriceLevel)
                End If
            End If
        Next


        ' The replay below reads this instance's queue; the new instance starts with an empty
        ' queue and no snapshot awaited.
        Dim oMBO As MarketByOrder = New MarketByOrder(
                Market,
                poMessage.Time,
                poMessage.Mode,
                moOrders,
                moBids,
                moOffers,
                False,
                poMessage.LastSequence,
                ImmutableList(Of Messages.MsgMarketByOrderUpdate).Empty)

        Tracing.InfoTrace($"MarketByOrder.ProcessSnapshot(), [{Market.MarketID}], LastSequence: {oMBO.miLastSequenceRecived}")

        ' apply orders queued when we were waiting for this snapshot
        Dim oMsgsInSeq = From msg As Messages.MsgMarketByOrderUpdate In moUpdateQueue
                         Order By msg.Sequence
        ' Queued messages are sorted by sequence, and only the next expected one is applied each
        ' time. For example, with LastSequence 100 and queued 104, 99, 101, 102: 99 is ignored,
        ' 101 and 102 are applied, and 104 is ignored because 103 never came.
        For Each oMsg As Messages.MsgMarketByOrderUpdate In oMsgsInSeq
            ' Filtering here keeps stale or gapped messages away from ProcessUpdate, where a gap
            ' would set the awaiting flag again.
            If (oMsg.Sequence = oMBO.miLastSequenceRecived + 1) Then
                Tracing.InfoTrace($"MarketByOrder.ProcessSnapshot(), [{Market.MarketID}], LastSequence: {oMBO.miLastSequenceRecived} ... Applying queued message {oMsg.Sequence}")
                oMBO = oMBO.ProcessUpdate(oMsg)
            Else
                Tracing.InfoTrace($"MarketByOrder.ProcessSnapshot(), [{Market.MarketID}], LastSequence: {oMBO.miLastSequenceRecived} ... Ignoring queued message {oMsg.Sequence}")
            End If
        Next
        ' The logged count covers the whole queue, applied and ignored messages alike.
        If moUpdateQueue.Count > 0 Then
            Tracing.WarnTrace($"MarketByOrder.ProcessSnapshot(), [{Market.MarketID}], LastSequence: {oMBO.miLastSequenceRecived}, Processed {moUpdateQueue.Count} queued updates.")
        End If

        Return oMBO
    End Function

    ''' <summary>
    ''' Applies one update message to a copy of the book. The sequence checks decide whether the
    ''' message is queued, dropped or applied, and whether the result awaits a snapshot.
    ''' </summary>
    Friend Function ProcessUpdate(poMessage As Messages.MsgMarketByOrderUpdate) As MarketByOrder
        Dim bQuerySnapshot As Boolean = False

        ' we are waiting for a snapshot... lets queue all updates till it arrives
        If mbAwaitingSnapshot Then
            ' While awaiting, the book, Time, Mode and last sequence stay unchanged; only the
            ' message is appended to the queue for ProcessSnapshot to replay.
            Return New MarketByOrder(
                Market,
                Time,
                Mode,
                Orders,
                Bids,
                Offers,
                True,
                miLastSequenceRecived,
                moUpdateQueue.Add(poMessage))
        ElseIf poMessage.Sequence <= miLastSequenceRecived Then
            ' duplicated message... let's ignore it
            Tracing.WarnTrace($"MarketByOrder.ProcessUpdate(), [{Market.MarketID}], Received seq: {poMessage.Sequence} but we expected {miLastSequenceRecived + 1}. Ignoring duplicated message.")
            ' For example, with last sequence 10, a message numbered 10 or lower returns this same
            ' instance unchanged.
            Return Me

        ElseIf poMessage.Sequence > miLastSequenceRecived + 1 Then
            ' missed messages --> request snapshot
            Tracing.ErrorTrace($"MarketByOrder.ProcessUpdate(), [{Market.MarketID}], Received seq: {poMessage.Sequence} but we expected {miLastSequenceRecived + 1}. A snapshot will be requested.")
            ' The message is still applied below, but the returned instance is marked as awaiting
            ' a snapshot, so the following updates are queued. For example, last 10 and received
            ' 12 sets this.
            bQuerySnapshot = True
        ElseIf miLastSequenceRecived = 0 Then
            ' it is the first update received since last market closed
            ' nothing needs to be done
        Else
            ' The usual situation
        End If

        ' Starting from the current collections, every change below produces new dictionaries and
        ' leaves this instance's book as it was.
        Dim moOrders As ImmutableDictionary(Of ULong, MBOOrder) = Orders
        Dim moBids As ImmutableDictionary(Of Price, MBOPriceLevel) = Bids
        Dim moOffers As ImmutableDictionary(Of Price, MBOPriceLevel) = Offers


        For Each oUpdate As Messages.MsgMarketByOrderUpdate.Update In poMessage.Updates
            Select Case oUpdate.UpdateType
                ' ADD covers both new and existing orders. An existing order first leaves its old
                ' price level if its price changed; then the update's version is stored and placed
                ' in the level for its price.
                Case Messages.MsgMarketByOrderUpdate.UpdateType.ADD
                    Dim oOrderToUpdate As MBOOrder = Nothing
                    If moOrders.TryGetValue(oUpdate.OrderID, oOrderToUpdate) Then
                        ' Remove order from PriceLevel if the price has change
                        If oOrderToUpdate.Price <> oUpdate.Price Then
                            ' The old order's own side and price locate the level it has to leave.
                            If oOrderToUpdate.BidOffer = BidOffer.BID Then
                                Dim oPriceLevel As MBOPriceLevel = Nothing
                                If moBids.TryGetValue(oOrderToUpdate.Price, oPriceLevel) Then
                                    oPriceLevel = oPriceLevel.RemoveOrder(oOrderToUpdate)
                                    ' A level left with no orders is removed from the side rather
                                    ' than kept empty.
                                    If oPriceLevel.Orders.Count = 0 Then
                                        moBids = moBids.Remove(oOrderToUpdate.Price)
                                    Else
                                        moBids = moBids.SetItem(oOrderToUpdate.Price, oPriceLevel)
                                    End If
                                End If
                            Else
                                Dim oPriceLevel As MBOPriceLevel = Nothing
                                If moOffers.TryGetValue(oOrderToUpdate.Price, oPriceLevel) Then
                                    oPriceLevel = oPriceLevel.RemoveOrder(oOrderToUpdate)
                                    If oPriceLevel.Orders.Count = 0 Then
                                        moOffers = moOffers.Remove(oOrderToUpdate.Price)
                                    Else
                                        moOffers = moOffers.SetItem(oOrderToUpdate.Price, oPriceLevel)
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Add or Update order
                    Dim oUpdatedOrder As New MBOOrder(oUpdate)
                    ' SetItem replaces an existing order with the same ID, so a repeated ADD does
                    ' not throw.
                    moOrders = moOrders.SetItem(oUpdate.OrderID, oUpdatedOrder)

                    ' Add order to Bid or Offer price level
                    If oUpdatedOrder.BidOffer = BidOffer.BID Then
                        Dim newPriceLevel As MBOPriceLevel = Nothing
                        ' When the price is unchanged, AddOrder replaces the order inside its
                        ' existing level, which is keyed by OrderID.
                        If moBids.TryGetValue(oUpdatedOrder.Price, newPriceLevel) Then
                            newPriceLevel = newPriceLevel.AddOrder(oUpdatedOrder)
                            moBids = moBids.SetItem(oUpdatedOrder.Price, newPriceLevel)
                        Else
                            newPriceLevel = New MBOPriceLevel(oUpdatedOrder.Price)
                            newPriceLevel = newPriceLevel.AddOrder(oUpdatedOrder)
                            moBids = moBids.Add(oUpdatedOrder.Price, newPriceLevel)
                        End If
                    Else
                        Dim newPriceLevel As MBOPriceLevel = Nothing
                        If moOffers.TryGetValue(oUpdatedOrder.Price, newPriceLevel) Then
                            newPriceLevel = newPriceLevel.AddOrder(oUpdatedOrder)
                            moOffers = moOffers.SetItem(oUpdatedOrder.Price, newPriceLevel)
                        Else
                            newPriceLevel = New MBOPriceLevel(oUpdatedOrder.Price)
                            newPriceLevel = newPriceLevel.AddOrder(oUpdatedOrder)
                            moOffers = moOffers.Add(oUpdatedOrder.Price, newPriceLevel)
                        End If
                    End If

                ' A REMOVE for an ID not in the book is ignored.
                Case Messages.MsgMarketByOrderUpdate.UpdateType.REMOVE
                    Dim oOrderToUpdate As MBOOrder = Nothing
                    If moOrders.TryGetValue(oUpdate.OrderID, oOrderToUpdate) Then

                        ' remove order from orders dictionary
                        moOrders = moOrders.Remove(oUpdate.OrderID)

                        ' remove order from bid or offer price level
                        If oOrderToUpdate.BidOffer = BidOffer.BID Then
                            Dim oPriceLevel As MBOPriceLevel = Nothing
                            If moBids.TryGetValue(oOrderToUpdate.Price, oPriceLevel) Then
                                oPriceLevel = oPriceLevel.RemoveOrder(oOrderToUpdate)
                                If oPriceLevel.Orders.Count = 0 Then
                                    moBids = moBids.Remove(oOrderToUpdate.Price)
                                Else
                                    moBids = moBids.SetItem(oOrderToUpdate.Price, oPriceLevel)
                                End If
                            End If
                        Else
                            Dim oPriceLevel As MBOPriceLevel = Nothing
                            If moOffers.TryGetValue(oOrderToUpdate.Price, oPriceLevel) Then
                                oPriceLevel = oPriceLevel.RemoveOrder(oOrderToUpdate)
                                If oPriceLevel.Orders.Count = 0 Then
                                    moOffers = moOffers.Remove(oOrderToUpdate.Price)
                                Else
                                    moOffers = moOffers.SetItem(oOrderToUpdate.Price, oPriceLevel)
                                End If
                            End If
                        End If
                    End If

                ' CLEAR empties all three collections; later entries in the same message are then
                ' applied to the empty book.
                Case Messages.MsgMarketByOrderUpdate.UpdateType.CLEAR
                    ' remove all orders
                    moOrders = ImmutableDictionary(Of ULong, MBOOrder).Empty
                    moBids = ImmutableDictionary(Of Price, MBOPriceLevel).Empty
                    moOffers = ImmutableDictionary(Of Price, MBOPriceLevel).Empty
            End Select
        Next

        ' The new state takes the message's Time and Mode, records its Sequence as the last
        ' received, carries the queue over, and awaits a snapshot only if a gap was found.
        Return New MarketByOrder(
                Market,
                poMessage.Time,
                poMessage.Mode,
                moOrders,
                moBids,
                moOffers,
                bQuerySnapshot,
                poMessage.Sequence,
                moUpdateQueue)
    End Function

    ''' <summary>
    ''' A reject leaves an empty book with sequence 0, no queue and no snapshot awaited, taking Time
    ''' and Mode from the message.
    ''' </summary>
    Friend Function ProcessReject(poMessage As Messages.MsgMarketByOrderReject) As MarketByOrder
        ' new market by order with empty orders and prices collections
        Dim oMBO As MarketByOrder = New MarketByOrder(
                Market,
                poMessage.Time,
                poMessage.Mode,
                ImmutableDictionary(Of ULong, MBOOrder).Empty,
                ImmutableDictionary(Of Price, MBOPriceLevel).Empty,
                ImmutableDictionary(Of Price, MBOPriceLevel).Empty,
                False,
                0,
                ImmutableList(Of Messages.MsgMarketByOrderUpdate).Empty)

        Return oMBO
    End Function

    Public Overrides Function ToString() As String
        ' Bids are listed in descending price order and offers in ascending order, one price level
        ' per line.
        Dim sBids As String = String.Join($"{Environment.NewLine}", Bids.OrderByDescending(Function(kv) kv.Key).Select(Function(kv) kv.Value))
        Dim sOffers As String = String.Join($"{Environment.NewLine}", Offers.OrderBy(Function(kv) kv.Key).Select(Function(kv) kv.Value))
        Return $"[{Market.MarketID} {Mode} {Time}{Environment.NewLine}Bids: {sBids}{Environment.NewLine}Offers: {sOffers}{Environment.NewLine}]"
    End Function

End Class
