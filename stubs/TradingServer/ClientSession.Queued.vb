' Stand-in trading server: queued orders. An order whose activation details name no condition ("{}",
' as the front-end sends a Queue or Hold activation) is queued: taken, but kept out of the market
' (status Inactive, no working volume) until a revision brings details without it, which releases it
' to the book as a new order would go. A working order revised to such details goes back to the queue.

Partial Public Class ClientSession

    ''' <summary>Whether the activation details hold the order out of the market.</summary>
    Friend Shared Function HoldsOrder(psActivationDetails As String) As Boolean
        Return psActivationDetails IsNot Nothing AndAlso psActivationDetails.Replace(" ", "") = "{}"
    End Function

    ''' <summary>The activation an order update names: Queue for an order held out of the market.</summary>
    Private Shared Function ActivationOf(poOrder As ServerOrder) As ActivationType
        Return If(HoldsOrder(poOrder.ActivationDetails), ActivationType.Queue, ActivationType.Immediate)
    End Function

    ''' <summary>
    ''' A revision that queues a working order or releases a queued one, its activation alone (the
    ''' order keeps its volume and prices; True: answered here); any other is left to ProcessRevision.
    ''' </summary>
    Private Function ReviseQueued(poAccount As AccountState, poItem As MsgOrderRevision2.Order) As Boolean
        Dim oOrder As ServerOrder = Nothing
        If poAccount Is Nothing OrElse Not poAccount.Orders.TryGetValue(poItem.UniqueID, oOrder) Then Return False
        Dim bHold As Boolean = HoldsOrder(poItem.ActivationDetails)
        If oOrder.Status <> OrderStatus.Inactive AndAlso Not (bHold AndAlso oOrder.WorkingVolume > 0) Then Return False
        Dim oBook = moServer.Books(oOrder.Market.MarketID)
        oOrder.ActivationDetails = poItem.ActivationDetails
        oOrder.Status = If(bHold, OrderStatus.Inactive, OrderStatus.Working)
        oOrder.Revision += 1
        oOrder.ChangeTime = Date.UtcNow
        Dim sDetail As String = If(bHold, "Queued", "Released")
        RecordHistory(oOrder, OrderChange.RevisionSuccess, sDetail)
        SendOrderUpdate(poAccount, OrderUpdate(oOrder, OrderChange.RevisionSuccess, sDetail))
        If bHold Then
            oBook.Remove(oOrder)
            moServer.PublishMarket(oBook, New List(Of BookTrade))
            Return True
        End If
        MatchOrder(poAccount, oBook, oOrder)
        Return True
    End Function

End Class
