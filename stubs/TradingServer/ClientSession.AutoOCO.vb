' Stand-in trading server (stands in for the trading server these machines lack): Auto OCO
' submissions, whose exits the server holds until their entry fills.

Partial Public Class ClientSession

    ''' <summary>The held or working exits of each Auto OCO entry this session submitted, until the entry is done.</summary>
    Private ReadOnly moExits As New Dictionary(Of ServerOrder, List(Of ServerOrder))

    ''' <summary>
    ''' The orders of an Auto OCO submission after the first (its entry) are its exits: held with no
    ''' volume, their prices distances from the entry's fill. False for every other order.
    ''' </summary>
    Private Function HoldsExit(poMsg As MsgOrderSubmission2, poAccount As AccountState, poOrder As ServerOrder) As Boolean
        Dim oEntry As ServerOrder = Nothing
        If poMsg.OrderLink <> OrderLink.AutoOCO OrElse poOrder.UniqueID = poMsg.Orders(0).UniqueID OrElse poAccount Is Nothing OrElse
            Not poAccount.Orders.TryGetValue(poMsg.Orders(0).UniqueID, oEntry) Then Return False
        Dim oExits As List(Of ServerOrder) = Nothing
        If Not moExits.TryGetValue(oEntry, oExits) Then
            oExits = New List(Of ServerOrder)
            moExits(oEntry) = oExits
        End If
        poOrder.Status = OrderStatus.Held
        ' A fill of one exit cancels the other.
        poOrder.OcoGroup = oExits
        oExits.Add(poOrder)
        poAccount.Orders(poOrder.UniqueID) = poOrder
        RecordHistory(poOrder, OrderChange.SubmitSuccess, "")
        SendOrderUpdate(poAccount, OrderUpdate(poOrder, OrderChange.SubmitSuccess, ""))
        ' The entry may have filled already.
        If poOrder.UniqueID = poMsg.Orders(poMsg.Orders.Count - 1).UniqueID Then FollowEntry(poAccount, oEntry)
        Return True
    End Function

    ''' <summary>
    ''' The exits follow their entry: at its first fill they work, priced from that fill, for the
    ''' volume the entry has filled (each later fill raises it); an entry done without a fill
    ''' cancels them. Called under the server's lock.
    ''' </summary>
    Friend Sub FollowEntry(poAccount As AccountState, poEntry As ServerOrder)
        Dim oExits As List(Of ServerOrder) = Nothing
        If Not moExits.TryGetValue(poEntry, oExits) Then Return
        If poEntry.WorkingVolume = 0 Then moExits.Remove(poEntry)
        Dim oChanged As New List(Of ServerOrder)
        For Each oExit In oExits.Where(Function(o) o.Status = OrderStatus.Held OrElse o.WorkingVolume > 0)
            Dim eChange As OrderChange = OrderChange.RevisionSuccess
            If poEntry.FilledVolume = 0 Then
                If poEntry.WorkingVolume > 0 Then Continue For
                oExit.Status = OrderStatus.Finished
                eChange = OrderChange.Cancelled
            ElseIf oExit.Status = OrderStatus.Held Then
                oExit.Status = OrderStatus.Working
                If oExit.LimitPrice.HasValue Then oExit.LimitPrice += poEntry.Fills(0).Price
                If oExit.StopPrice.HasValue Then oExit.StopPrice += poEntry.Fills(0).Price
                eChange = OrderChange.SubmitActive
            ElseIf oExit.Volume = poEntry.FilledVolume Then
                Continue For
            End If
            If eChange <> OrderChange.Cancelled Then oExit.Volume = poEntry.FilledVolume
            oExit.ChangeTime = Date.UtcNow
            RecordHistory(oExit, eChange, "Auto OCO entry " & poEntry.UniqueID)
            SendOrderUpdate(poAccount, OrderUpdate(oExit, eChange, ""))
            If eChange <> OrderChange.Cancelled Then oChanged.Add(oExit)
        Next
        ' Into the book once all are updated: an exit that fills at once cancels the other.
        Dim oBook = moServer.Books(poEntry.Market.MarketID)
        For Each oExit In oChanged.Where(Function(o) o.WorkingVolume > 0)
            moServer.PublishMarket(oBook, If(oBook.Orders.Contains(oExit), oBook.Revised(oExit), oBook.Submit(oExit)))
        Next
    End Sub

End Class
