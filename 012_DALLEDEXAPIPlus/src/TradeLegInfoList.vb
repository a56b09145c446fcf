''' <summary>
''' Holds the fills of a single leg split by side. The lists are read-only references, but their
''' contents can still be changed.
''' </summary>
Public Class TradeLegInfoList
    Public Sub New(legIndex As Integer)
        Me.LegIndex = legIndex
    End Sub

    Public ReadOnly LegIndex As Integer
    Public ReadOnly BuyInfoList As New List(Of TradeLegInfo)
    Public ReadOnly SellInfolist As New List(Of TradeLegInfo)

    ''' <summary>
    ''' Fills that are neither Buy nor Sell are dropped without error.
    ''' </summary>
    Public Sub Add(tradeLegInfo As TradeLegInfo)
        If tradeLegInfo.BuySell = BuySell.Buy Then
            BuyInfoList.Add(tradeLegInfo)
        ElseIf tradeLegInfo.BuySell = BuySell.Sell Then
            SellInfolist.Add(tradeLegInfo)
        End If
    End Sub
    ''' <summary>
    ''' For any side other than Buy or Sell the function ends without a Return, so the result is
    ''' Nothing.
    ''' </summary>
    Public Function GetOpenInfo(buySell As BuySell) As List(Of TradeLegInfo)
        If buySell = BuySell.Buy Then
            Return GetOpenBuys()
        ElseIf buySell = BuySell.Sell Then
            Return GetOpenSells()
        End If
    End Function
    Public Function GetOpenInfo(buySell As BuySell, net As Integer) As List(Of TradeLegInfo)
        If buySell = BuySell.Buy Then
            Return GetOpenBuys(net)
        ElseIf buySell = BuySell.Sell Then
            Return GetOpenSells(net)
        End If
    End Function

    Public Function GetOpenBuys() As List(Of TradeLegInfo)
        Dim orderedBuyList = BuyInfoList.OrderBy(Function(x) x.ExchangeTime).ThenBy(Function(x) x.TradeID).ToList()
        Dim openBuys As New List(Of TradeLegInfo)

        ' Pairs fills by count, not by volume. With 3 buys and 1 sell, the buys at positions 1 and
        ' 2 in time order are returned, whatever their sizes.
        Dim idx = Math.Min(BuyInfoList.Count, SellInfolist.Count)
        For index As Integer = idx To BuyInfoList.Count - 1
            openBuys.Add(orderedBuyList(index))
        Next
        Return openBuys
    End Function
    Public Function GetOpenSells() As List(Of TradeLegInfo)
        Dim orderedSellList = SellInfolist.OrderBy(Function(x) x.ExchangeTime).ThenBy(Function(x) x.TradeID).ToList()
        Dim openSells As New List(Of TradeLegInfo)

        Dim idx = Math.Min(BuyInfoList.Count, SellInfolist.Count)
        For index As Integer = idx To SellInfolist.Count - 1
            openSells.Add(orderedSellList(index))
        Next
        Return openSells
    End Function


    Public Function GetOpenBuys(net As Integer) As List(Of TradeLegInfo)
        ' Ties on ExchangeTime fall back to TradeID compared as text, so "10" sorts before "9".
        Dim orderedBuys As List(Of TradeLegInfo) = BuyInfoList.OrderBy(Function(x) x.ExchangeTime).ThenBy(Function(x) x.TradeID).ToList()
        Dim orderedSells As List(Of TradeLegInfo) = SellInfolist.OrderBy(Function(x) x.ExchangeTime).ThenBy(Function(x) x.TradeID).ToList()

        ' Based on the net quantity, find the oldest buys
        '  These open buys and open sells will allow us to remove any closed trades
        Dim currentBuyIndex As Integer = 0
        Dim currentSellIndex As Integer = 0
        ' With no sells the loop below never runs, and the whole first buy is left over.
        Dim currentBuyVol = If(orderedBuys.Count > 0, orderedBuys(currentBuyIndex).Volume, 0)
        Dim currentSellVol = If(orderedSells.Count > 0, orderedSells(currentSellIndex).Volume, 0)

        ' Allocate volume to match buys and sells, but keep the oldest leftover buys
        While currentBuyIndex < orderedBuys.Count AndAlso currentSellIndex < orderedSells.Count
            If currentBuyVol = 0 AndAlso currentSellVol = 0 Then
                currentBuyIndex += 1
                currentSellIndex += 1
                If currentBuyIndex < orderedBuys.Count Then
                    currentBuyVol = orderedBuys(currentBuyIndex).Volume
                End If
                If currentSellIndex < orderedSells.Count Then
                    currentSellVol = orderedSells(currentSellIndex).Volume
                End If
            ElseIf currentBuyVol = 0 Then
                currentBuyIndex += 1
                If currentBuyIndex < orderedBuys.Count Then
                    currentBuyVol = orderedBuys(currentBuyIndex).Volume
                End If
            ElseIf currentSellVol = 0 Then
                currentSellIndex += 1
                If currentSellIndex < orderedSells.Count Then
                    currentSellVol = orderedSells(currentSellIndex).Volume
                End If
            Else
                Dim matchedVol = Math.Min(currentBuyVol, currentSellVol)
                currentBuyVol -= matchedVol
                currentSellVol -= matchedVol
            End If
        End While

        ' Now take the oldest buys up to the net open amount
        Dim targetNet = Math.Abs(net)
        Dim allocated As Integer = 0
        Dim openBuys As New List(Of TradeLegInfo)

        ' Take the oldest leftover buys (from currentBuyIndex) up to targetNet
        If currentBuyIndex < orderedBuys.Count AndAlso currentBuyVol > 0 AndAlso allocated < targetNet Then
            Dim tradeInfo As TradeLegInfo = orderedBuys(currentBuyIndex)
            Dim volToAdd As Integer = Math.Min(targetNet - allocated, currentBuyVol)
            If volToAdd > 0 Then
                ' A whole fill is returned as the same instance held in BuyInfoList, so changing
                ' it changes the stored fill. A partial fill is a copy.
                openBuys.Add(If(volToAdd = tradeInfo.Volume, tradeInfo, tradeInfo.CloneWithVolume(volToAdd)))
                allocated += volToAdd
            End If
            currentBuyIndex += 1
        End If

        ' If there are more buys beyond the current one, add them up to the targetNet
        While currentBuyIndex < orderedBuys.Count AndAlso allocated < targetNet
            Dim tradeInfo As TradeLegInfo = orderedBuys(currentBuyIndex)
            Dim volToAdd As Integer = Math.Min(tradeInfo.Volume, targetNet - allocated)
            openBuys.Add(If(volToAdd = tradeInfo.Volume, tradeInfo, tradeInfo.CloneWithVolume(volToAdd)))
            allocated += volToAdd
            currentBuyIndex += 1
        End While

        Return openBuys
    End Function

    Public Function GetOpenSells(net As Integer) As List(Of TradeLegInfo)
        ' Mirror of GetOpenBuys(net) with the sides swapped. Keep both in step.
        Dim orderedBuys As List(Of TradeLegInfo) = BuyInfoList.OrderBy(Function(x) x.ExchangeTime).ThenBy(Function(x) x.TradeID).ToList()
        Dim orderedSells As List(Of TradeLegInfo) = SellInfolist.OrderBy(Function(x) x.ExchangeTime).ThenBy(Function(x) x.TradeID).ToList()

        ' Based on the net quantity, find the oldest sells
        ' These open buys and open sells will allow us to remove any closed trades
        Dim currentBuyIndex As Integer = 0
        Dim currentSellIndex As Integer = 0
        Dim currentBuyVol = If(orderedBuys.Count > 0, orderedBuys(currentBuyIndex).Volume, 0)
        Dim currentSellVol = If(orderedSells.Count > 0, orderedSells(currentSellIndex).Volume, 0)

        ' Allocate volume to match buys and sells, but keep the oldest leftover sells
        While currentBuyIndex < orderedBuys.Count AndAlso currentSellIndex < orderedSells.Count
            If currentBuyVol = 0 AndAlso currentSellVol = 0 Then
                currentBuyIndex += 1
                currentSellIndex += 1
                If currentBuyIndex < orderedBuys.Count Then currentBuyVol = orderedBuys(currentBuyIndex).Volume
                If currentSellIndex < orderedSells.Count Then currentSellVol = orderedSells(currentSellIndex).Volume
            ElseIf currentBuyVol = 0 Then
                currentBuyIndex += 1
                If currentBuyIndex < orderedBuys.Count Then currentBuyVol = orderedBuys(currentBuyIndex).Volume
            ElseIf currentSellVol = 0 Then
                currentSellIndex += 1
                If currentSellIndex < orderedSells.Count Then currentSellVol = orderedSells(currentSellIndex).Volume
            Else
                Dim matchedVol = Math.Min(currentBuyVol, currentSellVol)
                currentBuyVol -= matchedVol
                currentSellVol -= matchedVol
            End If
        End While

        ' Now take the oldest sells up to the net open amount
        Dim targetNet = Math.Abs(net)
        Dim allocated As Integer = 0
        Dim openSells As New List(Of TradeLegInfo)

        ' Take the oldest leftover sells (from currentSellIndex) up to targetNet
        If currentSellIndex < orderedSells.Count AndAlso currentSellVol > 0 AndAlso allocated < targetNet Then
            Dim tradeInfo = orderedSells(currentSellIndex)
            Dim volToAdd = Math.Min(targetNet - allocated, currentSellVol)
            If volToAdd > 0 Then
                openSells.Add(If(volToAdd = tradeInfo.Volume, tradeInfo, tradeInfo.CloneWithVolume(volToAdd)))
                allocated += volToAdd
            End If
            currentSellIndex += 1
        End If

        ' If there are more sells beyond the current one, add them up to the targetNet
        While currentSellIndex < orderedSells.Count AndAlso allocated < targetNet
            Dim tradeInfo = orderedSells(currentSellIndex)
            Dim volToAdd As Integer = Math.Min(tradeInfo.Volume, targetNet - allocated)
            openSells.Add(If(volToAdd = tradeInfo.Volume, tradeInfo, tradeInfo.CloneWithVolume(volToAdd)))
            allocated += volToAdd
            currentSellIndex += 1
        End While

        Return openSells
    End Function

End Class
