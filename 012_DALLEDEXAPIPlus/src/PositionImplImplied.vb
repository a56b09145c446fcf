' Presents a multi-leg strategy market's position as implied from the account's own positions in
' each leg market. Init finds each leg's Position, stores it index-aligned with its MarketLeg, and
' subscribes to the leg's complete and update events. Those handlers call UpdatePosition, which
' rebuilds an immutable ImpliedPosition snapshot and then raises events on the owning
' PositionReal. The buy and sell counts read that snapshot, adding the strategy's own message
' counts when the market supports implied orders. Net, DayNet and the fill-price totals are
' instead computed on every read, from the legs or from the owning position's orders. Until Init
' has run the leg lists are empty, so Net is 0 and the counts come only from the initial zero
' snapshot.
Imports T4.Api
Imports T4Message

Public Class PositionImplImplied
  Implements IPositionImpl


#Region "Class Variables"

  ''' <summary>
  ''' Owning position; it supplies the strategy market, account, host lock, own orders and message,
  ''' and the events this class raises.
  ''' </summary>
  Private ReadOnly moPosition As PositionReal
  ''' <summary>
  ''' Latest snapshot built by UpdatePosition, replaced whole each time; the all-zero, balanced
  ''' starting value is what Buys, Sells and ImpliedBalanced report until the first update.
  ''' </summary>
  Private moImpliedDetails As New ImpliedPosition(0, 0, True, 0, 0, Nothing, Nothing, Nothing, Nothing)
  ''' <summary>
  ''' Account positions for the strategy's legs found in Init; legs with no account position are
  ''' left out, so an index here need not equal the leg's number in the market.
  ''' </summary>
  Private ReadOnly moLegPositions As New List(Of Position)
  ''' <summary>
  ''' The market leg of each entry in moLegPositions, at the same index.
  ''' </summary>
  Private ReadOnly moLegs As New List(Of MarketLeg)
  ''' <summary>
  ''' Set to zero in the constructor and not reassigned anywhere in this class, so AverageOpenPrice
  ''' always reports it.
  ''' </summary>
  Private moAverageOpenPrice As Price

#End Region


#Region "Initialization"

  Public Sub New(ByVal poPos As PositionReal)
    moPosition = poPos
    moAverageOpenPrice = New Price(0D)
  End Sub

  ''' <summary>
  ''' Collects each leg's account position under the host read lock and subscribes to its events. If
  ''' every collected position is already complete, or none was found, the snapshot is built and
  ''' completion raised at once; otherwise LegPositionComplete does so when the last leg completes.
  ''' </summary>
  Public Sub Init() Implements IPositionImpl.Init
    Dim bAllComplete As Boolean
    moPosition.Host.EnterReadLock("StrategyPosition.Init()", -1)
    Try
      bAllComplete = True
      For leg As Integer = 0 To moPosition.Market.Legs.Count - 1
        Dim oLeg As MarketLeg = moPosition.Market.Legs(leg)
        Dim oPosn As Position = moPosition.Account.Positions.Item(oLeg.Market)
        ' A leg with no position is skipped in both lists together, which keeps moLegPositions and
        ' moLegs the same length and aligned by index.
        If oPosn IsNot Nothing Then
          moLegPositions.Add(oPosn)
          moLegs.Add(oLeg)
          AddHandler oPosn.PositionComplete, AddressOf LegPositionComplete
          AddHandler oPosn.PositionUpdate, AddressOf LegPositionUpdate
          If oPosn.Complete = False Then
            bAllComplete = False
          End If
        Else
        End If
      Next leg

      If bAllComplete = True Then
        UpdatePosition(False)
        moPosition.RaisePositionComplete()
      End If
    Catch ex As System.Exception
      ErrorTrace("StrategyPosition.Init(), Error: {0}", ex)
    Finally
      ' Released in Finally so a failure while collecting legs still frees the lock.
      moPosition.Host.ExitLock("StrategyPosition.Init()")
    End Try
  End Sub

#End Region

  ''' <summary>
  ''' Detaches the handlers added in Init so leg positions stop calling into this object; the lists
  ''' themselves are kept.
  ''' </summary>
  Public Sub Dispose() Implements IPositionImpl.Dispose
    For Each leg As Position In moLegPositions
      RemoveHandler leg.PositionComplete, AddressOf LegPositionComplete
      RemoveHandler leg.PositionUpdate, AddressOf LegPositionUpdate
    Next leg
  End Sub


#Region "Properties"

  Public ReadOnly Property IsImplied() As Boolean Implements IPositionImpl.IsImplied
    Get
      Return True
    End Get
  End Property

  Public ReadOnly Property ImpliedBalanced() As Boolean Implements IPositionImpl.ImpliedBalanced
    Get
      Return moImpliedDetails.Balanced
    End Get
  End Property

  ''' <summary>
  ''' The number of orders to buy this market
  ''' </summary>

  Public ReadOnly Property Buys() As Integer Implements IPositionImpl.Buys
    Get
      ' When the strategy market also trades directly, its own counts from the message are added
      ' to the leg-implied count.
      If moPosition.Market.IsOrderTypeSupported(OrderType.Implied) Then
        Return moImpliedDetails.Buys + moPosition.Message.Buys
      Else
        Return moImpliedDetails.Buys
      End If
    End Get
  End Property

  ''' <summary>
  ''' The number of orders to sell this Market 
  ''' </summary>

  Public ReadOnly Property Sells() As Integer Implements IPositionImpl.Sells
    Get
      If moPosition.Market.IsOrderTypeSupported(OrderType.Implied) Then
        Return moImpliedDetails.Sells + moPosition.Message.Sells
      Else
        Return moImpliedDetails.Sells
      End If
    End Get
  End Property

  ''' <summary>
  ''' Controls whether the UPL should be calculated 
  ''' </summary>

  Public ReadOnly Property CalculateUPL() As Boolean Implements IPositionImpl.CalculateUPL
    Get
      ' Always False here, unlike the direct implementation.
      Return False
    End Get
  End Property

  ''' <summary>
  ''' The position of orders one has in his hands  
  ''' </summary>
  ''' <remarks>
  ''' The net position is calculated with the bought and sold orders of this products. 
  ''' In case of market legs the leg nets will be divided by the leg volumes.
  ''' </remarks>

  Public ReadOnly Property Net() As Integer
    Get
      ' The implied net is the smallest whole number of strategy units every leg's net covers,
      ' signed by the leg that gives that minimum, and forced to zero when legs disagree in
      ' direction. With leg volumes +1 and -1, nets +5 and -3 give min(5, 3) = 3, and -3 against
      ' volume -1 keeps it +3; if the second net were +3, that leg mismatches while the first
      ' matches, so Net is 0.
      Dim iImpliedMin As Integer = Integer.MaxValue
      Dim iImpliedIndex As Integer = -1

      For leg As Integer = 0 To moLegPositions.Count - 1
        ' Integer division truncates toward zero, so a leg net of 5 with volume 2 counts as 2
        ' units.
        Dim iLegAbsNet As Integer = Math.Abs(moLegPositions(leg).Net \ moLegs(leg).Volume)
        If iLegAbsNet < iImpliedMin Then
          iImpliedMin = iLegAbsNet
          iImpliedIndex = leg
        End If
      Next leg
      ' The result takes the sign of net divided by volume for the leg that gave the minimum. On
      ' a tie, the first such leg is used.
      If moLegPositions.Count > 0 AndAlso iImpliedIndex <> -1 Then
        If Math.Sign(moLegPositions(iImpliedIndex).Net) * Math.Sign(moLegs(iImpliedIndex).Volume) < 0 Then
          iImpliedMin *= -1
        End If
      End If
      ' A leg counts as mismatched when its net's sign differs from its volume's sign, which
      ' includes a flat leg (sign 0). All legs mismatched keeps the value; a mix of matched and
      ' mismatched legs means no consistent implied position.
      Dim iNonMatchingLegCount As Integer = 0
      For leg As Integer = 0 To moLegPositions.Count - 1
        If Math.Sign(moLegs(leg).Volume) <> Math.Sign(moLegPositions(leg).Net) Then
          iNonMatchingLegCount += 1
        End If
      Next leg
      If iNonMatchingLegCount <> 0 AndAlso iNonMatchingLegCount <> moLegPositions.Count Then
        iImpliedMin = 0
      End If

      ' Still MaxValue only when there are no legs, which then reports 0.
      If iImpliedMin = Integer.MaxValue Then
        Return 0
      Else
        Return iImpliedMin
      End If
    End Get
  End Property

  ''' <summary>
  ''' Returns the day net of the implied position
  ''' </summary>
  ''' <remarks>implied/strategies</remarks>
  ''' 

  Public ReadOnly Property DayNet() As Integer
    Get
      ' Same calculation as Net, worked over each leg's DayNet.
      Dim iImpliedMin As Integer = Integer.MaxValue
      Dim iImpliedIndex As Integer = -1

      For leg As Integer = 0 To moLegPositions.Count - 1
        Dim iLegAbsNet As Integer = Math.Abs(moLegPositions(leg).DayNet \ moLegs(leg).Volume)
        If iLegAbsNet < iImpliedMin Then
          iImpliedMin = iLegAbsNet
          iImpliedIndex = leg
        End If
      Next leg
      If moLegPositions.Count > 0 AndAlso iImpliedIndex <> -1 Then
        If Math.Sign(moLegPositions(iImpliedIndex).DayNet) * Math.Sign(moLegs(iImpliedIndex).Volume) < 0 Then
          iImpliedMin *= -1
        End If
      End If
      Dim iNonMatchingLegCount As Integer = 0
      For leg As Integer = 0 To moLegPositions.Count - 1
        If Math.Sign(moLegs(leg).Volume) <> Math.Sign(moLegPositions(leg).DayNet) Then
          iNonMatchingLegCount += 1
        End If
      Next leg
      If iNonMatchingLegCount <> 0 AndAlso iNonMatchingLegCount <> moLegPositions.Count Then
        iImpliedMin = 0
      End If

      If iImpliedMin = Integer.MaxValue Then
        Return 0
      Else
        Return iImpliedMin
      End If
    End Get
  End Property

  ''' <summary>
  ''' Return the average open price for all trades that make up the position.  
  ''' </summary>

  Public ReadOnly Property AverageOpenPrice() As Price Implements IPositionImpl.AverageOpenPrice
    Get
      Return moAverageOpenPrice
    End Get
  End Property

  ''' <summary>
  ''' The number of orders to be bought on this market today
  ''' </summary>

  Public ReadOnly Property DayBuys() As Integer Implements IPositionImpl.DayBuys
    Get
      ' Same rule as Buys, applied to today's counts.
      If moPosition.Market.IsOrderTypeSupported(OrderType.Implied) Then
        Return moImpliedDetails.DayBuys + moPosition.Message.DayBuys
      Else
        Return moImpliedDetails.DayBuys
      End If
    End Get
  End Property

  ''' <summary>
  ''' The number of orders to be sold on this market today  
  ''' </summary>

  Public ReadOnly Property DaySells() As Integer Implements IPositionImpl.DaySells
    Get
      If moPosition.Market.IsOrderTypeSupported(OrderType.Implied) Then
        Return moImpliedDetails.DaySells + moPosition.Message.DaySells
      Else
        Return moImpliedDetails.DaySells
      End If
    End Get
  End Property

  ''' <summary>
  ''' Returns the sum of the prices of today's executed buy trades 
  ''' </summary>

  Public ReadOnly Property DayTotalBuyFillPrice() As System.Nullable(Of Price) Implements IPositionImpl.DayTotalBuyFillPrice
    Get
      ' Adds each trade's price once, not weighted by quantity, over current-day trades on the
      ' owning position's buy orders; an order with no trades adds nothing.
      Dim decTradeSumTotalBuy As Decimal = 0.0D '' sum of prices
      For Each order As Order In moPosition.Orders
        If order.BuySell = BuySell.Buy Then
          For Each curTrade As Trade In order.Trades.Trades
            If curTrade.IsCurrentDayTrade Then
              decTradeSumTotalBuy = decTradeSumTotalBuy + curTrade.Price.DecimalValue
            End If
          Next
        End If
      Next
      Return Price.FromDecimalN(decTradeSumTotalBuy)
    End Get
  End Property


  ''' <summary>
  ''' Returns the sum of the prices of today's executed sell trades
  ''' </summary>

  Public ReadOnly Property DayTotalSellFillPrice() As System.Nullable(Of Price) Implements IPositionImpl.DayTotalSellFillPrice
    Get
      ' Mirror of DayTotalBuyFillPrice for sell orders.
      Dim decTradeSumTotalSell As Decimal = 0.0D '' sum of prices
      For Each order As Order In moPosition.Orders
        If order.BuySell = BuySell.Sell Then
          For Each curTrade As Trade In order.Trades.Trades
            If curTrade.IsCurrentDayTrade Then
              decTradeSumTotalSell = decTradeSumTotalSell + curTrade.Price.DecimalValue
            End If
          Next
        End If
      Next
      Return Price.FromDecimalN(decTradeSumTotalSell)
    End Get
  End Property

  ''' <summary>
  ''' Returns the sum of the prices of all the executed buy trades 
  ''' </summary>

  Public ReadOnly Property TotalBuyFillPrice() As System.Nullable(Of Price) Implements IPositionImpl.TotalBuyFillPrice
    Get
      ' Like DayTotalBuyFillPrice but without the current-day filter, so every trade on a buy
      ' order counts.
      Dim decTradeSumTotalBuy As Decimal = 0.0D '' sum of prices
      For Each order As Order In moPosition.Orders
        If order.BuySell = BuySell.Buy Then
          For Each curTrade As Trade In order.Trades.Trades
            decTradeSumTotalBuy = decTradeSumTotalBuy + curTrade.Price.DecimalValue
          Next
        End If
      Next
      Return Price.FromDecimalN(decTradeSumTotalBuy)
    End Get
  End Property


  ''' <summary>
  ''' Returns the sum of the prices of all the executed sell trades
  ''' </summary>

  Public ReadOnly Property TotalSellFillPrice() As System.Nullable(Of Price) Implements IPositionImpl.TotalSellFillPrice
    Get
      Dim decTradeSumTotalSell As Decimal = 0.0D '' sum of prices
      For Each order As Order In moPosition.Orders
        If order.BuySell = BuySell.Sell Then
          For Each curTrade As Trade In order.Trades.Trades
            decTradeSumTotalSell = decTradeSumTotalSell + curTrade.Price.DecimalValue
          Next
        End If
      Next
      Return Price.FromDecimalN(decTradeSumTotalSell)
    End Get
  End Property

#End Region

#Region "UpdatePosition"

  ''' <summary>
  ''' Rebuilds the snapshot from the legs and, unless only UPL changed, raises an update on the
  ''' owning position. An exception is logged and leaves the previous snapshot in place, but the
  ''' update event is still raised afterwards.
  ''' </summary>
  Private Sub UpdatePosition(ByVal pbUPLOnly As Boolean)
    Try

      ' Nothing for an Integer is 0, so with no legs or no market all four counts stay 0.
      Dim iImpliedBuys As Integer = Nothing
      Dim iImpliedSells As Integer = Nothing
      Dim iImpliedDayBuys As Integer = 0
      Dim iImpliedDaySells As Integer = 0

      Dim decTotalBuyFillPrice As Decimal = 0.0D
      Dim decTotalSellFillPrice As Decimal = 0.0D

      Dim decDayTotalBuyFillPrice As Decimal = 0.0D
      Dim decDayTotalSellFillPrice As Decimal = 0.0D


      ''Null Pointer check Multiple resolver reason 
      If (moPosition.Market IsNot Nothing) Then
        For iLegNumber As Integer = 0 To moLegPositions.Count - 1
          Dim oLegPosition As Position = moLegPositions(iLegNumber)
          Dim oLeg As MarketLeg = moLegs(iLegNumber)
          Dim iAbsVolume As Integer = Math.Abs(oLeg.Volume)

          ' The first leg seeds the counts and later legs can only lower them, so each count is
          ' the fewest whole strategy units all legs can supply.
          If iLegNumber = 0 Then
            ' For a leg with negative volume, selling that leg corresponds to buying the strategy,
            ' so its sells feed implied buys and its buys feed implied sells.
            If oLeg.Volume < 0 Then
              iImpliedBuys = oLegPosition.Sells \ iAbsVolume
              iImpliedSells = oLegPosition.Buys \ iAbsVolume
              iImpliedDayBuys = oLegPosition.DaySells \ iAbsVolume
              iImpliedDaySells = oLegPosition.DayBuys \ iAbsVolume
            Else
              iImpliedBuys = oLegPosition.Buys \ iAbsVolume
              iImpliedSells = oLegPosition.Sells \ iAbsVolume
              iImpliedDayBuys = oLegPosition.DayBuys \ iAbsVolume
              iImpliedDaySells = oLegPosition.DaySells \ iAbsVolume
            End If
          Else
            If oLeg.Volume < 0 Then
              iImpliedBuys = Math.Min(iImpliedBuys, oLegPosition.Sells \ iAbsVolume)
              iImpliedSells = Math.Min(iImpliedSells, oLegPosition.Buys \ iAbsVolume)
              iImpliedDayBuys = Math.Min(iImpliedDayBuys, oLegPosition.DaySells \ iAbsVolume)
              iImpliedDaySells = Math.Min(iImpliedDaySells, oLegPosition.DayBuys \ iAbsVolume)
            Else
              iImpliedBuys = Math.Min(iImpliedBuys, oLegPosition.Buys \ iAbsVolume)
              iImpliedSells = Math.Min(iImpliedSells, oLegPosition.Sells \ iAbsVolume)
              iImpliedDayBuys = Math.Min(iImpliedDayBuys, oLegPosition.DayBuys \ iAbsVolume)
              iImpliedDaySells = Math.Min(iImpliedDaySells, oLegPosition.DaySells \ iAbsVolume)
            End If
          End If
        Next iLegNumber
      End If

      ' The per-side minimums can imply a different net than Net, which is worked out from the
      ' legs' nets, so one side is adjusted until the difference matches. With volumes +1 and -1,
      ' leg buys/sells 5/3 and 0/4 give implied buys min(5, 4) = 4 and sells min(3, 0) = 0, a
      ' difference of 4, while Net is min(2, 4) = 2, so buys becomes 2 + 0 = 2.
      Dim iNewNet As Integer = Net
      Dim iImpliedMatchedNet As Integer = Math.Abs(iImpliedBuys - iImpliedSells)
      If iImpliedMatchedNet <> Math.Abs(iNewNet) Then
        ' A flat net makes both sides equal by copying sells into buys.
        If iNewNet = 0 Then
          iImpliedBuys = iImpliedSells
        ElseIf iNewNet > 0 Then
          If iImpliedBuys > iImpliedSells Then
            iImpliedBuys = iNewNet + iImpliedSells
          Else
            iImpliedSells = iNewNet + iImpliedBuys
          End If
        ElseIf iNewNet < 0 Then
          If iImpliedBuys > iImpliedSells Then
            iImpliedSells = iNewNet + iImpliedBuys
          Else
            iImpliedBuys = iNewNet + iImpliedSells
          End If
        End If
      End If

      ' Same reconciliation for today's counts against DayNet.
      Dim iNewDayNet As Integer = DayNet
      Dim iImpliedMatchedDayNet As Integer = Math.Abs(iImpliedDayBuys - iImpliedDaySells)
      If iImpliedMatchedDayNet <> Math.Abs(iNewDayNet) Then
        If iNewDayNet = 0 Then
          iImpliedDayBuys = iImpliedDaySells
        ElseIf iNewDayNet > 0 Then
          If iImpliedDayBuys > iImpliedDaySells Then
            iImpliedDayBuys = iNewDayNet + iImpliedDaySells
          Else
            iImpliedDaySells = iNewDayNet + iImpliedDayBuys
          End If
        ElseIf iNewDayNet < 0 Then
          If iImpliedDayBuys > iImpliedDaySells Then
            iImpliedDaySells = iNewDayNet + iImpliedDayBuys
          Else
            iImpliedDayBuys = iNewDayNet + iImpliedDaySells
          End If
        End If
      End If

      ' Balanced is evaluated here from the legs' current totals and stored in the snapshot.
      ' Replacing the whole object means readers of ImpliedBalanced and the count properties see
      ' values from one calculation.
      moImpliedDetails = New ImpliedPosition(iImpliedBuys, _
                                             iImpliedSells, _
                                             IsImpliedPositionBalanced, _
                                             iImpliedDayBuys, _
                                             iImpliedDaySells, _
                                             Price.FromDecimalN(decTotalBuyFillPrice), _
                                             Price.FromDecimalN(decTotalSellFillPrice), _
                                            Price.FromDecimalN(decDayTotalBuyFillPrice), _
                                            Price.FromDecimalN(decDayTotalSellFillPrice))

    Catch ex As System.Exception
      ErrorTrace("StrategyPosition.UpdatePosition(), Error: {0}", ex)
    End Try
    ' Raised outside the Try so listeners hear of the update even when the calculation failed.
    If pbUPLOnly = False Then
      moPosition.RaisePositionUpdate()
    End If
  End Sub

  ''' <summary>
  ''' Acts only once every collected leg position reports complete; earlier calls return without
  ''' doing anything. A completion event arriving after all legs are complete repeats the update and
  ''' the complete event.
  ''' </summary>
  Private Sub LegPositionComplete(ByVal poPosition As Position)
    For Each oLeg As Position In moLegPositions
      If oLeg.Complete = False Then
        Return
      End If
    Next
    UpdatePosition(False)
    moPosition.RaisePositionComplete()
  End Sub

  ''' <summary>
  ''' Passes the leg's UPL-only flag through, so a UPL-only leg change recalculates the snapshot
  ''' without raising an update on the owning position.
  ''' </summary>
  Private Sub LegPositionUpdate(ByVal poPosition As Position, ByVal pbUPLOnly As Boolean)
    UpdatePosition(pbUPLOnly)
  End Sub

#End Region

#Region "Helper Functions"

  ''' <summary>
  ''' Balanced when every leg is flat; with no legs the count check passes too and the result is
  ''' True. Otherwise every leg must hold the same whole number of strategy units, at least one, and
  ''' all legs must point the same way relative to their volumes. With volumes +1 and -1, nets +3
  ''' and -3 pass (3 units each, both aligned); nets +3 and -2 fail because 2 is not the largest
  ''' exposure 3.
  ''' </summary>
  Private Function IsImpliedPositionBalanced() As Boolean
    Dim iBalancedCount As Integer = 0

    For Each leg As Position In moLegPositions
      If leg.Buys - leg.Sells = 0 Then iBalancedCount += 1
    Next

    If iBalancedCount = moLegPositions.Count Then
      ' all legs balanced
      Return True
    Else
      ' not all legs balanced
      ' So check that there is a balanced pair of positions to make this 
      ' position balance...
      ' Also check that all legs direction produce the same implied direction

      Dim iImpExposed As Integer = 0
      Dim iImpDirection As Integer = 0

      For i As Integer = 0 To moLegPositions.Count - 1
        ' The / here is floating-point division whose result is stored in an Integer, so a
        ' fractional ratio is rounded rather than truncated; the later Mod check rejects any leg
        ' that is not an exact multiple.
        iImpExposed = Math.Max(iImpExposed, Math.Abs(moLegPositions(i).Buys - moLegPositions(i).Sells) / Math.Abs(moLegs(i).Volume))
      Next i

      For i As Integer = 0 To moLegPositions.Count - 1
        Dim iLegVolume As Integer = moLegs(i).Volume
        Dim iLegBuySell As Integer = moLegPositions(i).Buys - moLegPositions(i).Sells
        ' A flat leg, or one holding less than a single strategy unit, makes the position
        ' unbalanced.
        If Math.Abs(iLegBuySell) < Math.Abs(iLegVolume) Then
          Return False
        End If
        If iLegBuySell Mod iLegVolume <> 0 Then
          Return False
        End If
        If iImpExposed <> Math.Abs(iLegBuySell / iLegVolume) Then
          Return False
        End If
        ' Counts legs whose net opposes their volume's sign; a mix of opposed and aligned legs is
        ' unbalanced, while all-opposed still balances.
        If iLegBuySell < 0 AndAlso iLegVolume > 0 Then
          iImpDirection += 1
        ElseIf iLegBuySell > 0 AndAlso iLegVolume < 0 Then
          iImpDirection += 1
        End If
      Next

      If iImpDirection <> 0 AndAlso iImpDirection <> moLegPositions.Count Then
        Return False
      End If
    End If
    Return True
  End Function

#End Region

  ''' <summary>
  ''' Calculated implied position information
  ''' </summary>

  Private Class ImpliedPosition
    ''' <summary>
    ''' Holds one UpdatePosition result; every value is fixed at construction and the properties
    ''' only read them.
    ''' </summary>
    Public Sub New(ByVal piBuys As Integer, _
                   ByVal piSells As Integer, _
                   ByVal pbBalanced As Boolean, _
                   ByVal piDayBuys As Integer, _
                   ByVal piDaySells As Integer, _
                   ByVal poTotalBuyFillPrice As System.Nullable(Of Price), _
                   ByVal poTotalSellFillPrice As System.Nullable(Of Price), _
                   ByVal poDayTotalBuyFillPrice As System.Nullable(Of Price), _
                   ByVal poDayTotalSellFillPrice As System.Nullable(Of Price))
      miBuys = piBuys
      miSells = piSells
      mbBalanced = pbBalanced
      miDayBuys = piDayBuys
      miDaySells = piDaySells
      moTotalBuyFillPrice = poTotalBuyFillPrice
      moTotalSellFillPrice = poTotalSellFillPrice
      moDayTotalBuyFillPrice = poDayTotalBuyFillPrice
      moDayTotalSellFillPrice = poDayTotalSellFillPrice
    End Sub

#Region "Class Variables"

    Private ReadOnly miBuys As Integer = 0
    Private ReadOnly miSells As Integer = 0
    Private ReadOnly mbBalanced As Boolean = True
    Private ReadOnly moDayTotalBuyFillPrice As System.Nullable(Of Price)
    Private ReadOnly moDayTotalSellFillPrice As System.Nullable(Of Price)
    Private ReadOnly miDayBuys As Integer
    Private ReadOnly miDaySells As Integer
    Private ReadOnly moTotalBuyFillPrice As System.Nullable(Of Price)
    Private ReadOnly moTotalSellFillPrice As System.Nullable(Of Price)

#End Region

#Region "Properties"

    ''' <summary>
    ''' The number of buy trades that make up the position
    ''' </summary>

    Public ReadOnly Property Buys() As Integer
      Get
        Return miBuys
      End Get
    End Property


    ''' <summary>
    ''' The number of sell trades that make up the position
    ''' </summary>

    Public ReadOnly Property Sells() As Integer
      Get
        Return miSells
      End Get
    End Property

    ''' <summary>
    ''' The number of day buy trades that make up the position
    ''' </summary>

    Public ReadOnly Property DayBuys() As Integer
      Get
        Return miDayBuys
      End Get
    End Property


    ''' <summary>
    ''' The number of day sell trades that make up the position
    ''' </summary>

    Public ReadOnly Property DaySells() As Integer
      Get
        Return miDaySells
      End Get
    End Property



    Public ReadOnly Property Balanced() As Boolean
      Get
        Return mbBalanced
      End Get
    End Property

    ''' <summary>
    ''' Signed difference of the stored counts, positive when buys exceed sells.
    ''' </summary>
    Public ReadOnly Property Net() As Integer
      Get
        Return miBuys - miSells
      End Get
    End Property

    ''' <summary>
    ''' Returns the day total buy fill price 
    ''' </summary>

    Public ReadOnly Property DayTotalBuyFillPrice() As System.Nullable(Of Price)
      Get
        Return moDayTotalBuyFillPrice
      End Get
    End Property


    ''' <summary>
    ''' Returns the day total sell fill price 
    ''' </summary>

    Public ReadOnly Property DayTotalSellFillPrice() As System.Nullable(Of Price)
      Get
        Return moDayTotalSellFillPrice
      End Get
    End Property

    ''' <summary>
    ''' Same as Net, worked over the stored day counts.
    ''' </summary>
    Public ReadOnly Property DayNet() As Integer
      Get
        Return miDayBuys - miDaySells
      End Get
    End Property


    ''' <summary>
    ''' Returns the total buy fill price 
    ''' </summary>

    Public ReadOnly Property TotalBuyFillPrice() As System.Nullable(Of Price)
      Get
        Return moTotalBuyFillPrice
      End Get
    End Property


    ''' <summary>
    ''' Returns the total sell fill price
    ''' </summary>

    Public ReadOnly Property TotalSellFillPrice() As System.Nullable(Of Price)
      Get
        Return moTotalSellFillPrice
      End Get
    End Property

#End Region

  End Class
End Class
