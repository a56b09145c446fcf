' Builds an in-memory view of one position's orders whose status is Working, Held or None, grouped
' into one PriceOrders level per price and keyed by that price's string form. The constructor
' fills the view once under the host write lock, and nothing else in this class adds orders to it
' afterwards. Getters read the levels to return order lists or volumes. The Pull overloads turn
' the chosen orders into OrderReviseAction entries on the position's revision and then call its
' Pull. All locking goes through the shared Host, and every Enter call is paired with an ExitLock
' in a Finally block.
Option Strict On
Option Explicit On
Option Infer Off

Public Class PositionWorkingAndHeldOrderSnapshot

    Private moHost As Host
    Private moPosition As Position
    ''' <summary>
    ''' Price levels keyed by Price.ToString(), so two orders at the same price share one
    ''' PriceOrders; indexing, enumeration, Count and CopyTo all run over this list.
    ''' </summary>
    Private moHA As New HashArrayList
    ''' <summary>
    ''' Maps each accepted order's UniqueID to the level it was placed in; filled alongside moHA in
    ''' AddOrder.
    ''' </summary>
    Private moOrders As New HashArrayList

    Public ReadOnly Property Position As Position
        Get
            Return moPosition
        End Get
    End Property

    ''' <summary>
    ''' The snapshot is complete once construction returns, because InitOrders runs here.
    ''' </summary>
    Public Sub New(poHost As Host, poPosition As Position)
        moHost = poHost
        moPosition = poPosition
        Me.InitOrders()
    End Sub

    ''' <summary>
    ''' Rebuilds both collections from moPosition.Orders while holding the host write lock, so the
    ''' position's order list is read as one consistent set.
    ''' </summary>
    Private Sub InitOrders()
        moHost.EnterWriteLock("PositionWorkingAndHeldOrderSnapshot::InitOrders", -1)
        Try
            ' Both collections are cleared first, so a rebuild never keeps levels or IDs from an
            ' earlier pass.
            moOrders.Clear()
            moHA.Clear()

            For Each loOrder As Order In moPosition.Orders
                AddOrder(loOrder)
            Next
        Finally
            moHost.ExitLock("PositionWorkingAndHeldOrderSnapshot::InitOrders")
        End Try
    End Sub

    ''' <summary>
    ''' Positional access into the level list, in the order the levels were added.
    ''' </summary>
    Default Public ReadOnly Property Item(index As Integer) As PriceOrders
        Get
            Return DirectCast(moHA.Item(index), PriceOrders)
        End Get
    End Property

    ''' <summary>
    ''' Lookup by the same string key CreatePriceOrders uses, which is Price.ToString(); callers in
    ''' this class treat a Nothing result as no level at that price.
    ''' </summary>
    Default Public ReadOnly Property Item(Price As String) As PriceOrders
        Get
            Return DirectCast(moHA.Item(Price), PriceOrders)
        End Get
    End Property

    ''' <summary>
    ''' Counts price levels, not orders, so it matches the indexer, enumeration and CopyTo over
    ''' moHA.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Return moHA.Count
        End Get
    End Property

    ''' <summary>
    ''' Yields PriceOrders levels, not orders; the For Each loops below depend on that element type.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return moHA.GetEnumerator()
    End Function

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer)
        moHA.CopyTo(array, index)
    End Sub

    Public ReadOnly Property IsSynchronized As Boolean
        Get
            Return moHA.IsSynchronized
        End Get
    End Property

    ''' <summary>
    ''' Orders with any other status are skipped without a trace entry, so filled or cancelled
    ''' orders never reach a level.
    ''' </summary>
    Private Sub AddOrder(poOrder As Order)

        If (poOrder.Status = OrderStatus.Working OrElse poOrder.Status = OrderStatus.Held) OrElse poOrder.Status = OrderStatus.None Then
            Dim loPriceOrders As PriceOrders = Nothing

            ' A failure for one order is traced and swallowed, so one bad order does not stop
            ' InitOrders from loading the rest.
            Try
                Dim loPrice As Price = GetOrderPrice(poOrder)
                loPriceOrders = CreatePriceOrders(loPrice)
                loPriceOrders.Update(poOrder)
                ' Keyed by UniqueID so the level holding an order can be found again from the
                ' order alone.
                moOrders.Add(loPriceOrders, poOrder.UniqueID)
            Catch ex As Exception
                Trace.WriteLine("PositionWorkingAndHeldOrderSnapshot::AddOrder Error: " & ex.ToString(), "Error")
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Picks the price that files an order under a level: a None-status order uses its pending New*
    ''' price and any other order its Current* price, and stop-type orders use the stop price while
    ''' all others use the limit price.
    ''' </summary>
    Private Function GetOrderPrice(poOrder As Order) As Price
        If poOrder.Status = OrderStatus.None Then
            If poOrder.PriceType = PriceType.StopLimit OrElse poOrder.PriceType = PriceType.StopMarket OrElse poOrder.PriceType = PriceType.TrailingStop Then
                ' GetValueOrDefault turns an unset price into the default Price, so such orders
                ' all go to the level for that default value instead of raising an error.
                Return poOrder.NewStopPrice.GetValueOrDefault
            Else
                Return poOrder.NewLimitPrice.GetValueOrDefault
            End If
        Else
            If poOrder.PriceType = PriceType.StopLimit OrElse poOrder.PriceType = PriceType.StopMarket OrElse poOrder.PriceType = PriceType.TrailingStop Then
                Return poOrder.CurrentStopPrice.GetValueOrDefault
            Else
                Return poOrder.CurrentLimitPrice.GetValueOrDefault
            End If
        End If
    End Function

    ''' <summary>
    ''' Drops a level once it holds no buys and no sells, and checks Contains first so a level that
    ''' is already gone is not removed twice.
    ''' </summary>
    Private Sub CheckPriceNeeded(poPrice As PriceOrders)

        If poPrice.Buys.Count = 0 AndAlso poPrice.Sells.Count = 0 Then
            If moHA.Contains(poPrice.ToString()) Then
                moHA.Remove(poPrice.ToString())
            End If
        End If

    End Sub

    ''' <summary>
    ''' Accepts a Price directly too, through the implicit widening to Nullable; Nullable.ToString
    ''' gives the wrapped price's string, which matches the key CreatePriceOrders stores.
    ''' </summary>
    Public Function GetPriceOrders(poPrice As Nullable(Of Price)) As PriceOrders
        Return Me.Item(poPrice.ToString())
    End Function

    ''' <summary>
    ''' Returns the level for a price and creates and registers it on first use, so repeated calls
    ''' for one price always give the same PriceOrders.
    ''' </summary>
    Private Function CreatePriceOrders(poPrice As Price) As PriceOrders
        Dim loPriceOrders As PriceOrders = GetPriceOrders(poPrice)

        If loPriceOrders Is Nothing Then
            loPriceOrders = New PriceOrders(poPrice)
            moHA.Add(loPriceOrders, poPrice.ToString())
        End If

        Return loPriceOrders
    End Function

    ''' <summary>
    ''' Reports 0 both when the level has no buys and when there is no level at that price; this
    ''' getter and the sell one below take no host lock.
    ''' </summary>
    Public Function GetWorkingAndHeldBuyVolume(poPrice As Price) As Integer
        Dim loPriceOrders As PriceOrders = GetPriceOrders(poPrice)
        If Not loPriceOrders Is Nothing Then
            Return loPriceOrders.BuyVolume
        End If
        Return 0
    End Function

    Public Function GetWorkingAndHeldSellVolume(poPrice As Price) As Integer
        Dim loPriceOrders As PriceOrders = GetPriceOrders(poPrice)
        If Not loPriceOrders Is Nothing Then
            Return loPriceOrders.SellVolume
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Runs under the read lock and copies the underlying Order objects out of the level's
    ''' PriceOrder wrappers, so the caller gets a fresh list it can change without touching the
    ''' level.
    ''' </summary>
    Public Function GetWorkingAndHeldBuys(poPrice As Price) As System.Collections.ArrayList
        moHost.EnterReadLock("PositionWorkingAndHeldOrderSnapshot::GetWorkingBuys", -1)
        Try
            Dim loPriceOrders As PriceOrders = GetPriceOrders(poPrice)

            If Not loPriceOrders Is Nothing Then
                Dim loOrders As New ArrayList

                For lnIndex As Integer = 0 To loPriceOrders.Buys.Count - 1
                    Dim loPriceOrder As PriceOrder = loPriceOrders.Buys(lnIndex)
                    loOrders.Add(loPriceOrder.Order)
                Next

                Return loOrders
            Else
                ' Nothing here means no level exists at that price, while an existing level with
                ' no buys gives an empty list.
                Return Nothing
            End If
        Finally
            moHost.ExitLock("PositionWorkingAndHeldOrderSnapshot::GetWorkingBuys")
        End Try
    End Function

    ''' <summary>
    ''' Collects buys from every level in level order; unlike the per-price overload it returns an
    ''' empty list, not Nothing, when there are none.
    ''' </summary>
    Public Function GetWorkingAndHeldBuys() As System.Collections.ArrayList
        moHost.EnterReadLock("PositionWorkingAndHeldOrderSnapshot::GetWorkingBuys", -1)
        Try
            If moHA IsNot Nothing Then
                Dim loOrders As New ArrayList
                For Each loPriceOrders As PriceOrders In moHA
                    For Each loPriceOrder As PriceOrder In loPriceOrders.Buys
                        loOrders.Add(loPriceOrder.Order)
                    Next
                Next
                Return loOrders
            Else
                Return Nothing
            End If
        Finally
            moHost.ExitLock("PositionWorkingAndHeldOrderSnapshot::GetWorkingBuys")
        End Try
    End Function

    Public Function GetWorkingAndHeldSells(poPrice As Price) As System.Collections.ArrayList
        moHost.EnterReadLock("PositionWorkingAndHeldOrderSnapshot::GetWorkingSells", -1)
        Try
            Dim loPriceOrders As PriceOrders = GetPriceOrders(poPrice)

            If Not loPriceOrders Is Nothing Then
                Dim loOrders As New ArrayList

                For lnIndex As Integer = 0 To loPriceOrders.Sells.Count - 1
                    Dim loPriceOrder As PriceOrder = loPriceOrders.Sells(lnIndex)
                    loOrders.Add(loPriceOrder.Order)
                Next

                Return loOrders
            Else
                Return Nothing
            End If
        Finally
            moHost.ExitLock("PositionWorkingAndHeldOrderSnapshot::GetWorkingSells")
        End Try
    End Function

    Public Function GetWorkingAndHeldSells() As System.Collections.ArrayList
        moHost.EnterReadLock("PositionWorkingAndHeldOrderSnapshot::GetWorkingSells", -1)
        Try
            If moHA IsNot Nothing Then
                Dim loOrders As New ArrayList
                For Each loPriceOrders As PriceOrders In moHA
                    For Each loPriceOrder As PriceOrder In loPriceOrders.Sells
                        loOrders.Add(loPriceOrder.Order)
                    Next
                Next
                Return loOrders
            Else
                Return Nothing
            End If
        Finally
            moHost.ExitLock("PositionWorkingAndHeldOrderSnapshot::GetWorkingSells")
        End Try
    End Function

    ''' <summary>
    ''' Lists each level's buys and then its sells, level by level, under the write lock.
    ''' </summary>
    Public Function GetWorkingAndHeldBuysAndSells() As System.Collections.ArrayList
        moHost.EnterWriteLock("PositionWorkingAndHeldOrderSnapshot::GetWorkingBuysAndSells", -1)
        Try
            Dim loOrders As New ArrayList()

            For Each loPriceOrders As PriceOrders In moHA
                For Each loPriceOrder As PriceOrder In loPriceOrders.Buys
                    loOrders.Add(loPriceOrder.Order)
                Next

                For Each loPriceOrder As PriceOrder In loPriceOrders.Sells
                    loOrders.Add(loPriceOrder.Order)
                Next
            Next

            ' An empty result comes back as Nothing, so callers must null-check this list, unlike
            ' GetWorkingAndHeldBuys().
            If loOrders.Count > 0 Then
                Return loOrders
            Else
                Return Nothing
            End If
        Finally
            moHost.ExitLock("PositionWorkingAndHeldOrderSnapshot::GetWorkingBuysAndSells")
        End Try
    End Function


    ''' <summary>
    ''' Each side helper returns True or throws, so a normal return here is True.
    ''' </summary>
    Public Function Pull() As Boolean

        Dim loRet As Boolean = PullWorkingAndHeldBuys()
        ' The non-short-circuit And makes the sell pass run even when the buy pass returns False;
        ' each pass takes its own write lock and calls Pull on the revision.
        loRet = loRet And PullWorkingAndHeldSells()
        Return loRet

    End Function

    Public Function Pull(poPrice As Price) As Boolean
        Dim loRet As Boolean = PullWorkingAndHeldBuys(poPrice)

        loRet = loRet And PullWorkingAndHeldSells(poPrice)

        Return loRet

    End Function


    ''' <summary>
    ''' Any value other than BuySell.Buy is handled as a sell.
    ''' </summary>
    Public Function Pull(penBuySell As BuySell) As Boolean

        If penBuySell = BuySell.Buy Then
            Return PullWorkingAndHeldBuys()
        Else
            Return PullWorkingAndHeldSells()
        End If

    End Function

    ''' <summary>
    ''' With pblnPullOverlappingLimitOrders False only the exact price level is pulled; with True,
    ''' limit orders at that price or beyond it toward the other side are pulled too.
    ''' </summary>
    Public Function Pull(poPrice As Nullable(Of Price), penBuySell As BuySell, Optional pblnPullOverlappingLimitOrders As Boolean = False) As Boolean

        If penBuySell = BuySell.Buy Then
            Return PullWorkingAndHeldBuys(poPrice, pblnPullOverlappingLimitOrders)
        Else
            Return PullWorkingAndHeldSells(poPrice, pblnPullOverlappingLimitOrders)
        End If

    End Function

    Private Function PullWorkingAndHeldBuys(poPrice As Nullable(Of Price), Optional pblnPullOverlappingLimitOrders As Boolean = False) As Boolean
        moHost.EnterWriteLock("PositionWorkingAndHeldOrderSnapshot::PullWorkingBuys", -1)
        Try
            ' Actions are added to the position's revision and sent together by the single Pull
            ' call at the end of the method.
            Dim loRevision As PositionRevision = moPosition.Revision
            ' Exact-price mode: every buy at the level is queued whatever its price type, and a
            ' missing level queues nothing.
            If Not pblnPullOverlappingLimitOrders Then
                Dim loPriceOrders As PriceOrders = GetPriceOrders(poPrice)
                If Not loPriceOrders Is Nothing Then
                    For Each loPriceOrder As PriceOrder In loPriceOrders.Buys
                        loRevision.Add(New OrderReviseAction(moHost, loPriceOrder.Order))
                    Next
                End If
            Else

                ' Overlap mode walks all levels. For example, with poPrice 100 and levels 99, 100
                ' and 101, the limit buys at 100 and 101 are queued and those at 99 are kept.
                For Each loPriceOrders As PriceOrders In moHA
                    Dim np As Price
                    np = loPriceOrders.Price
                    ' Lifted Nullable comparison: if poPrice is Nothing the result is Nothing,
                    ' which If treats as False, so no level matches.
                    If (np >= poPrice) Then

                        For Each loPriceOrder As PriceOrder In loPriceOrders.Buys
                            ' Only plain Limit buys count as overlapping; stop and trailing orders
                            ' at those levels stay in place.
                            If loPriceOrder.Order.PriceType = PriceType.Limit Then
                                loRevision.Add(New OrderReviseAction(moHost, loPriceOrder.Order))
                            End If
                        Next
                    End If
                Next
            End If
            ' Called even when nothing was queued, so the revision's Pull runs on every call.
            loRevision.Pull()
            Return True
        Finally
            moHost.ExitLock("PositionWorkingAndHeldOrderSnapshot::PullWorkingBuys")
        End Try
    End Function

    ''' <summary>
    ''' Mirrors PullWorkingAndHeldBuys for the sell side, with the price comparison reversed.
    ''' </summary>
    Private Function PullWorkingAndHeldSells(poPrice As Nullable(Of Price), Optional pblnPullOverlappingLimitOrders As Boolean = False) As Boolean
        moHost.EnterWriteLock("PositionWorkingAndHeldOrderSnapshot::PullWorkingSells", -1)
        Try
            Dim loRevision As PositionRevision = moPosition.Revision()
            If Not pblnPullOverlappingLimitOrders Then
                Dim loPriceOrders As PriceOrders = GetPriceOrders(poPrice)

                If Not loPriceOrders Is Nothing Then
                    For Each loPriceOrder As PriceOrder In loPriceOrders.Sells
                        loRevision.Add(New OrderReviseAction(moHost, loPriceOrder.Order))
                    Next
                End If
            Else
                For Each loPriceOrders As PriceOrders In moHA
                    Dim np As Price
                    np = loPriceOrders.Price
                    ' Sells at or below the given price are taken. With poPrice 100 and levels 99,
                    ' 100 and 101, the limit sells at 99 and 100 are queued.
                    If (np <= poPrice) Then

                        For Each loPriceOrder As PriceOrder In loPriceOrders.Sells
                            If loPriceOrder.Order.PriceType = PriceType.Limit Then
                                loRevision.Add(New OrderReviseAction(moHost, loPriceOrder.Order))
                            End If

                        Next
                    End If
                Next
            End If

            loRevision.Pull()

            Return True
        Finally
            moHost.ExitLock("PositionWorkingAndHeldOrderSnapshot::PullWorkingSells")
        End Try
    End Function

    ''' <summary>
    ''' Queues every buy at every level, with no filter on price or type, and sends them with one
    ''' Pull.
    ''' </summary>
    Private Function PullWorkingAndHeldBuys() As Boolean
        moHost.EnterWriteLock("PositionWorkingAndHeldOrderSnapshot::PullWorkingBuys", -1)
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
            moHost.ExitLock("PositionWorkingAndHeldOrderSnapshot::PullWorkingBuys")
        End Try
    End Function

    ''' <summary>
    ''' Sell counterpart of the method above: every sell at every level goes into one revision and
    ''' one Pull.
    ''' </summary>
    Private Function PullWorkingAndHeldSells() As Boolean
        moHost.EnterWriteLock("PositionWorkingAndHeldOrderSnapshot::PullWorkingSells", -1)
        Try
            Dim loRevision As PositionRevision = moPosition.Revision()

            For Each loPriceOrders As PriceOrders In moHA
                For Each loPriceOrder As PriceOrder In loPriceOrders.Sells
                    loRevision.Add(New OrderReviseAction(moHost, loPriceOrder.Order))
                Next
            Next

            loRevision.Pull()
            Return True
        Finally
            moHost.ExitLock("PositionWorkingAndHeldOrderSnapshot::PullWorkingSells")
        End Try
    End Function

End Class
