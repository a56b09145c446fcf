''' <summary>
''' Class to show all working orders on a position by price.
''' </summary>
''' <remarks></remarks>
Public Class PositionWorkingOrders
#Region " Constructors "

    ''' <summary>
    ''' Create Working Order collection from current status of all working orders.
    ''' </summary>
    ''' <param name="poHost"></param>
    ''' <param name="poPosition"></param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal poHost As Host, ByVal poPosition As Position)
        moHost = poHost
        moPosition = poPosition
        InitOrders()
    End Sub

#End Region

#Region "Updates"

    Public Event WorkingUpdate(ByVal poUpdates As PriceUpdates)
    Public Event WorkingRefresh()

    Private moHost As Host

    Private WithEvents moPosition As Position
    Public ReadOnly Property Position() As Position
        Get
            Return moPosition
        End Get
    End Property

    ''' <summary>
    ''' Remove all orders from lists and create new lists from Position.Orders
    ''' </summary>
    Private Sub InitOrders()
        moHost.EnterWriteLock("PositionWorkingOrders::InitOrders")
        Try
            ' Both maps are emptied before the rebuild so that no level or order from before
            ' survives it. Orders that are not Working or Held are skipped by AddOrder.
            moOrders.Clear()
            moHA.Clear()
            Dim loPriceUpdates As New PriceUpdates()
            For Each loOrder As Order In moPosition.Orders
                AddOrder(loOrder, loPriceUpdates)
            Next

            ' The batch of updates collected during the rebuild is never raised. Listeners get a
            ' single WorkingRefresh instead and must re-read the whole collection.
            RaiseEvent WorkingRefresh()
        Finally
            moHost.ExitLock("PositionWorkingOrders::InitOrders")
        End Try
    End Sub


    ''' <summary>
    ''' Check updates to orders and update lists.
    ''' </summary>
    ''' <param name="poPosition"></param>
    ''' <param name="poOrders"></param>
    ''' <remarks></remarks>
    Private Sub moPosition_OrderAdded(ByVal poPosition As DALLEDEX.APIPlus.Position, ByVal poOrders As DALLEDEX.APIPlus.OrderList.UpdateList) Handles moPosition.OrderAdded
        Dim loPriceUpdates As New PriceUpdates()
        For liIndex As Integer = 0 To poOrders.Count - 1
            Dim loOrder As Order = poOrders(liIndex)
            ' Added orders in any other status are ignored here. Only an OrderUpdate or
            ' OrderRemoved can take an order out.
            If loOrder.Status = OrderStatus.Working OrElse loOrder.Status = OrderStatus.Held Then
                UpdateOrder(loOrder, loPriceUpdates)
            End If
        Next

        ' Listeners are told only when at least one price level changed in this batch.
        If loPriceUpdates.Count > 0 Then
            RaiseEvent WorkingUpdate(loPriceUpdates)
        End If
    End Sub

    ''' <summary>
    ''' Check updates to orders and update lists.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub moPosition_OrderUpdate(ByVal sender As Object, ByVal e As OrderUpdateEventArgs) Handles moPosition.OrderUpdate
        Dim loPriceUpdates As New PriceUpdates()
        For Each loOrder As Order In e.UpdateList
            ' Any status other than Working or Held, such as filled or cancelled, takes the order
            ' out of its level.
            If loOrder.Status = OrderStatus.Working OrElse loOrder.Status = OrderStatus.Held Then
                UpdateOrder(loOrder, loPriceUpdates)
            Else
                RemoveOrder(loOrder, loPriceUpdates)
            End If
        Next

        If loPriceUpdates.Count > 0 Then
            RaiseEvent WorkingUpdate(loPriceUpdates)
        End If
    End Sub

    ''' <summary>
    ''' Check updates to orders and update lists.
    ''' </summary>
    ''' <param name="poPosition"></param>
    ''' <param name="poOrders"></param>
    ''' <remarks></remarks>
    Private Sub moPosition_OrderRemoved(ByVal poPosition As DALLEDEX.APIPlus.Position, ByVal poOrders As DALLEDEX.APIPlus.OrderList.UpdateList) Handles moPosition.OrderRemoved
        Dim loPriceUpdates As New PriceUpdates()
        For Each loOrder As Order In poOrders
            RemoveOrder(loOrder, loPriceUpdates)
        Next

        If loPriceUpdates.Count > 0 Then
            RaiseEvent WorkingUpdate(loPriceUpdates)
        End If
    End Sub

    ''' <summary>
    ''' When position is complete, remove all orders and try and get latest ones from position.
    ''' </summary>
    ''' <param name="poPosition"></param>
    ''' <remarks></remarks>
    Private Sub moPosition_PositionComplete(ByVal poPosition As DALLEDEX.APIPlus.Position) Handles moPosition.PositionComplete
        ' A complete position rebuilds everything from Position.Orders and raises WorkingRefresh
        ' rather than WorkingUpdate.
        InitOrders()
    End Sub

#End Region

#Region " Order List "

    ''' <summary>
    ''' moHA maps a price string to its PriceOrders level. moOrders maps an order UniqueID to the
    ''' level that order currently sits in. Every order in moOrders must point at a level that is in
    ''' moHA.
    ''' </summary>
    Private moHA As New HashArrayList
    Private moOrders As New HashArrayList

    ''' <summary>
    ''' Working orders for a price
    ''' </summary>
    ''' <param name="index"></param>
    ''' <value></value>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.IndexerName("PriceOrders")> _
    Default Public ReadOnly Property Item(ByVal index As Integer) As PriceOrders
        Get
            Return moHA.Item(index)
        End Get
    End Property

    ''' <summary>
    ''' Working orders for price
    ''' </summary>
    ''' <param name="Price"></param>
    ''' <value></value>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.IndexerName("PriceOrders")> _
    Default Public ReadOnly Property Item(ByVal Price As String) As PriceOrders
        Get
            Return moHA.Item(Price)
        End Get
    End Property

    ''' <summary>
    ''' Number of price levels with working orders
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer
        Get
            ' Counts price levels, as the indexers, the enumerator and CopyTo go over them.
            Return moHA.Count()
        End Get
    End Property

#Region " IEnumerable Support "

    Public Function GetEnumerator() As IEnumerator
        Return moHA.GetEnumerator()
    End Function

    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer)
        moHA.CopyTo(array, index)
    End Sub

    Public ReadOnly Property IsSynchronized() As Boolean
        Get
            Return moHA.IsSynchronized()
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Add an order to the list and update class-level price lists
    ''' </summary>
    ''' <param name="poOrder"></param>
    ''' <remarks></remarks>
    Private Sub AddOrder(ByVal poOrder As Order, ByVal poUpdates As PriceUpdates)
        If poOrder.Status = OrderStatus.Working OrElse poOrder.Status = OrderStatus.Held Then
            Dim loPriceOrders As PriceOrders = Nothing
            Try
                Dim loPrice As Price = GetOrderPrice(poOrder)
                loPriceOrders = CreatePriceOrders(loPrice)
                loPriceOrders.Update(poOrder)

                ' If any step above throws, the order is not recorded in moOrders. loPriceOrders
                ' may then be Nothing, which PriceUpdates.Add ignores.
                moOrders.Add(loPriceOrders, poOrder.UniqueID)
            Catch e As Exception
                Trace.WriteLine("PositionWorkingOrders::AddOrder Error: " & e.ToString(), "Error")
            End Try

            ' The level is reported even when the order was already there.
            poUpdates.Add(loPriceOrders)
        End If
    End Sub

    ''' <summary>
    ''' Update a current order in the lists.
    ''' </summary>
    ''' <param name="poOrder"></param>
    ''' <remarks></remarks>
    Private Sub UpdateOrder(ByVal poOrder As Order, ByVal poUpdates As PriceUpdates)
        Dim loPriceOrders As PriceOrders = moOrders.Item(poOrder.UniqueID)
        If loPriceOrders IsNot Nothing Then
            Dim loPrice As Price = GetOrderPrice(poOrder)
            ' A price change moves the order between levels. Both the old and the new level are
            ' reported, and the old one is dropped if it is now empty. moOrders is then re-keyed
            ' so it points at the new level.
            If Not loPrice.Equals(loPriceOrders.Price) Then
                'changing price, so remove and add back in
                loPriceOrders.Remove(poOrder)
                poUpdates.Add(loPriceOrders)
                CheckPriceNeeded(loPriceOrders)

                loPriceOrders = CreatePriceOrders(loPrice)
                loPriceOrders.Update(poOrder)
                poUpdates.Add(loPriceOrders)
                moOrders.Remove(poOrder.UniqueID)
                moOrders.Add(loPriceOrders, poOrder.UniqueID)
            Else
                If loPriceOrders.Update(poOrder) Then
                    ' A zero working volume means PriceOrders.Update has already taken the order
                    ' out of the level. It is also dropped from moOrders, so Count and later
                    ' lookups no longer see it.
                    If poOrder.WorkingVolume = 0 Then
                        moOrders.Remove(poOrder.UniqueID)
                    End If
                    poUpdates.Add(loPriceOrders)
                    CheckPriceNeeded(loPriceOrders)
                End If
            End If
        Else
            ' An order not yet tracked is treated as new. AddOrder still filters on Working or
            ' Held.
            AddOrder(poOrder, poUpdates)
        End If
    End Sub

    ''' <summary>
    ''' Remove an order from lists
    ''' </summary>
    ''' <param name="poOrder"></param>
    ''' <remarks></remarks>
    Private Sub RemoveOrder(ByVal poOrder As Order, ByVal poUpdates As PriceUpdates)
        Dim loPrice As PriceOrders = moOrders.Item(poOrder.UniqueID)
        If loPrice IsNot Nothing Then
            loPrice.Remove(poOrder)
            poUpdates.Add(loPrice)
            ' The level is removed from moHA once both its buy and sell sides are empty.
            CheckPriceNeeded(loPrice)

            moOrders.Remove(poOrder.UniqueID)
        End If
    End Sub

    ''' <summary>
    ''' Calculate Price of the order based on BuySell and Type
    ''' </summary>
    ''' <param name="poOrder"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetOrderPrice(ByVal poOrder As Order) As Price
        'PriceType check for GTX orders (limit/stops)
        If poOrder.Status = OrderStatus.Held Then
            If poOrder.PriceType = PriceType.Stop OrElse poOrder.PriceType = PriceType.StopLimit OrElse poOrder.PriceType = PriceType.GTX Then
                ' A missing price becomes the default Price, so every such order falls into the
                ' same default-price level.
                Return poOrder.NewStopPrice.GetValueOrDefault()
            Else
                Return poOrder.NewLimitPrice.GetValueOrDefault()
            End If
        Else
            If poOrder.PriceType = PriceType.Stop OrElse poOrder.PriceType = PriceType.StopLimit OrElse poOrder.PriceType = PriceType.GTX Then
                Return poOrder.CurrentStopPrice.GetValueOrDefault()
            Else
                Return poOrder.CurrentLimitPrice.GetValueOrDefault()
            End If
        End If
    End Function

    ''' <summary>
    ''' Check if we need the current PriceOrders object
    ''' </summary>
    ''' <param name="poPrice"></param>
    ''' <remarks></remarks>
    Private Sub CheckPriceNeeded(ByVal poPrice As PriceOrders)
        'if no orders, remove from internal lists
        If poPrice.Buys.Count() = 0 AndAlso poPrice.Sells.Count() = 0 Then
            ' The level is looked up by ToString, which returns Price.ToString. This matches the
            ' key CreatePriceOrders stores it under, so both must keep the same format.
            If moHA.Contains(poPrice.ToString()) Then
                moHA.Remove(poPrice.ToString())
            End If
        End If
    End Sub

    ''' <summary>
    ''' Get PriceOrders object for specified Price
    ''' </summary>
    ''' <param name="poPrice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPriceOrders(ByVal poPrice As Price?) As PriceOrders
        Return Me(poPrice.ToString)
    End Function

    ''' <summary>
    ''' get(create) PriceOrder object
    ''' </summary>
    ''' <param name="poPrice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreatePriceOrders(ByVal poPrice As Price) As PriceOrders
        ' Returns the existing level for this price, or creates one and stores it in moHA under
        ' Price.ToString.
        Dim loPriceOrders As PriceOrders = GetPriceOrders(poPrice)
        If loPriceOrders Is Nothing Then
            loPriceOrders = New PriceOrders(poPrice)
            moHA.Add(loPriceOrders, poPrice.ToString)
        End If

        Return loPriceOrders
    End Function

#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' get working buy volume at price
    ''' </summary>
    ''' <param name="poPrice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWorkingBuyVolume(ByVal poPrice As Price) As Integer
        Dim loPriceOrders As PriceOrders = GetPriceOrders(poPrice)
        If loPriceOrders IsNot Nothing Then
            Return loPriceOrders.BuyVolume
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Get working sell volume at price
    ''' </summary>
    ''' <param name="poPrice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWorkingSellVolume(ByVal poPrice As Price) As Integer
        Dim loPriceOrders As PriceOrders = GetPriceOrders(poPrice)
        If loPriceOrders IsNot Nothing Then
            Return loPriceOrders.SellVolume
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Get list of buy orders at price
    ''' </summary>
    ''' <param name="poPrice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWorkingBuys(ByVal poPrice As Price) As ArrayList
        moHost.EnterReadLock("PositionWorkingOrders::GetWorkingBuys")
        Try
            Dim loPriceOrders As PriceOrders = GetPriceOrders(poPrice)
            If loPriceOrders IsNot Nothing Then
                Dim loOrders As New ArrayList
                For index As Integer = 0 To loPriceOrders.Buys.Count - 1
                    Dim loPriceOrder As PriceOrder = loPriceOrders.Buys.ElementAtOrDefault(index)
                    loOrders.Add(loPriceOrder.Order)
                Next

                Return loOrders
            End If

            ' Nothing means there is no level at this price at all. An existing level with no buys
            ' gives an empty list.
            Return Nothing
        Finally
            moHost.ExitLock("PositionWorkingOrders::GetWorkingBuys")
        End Try
    End Function


    ''' <summary>
    ''' Get list of buy orders at all price
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWorkingBuys() As ArrayList
        moHost.EnterReadLock("PositionWorkingOrders::GetWorkingBuys")
        Try
            ' moHA is set at declaration and never reassigned, so this always returns a list,
            ' which may be empty.
            If moHA IsNot Nothing Then
                Dim loOrders As New ArrayList
                Dim loPriceOrders As PriceOrders
                For Each loPriceOrders In moHA
                    For Each loPriceOrder As PriceOrder In loPriceOrders.Buys
                        loOrders.Add(loPriceOrder.Order)
                    Next loPriceOrder
                Next
                Return loOrders
            End If

            Return Nothing
        Finally
            moHost.ExitLock("PositionWorkingOrders::GetWorkingBuys")
        End Try
    End Function

    ''' <summary>
    ''' Get list of sell orders at price
    ''' </summary>
    ''' <param name="poPrice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWorkingSells(ByVal poPrice As Price) As ArrayList
        moHost.EnterReadLock("PositionWorkingOrders::GetWorkingSells")
        Try
            Dim loPriceOrders As PriceOrders = GetPriceOrders(poPrice)
            If loPriceOrders IsNot Nothing Then
                Dim loOrders As New ArrayList
                For index As Integer = 0 To loPriceOrders.Sells.Count - 1
                    Dim loPriceOrder As PriceOrder = loPriceOrders.Sells.ElementAtOrDefault(index)
                    loOrders.Add(loPriceOrder.Order)
                Next

                Return loOrders
            End If

            Return Nothing
        Finally
            moHost.ExitLock("PositionWorkingOrders::GetWorkingSells")
        End Try
    End Function


    ''' <summary>
    ''' Get list of sell orders at all Prices
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWorkingSells() As ArrayList
        moHost.EnterReadLock("PositionWorkingOrders::GetWorkingSells")
        Try
            If moHA IsNot Nothing Then
                Dim loOrders As New ArrayList
                Dim loPriceOrders As PriceOrders
                For Each loPriceOrders In moHA
                    For Each loPriceOrder As PriceOrder In loPriceOrders.Sells
                        loOrders.Add(loPriceOrder.Order)
                    Next loPriceOrder

                Next
                Return loOrders
            End If

            Return Nothing
        Finally
            moHost.ExitLock("PositionWorkingOrders::GetWorkingSells")
        End Try
    End Function

    ''' <summary>
    ''' Gets a list of all working orders both buys and sells
    ''' </summary>
    ''' <returns>List of orders</returns>
    ''' <remarks>If no orders Nothing will be returned</remarks>
    Public Function GetWorkingBuysAndSells() As ArrayList
        ' Unlike the other getters, this takes the write lock.
        moHost.EnterWriteLock("PositionWorkingOrders::GetWorkingBuysAndSells")
        Try
            Dim loOrders As New ArrayList
            Dim loPriceOrders As PriceOrders
            For Each loPriceOrders In moHA
                For Each loPriceOrder As PriceOrder In loPriceOrders.Buys
                    loOrders.Add(loPriceOrder.Order)
                Next loPriceOrder

                For Each loPriceOrder As PriceOrder In loPriceOrders.Sells
                    loOrders.Add(loPriceOrder.Order)
                Next loPriceOrder
            Next
            ' Returns Nothing rather than an empty list when there are no buys or sells.
            If loOrders.Count > 0 Then
                Return loOrders
            End If

            Return Nothing
        Finally
            moHost.ExitLock("PositionWorkingOrders::GetWorkingBuysAndSells")
        End Try
    End Function

#End Region

#Region "Pulling"
    ''' <summary>
    ''' pull all working orders
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Pull() As Boolean
        Dim lblnSuccess As Boolean
        lblnSuccess = PullWorkingBuys()
        ' And does not short-circuit, so the sells are always pulled even when pulling the buys
        ' returns False.
        lblnSuccess = lblnSuccess And PullWorkingSells()

        Return lblnSuccess
    End Function

    ''' <summary>
    ''' pull all working orders at price
    ''' </summary>
    ''' <param name="poPrice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Pull(ByVal poPrice As Price) As Boolean
        Dim lblnSuccess As Boolean
        ' False means only orders at exactly this price are pulled, whatever their type.
        lblnSuccess = PullWorkingBuys(poPrice, False)
        lblnSuccess = lblnSuccess And PullWorkingSells(poPrice, False)

        Return lblnSuccess
    End Function

    ''' <summary>
    ''' pull working orders in direction
    ''' </summary>
    ''' <param name="penBuySell"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Pull(ByVal penBuySell As BuySell) As Boolean
        If penBuySell = BuySell.Buy Then
            Return PullWorkingBuys()
        Else
            Return PullWorkingSells()
        End If
    End Function

    ''' <summary>
    ''' pull working orders in direction at price and up/down
    ''' </summary>
    ''' <param name="poPrice"></param>
    ''' <param name="penBuySell"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Pull(ByVal poPrice As Price?, ByVal penBuySell As BuySell, Optional ByVal pblnPullOverlappingLimitOrders As Boolean = False) As Boolean
        If penBuySell = BuySell.Buy Then
            Return PullWorkingBuys(poPrice, pblnPullOverlappingLimitOrders)
        Else
            Return PullWorkingSells(poPrice, pblnPullOverlappingLimitOrders)
        End If
    End Function

    ''' <summary>
    ''' Cancel all buy orders at price
    ''' </summary>
    ''' <param name="poPrice"></param>
    ''' <param name="pblnPullOverlappingLimitOrders">Pull Overlapping LMT orders when all or buyside only</param>
    ''' <returns>true if success</returns>
    ''' <remarks></remarks>
    Private Function PullWorkingBuys(ByVal poPrice As Price?, Optional ByVal pblnPullOverlappingLimitOrders As Boolean = False) As Boolean
        ' The write lock is held while moHA and its levels are enumerated.
        moHost.EnterWriteLock("PositionWorkingOrders::PullWorkingBuys")
        Try
            ' Orders are queued on the position's revision and then pulled together in a single
            ' Pull call.
            Dim loRevision As PositionRevision = moPosition.Revision

            If Not pblnPullOverlappingLimitOrders Then
                Dim loPriceOrders As PriceOrders = GetPriceOrders(poPrice)
                If loPriceOrders IsNot Nothing Then
                    For Each loPriceOrder As PriceOrder In loPriceOrders.Buys
                        loRevision.Add(New OrderReviseAction(moHost, loPriceOrder.Order))
                    Next
                End If
            Else
                For Each loPriceOrders As PriceOrders In moHA
                    Dim loPrice As Price = loPriceOrders.Price
                    If loPrice >= poPrice Then
                        For Each loPriceOrder As PriceOrder In loPriceOrders.Buys
                            If loPriceOrder.Order.PriceType = PriceType.Limit Then
                                loRevision.Add(New OrderReviseAction(moHost, loPriceOrder.Order))
                            End If
                        Next loPriceOrder
                    End If
                Next loPriceOrders

            End If
            ' The pull returns True whenever no exception is thrown. An exception still releases
            ' the lock through Finally.
            loRevision.Pull()
            Return True
        Finally
            moHost.ExitLock("PositionWorkingOrders::PullWorkingBuys")
        End Try

    End Function

    ''' <summary>
    ''' Cancel all sell orders at price
    ''' </summary>
    ''' <param name="poPrice"></param>
    ''' <param name="pblnPullOverlappingLimitOrders">Pull Overlapping LMT orders when all or sellside only</param>
    ''' <returns>true if success</returns>
    ''' <remarks></remarks>
    Private Function PullWorkingSells(ByVal poPrice As Price?, Optional ByVal pblnPullOverlappingLimitOrders As Boolean = False) As Boolean
        moHost.EnterWriteLock("PositionWorkingOrders::PullWorkingSells")
        Try
            Dim loRevision As PositionRevision = moPosition.Revision

            If Not pblnPullOverlappingLimitOrders Then
                Dim loPriceOrders As PriceOrders = GetPriceOrders(poPrice)
                If loPriceOrders IsNot Nothing Then
                    For Each loPriceOrder As PriceOrder In loPriceOrders.Sells
                        loRevision.Add(New OrderReviseAction(moHost, loPriceOrder.Order))
                    Next
                End If
            Else
                ' Mirror of the buy side: with the flag set, this takes sell limit orders at every
                ' level at or below the given price. Stop-type sells there are left working.
                For Each loPriceOrders As PriceOrders In moHA
                    Dim loPrice As Price = loPriceOrders.Price
                    If loPrice <= poPrice Then
                        For Each loPriceOrder As PriceOrder In loPriceOrders.Sells
                            If loPriceOrder.Order.PriceType = PriceType.Limit Then
                                loRevision.Add(New OrderReviseAction(moHost, loPriceOrder.Order))
                            End If
                        Next loPriceOrder
                    End If
                Next loPriceOrders
            End If
            loRevision.Pull()
            Return True
        Finally
            moHost.ExitLock("PositionWorkingOrders::PullWorkingSells")
        End Try

    End Function

    ''' <summary>
    ''' Pull all working buy orders in Position
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function PullWorkingBuys() As Boolean
        moHost.EnterWriteLock("PositionWorkingOrders::PullWorkingBuys")
        Try
            Dim loRevision As PositionRevision = moPosition.Revision
            For Each loPriceOrders As PriceOrders In moHA
                For Each loPriceOrder As PriceOrder In loPriceOrders.Buys
                    loRevision.Add(New OrderReviseAction(moHost, loPriceOrder.Order))
                Next
            Next
            loRevision.Pull()
            Return True
        Finally
            moHost.ExitLock("PositionWorkingOrders::PullWorkingBuys")
        End Try

    End Function

    ''' <summary>
    ''' cancel all working sell orders for position
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function PullWorkingSells() As Boolean
        moHost.EnterWriteLock("PositionWorkingOrders::PullWorkingSells")
        Try
            Dim loRevision As PositionRevision = moPosition.Revision
            For Each loPriceOrders As PriceOrders In moHA
                For Each loPriceOrder As PriceOrder In loPriceOrders.Sells
                    loRevision.Add(New OrderReviseAction(moHost, loPriceOrder.Order))
                Next
            Next
            loRevision.Pull()
            Return True
        Finally
            moHost.ExitLock("PositionWorkingOrders::PullWorkingSells")
        End Try
    End Function

#End Region

#Region "Updates"

    ''' <summary>
    ''' Class to hold a collection of updated price orders
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PriceUpdates
        Private moHA As New HashArrayList

        Friend Sub New()

        End Sub

        Friend Sub Add(ByVal poPriceOrders As PriceOrders)
            ' Each price appears at most once per batch. A later Add for the same price replaces
            ' the earlier entry, so a level touched twice is reported once.
            If poPriceOrders IsNot Nothing Then
                'make sure we remove the old one
                If moHA.Contains(poPriceOrders.Price.ToString) Then moHA.Remove(poPriceOrders.Price.ToString)
                moHA.Add(poPriceOrders, poPriceOrders.Price.ToString)
            End If
        End Sub

        ''' <summary>
        ''' Updated price orders
        ''' </summary>
        ''' <param name="index"></param>
        ''' <value></value>
        ''' <remarks></remarks>
        <System.Runtime.CompilerServices.IndexerName("PriceOrders")>
        Default Public ReadOnly Property Item(ByVal index As Integer) As PriceOrders
            Get
                Return moHA.Item(index)
            End Get
        End Property

        ''' <summary>
        ''' Updated price orders
        ''' </summary>
        ''' <param name="Price"></param>
        ''' <value></value>
        ''' <remarks></remarks>
        <System.Runtime.CompilerServices.IndexerName("PriceOrders")>
        Default Public ReadOnly Property Item(ByVal Price As String) As PriceOrders
            Get
                Return moHA.Item(Price)
            End Get
        End Property

        ''' <summary>
        ''' Does price exist in Updates
        ''' </summary>
        ''' <param name="Price"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Contains(ByVal Price As String) As Boolean
            Return moHA.Contains(Price)
        End Function

        ''' <summary>
        ''' Number of price orders with working orders
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Public ReadOnly Property Count() As Integer
            Get
                Return moHA.Count()
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator
            Return moHA.GetEnumerator()
        End Function

    End Class

#End Region


End Class
