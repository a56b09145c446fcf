' Keeps one Position per market for an account in a concurrent dictionary keyed by market ID,
' creating each lazily on first lookup through the subclass's CreatePosition. A new position is
' optionally initialised, has its events wired to private handlers that re-raise them from this
' list, and is marked complete if the account already is. Consumers can therefore subscribe once
' to the list's events instead of to every position. Lookups by ID first resolve the market
' through the host's market data.
Imports T4.Definitions
Imports T4.Objects


''' <summary> Holds a list of <see cref="T4.APIPlus.Position" />. </summary>
Public MustInherit Class PositionList

    Friend Event PositionUpdate(poPosition As Position, pbUPLOnly As Boolean)
    Friend Event OrderAdded(poPosition As Position, poOrders As OrderList.UpdateList)
    Friend Event OrderUpdate(sender As Object, e As OrderUpdateEventArgs)
    Friend Event OrderRemoved(poPosition As Position, poOrders As OrderList.UpdateList)
    Friend Event OrderFill(poPosition As Position, poOrder As Order, poTrade As Trade)
    Friend Event OrderFillLeg(poPosition As Position, poOrder As Order, poTradeLeg As TradeLeg)
    Friend Event OrderPerformance(poPosition As Position, poOrders As OrderList.UpdateList, penResponse As ResponsePending)

    Private moHost As Host
    Protected moAccount As Account
    ''' <summary>
    ''' Keyed by Market.MarketID; entries are added only through GetPosition.
    ''' </summary>
    Private moHash As New Concurrent.ConcurrentDictionary(Of String, Position)


    Public ReadOnly Property Host As Host
        Get
            Return moHost
        End Get
    End Property

    Protected Sub New(poHost As Host, poAccount As Account)
        moHost = poHost
        moAccount = poAccount
    End Sub

    ''' <summary>
    ''' An unknown market ID is logged with the current stack and returns Nothing instead of
    ''' throwing, so callers must check the result.
    ''' </summary>
    Protected Function GetPosition(psMarketID As String, Optional pbInit As Boolean = True) As Position
        Dim loMarket As Market = moHost.MarketData.Markets(psMarketID)
        If loMarket Is Nothing Then
            Tracing.ErrorTrace($"PositionList::GetPosition Account [{moAccount.AccountID} - {moAccount.ToString}] Market [{psMarketID}] is nothing" & vbCrLf & Environment.StackTrace)
            Return Nothing
        End If
        Return GetPosition(loMarket, pbInit)
    End Function

    ''' <summary>
    ''' Returns the stored position, or creates, stores and sets up a new one. For example, the
    ''' first call for a market creates and wires its position, and later calls return that same
    ''' instance without wiring its handlers again. pbInit False skips Init so the caller can
    ''' initialise later.
    ''' </summary>
    Protected Function GetPosition(poMarket As Market, Optional pbInit As Boolean = True) As Position
        Dim loPosition As Position = Nothing
        Try
            If poMarket Is Nothing Then
                Trace.WriteLine("PositionList::GetPosition poMarket is nothing", "Error")
                Return Nothing
            End If
            If moHash.TryGetValue(poMarket.MarketID, loPosition) = False Then
                loPosition = CreatePosition(poMarket)
                ' Of two threads creating the same market's position, only the one that stores it
                ' sets it up; the other returns the stored one.
                If Not moHash.TryAdd(poMarket.MarketID, loPosition) Then Return moHash(poMarket.MarketID)
                If pbInit Then
                    loPosition.Init()
                End If
                ' Handlers are attached only by the thread whose TryAdd succeeded, so each stored
                ' position forwards its events once.
                AddHandlers(loPosition)
                ' A position created after the account completed would otherwise miss the
                ' completion notice sent by the list-level RaisePositionComplete.
                If moAccount.Complete Then loPosition.RaisePositionComplete()
            End If
        Catch ex As Exception
            ' The error is logged and rethrown, so callers still see the exception.
            Trace.WriteLine($"PositionList::GetPosition [{moAccount.AccountID}\{poMarket.MarketID}] Error in lock: {ex.ToString}", "Error")
            Throw
        End Try
        Return loPosition
    End Function

    ''' <summary>Implementing classes should return positions of their respective types.</summary>
    Protected MustOverride Function CreatePosition(poMarket As Market) As Position

    Private Sub AddHandlers(poPosition As Position)
      AddHandler poPosition.OrderFill, AddressOf OrderFillHandler
      AddHandler poPosition.OrderFillLeg, AddressOf OrderFillLegHandler
      AddHandler poPosition.OrderAdded, AddressOf OrderAddedHandler
      AddHandler poPosition.OrderRemoved, AddressOf OrderRemovedHandler
      AddHandler poPosition.OrderUpdate, AddressOf OrderUpdateHandler
      AddHandler poPosition.PositionUpdate, AddressOf PositionUpdateHandler
      AddHandler poPosition.OrderPerformance, AddressOf OrderPerformanceHandler
   End Sub

   Private Sub RemoveHandlers(poPosition As Position)
      RemoveHandler poPosition.OrderFill, AddressOf OrderFillHandler
      RemoveHandler poPosition.OrderFillLeg, AddressOf OrderFillLegHandler
      RemoveHandler poPosition.OrderAdded, AddressOf OrderAddedHandler
      RemoveHandler poPosition.OrderRemoved, AddressOf OrderRemovedHandler
      RemoveHandler poPosition.OrderUpdate, AddressOf OrderUpdateHandler
      RemoveHandler poPosition.PositionUpdate, AddressOf PositionUpdateHandler
      RemoveHandler poPosition.OrderPerformance, AddressOf OrderPerformanceHandler
   End Sub

   ''' <summary>
   ''' Indexing creates and initialises a position if none exists, so reading list(market) can add
   ''' an entry; Contains does not.
   ''' </summary>
   Default Public ReadOnly Property Item(Market As Market) As Position
      Get
         Return GetPosition(Market)
      End Get
   End Property

   Public Function Contains(MarketID As String) As Boolean
      Return moHash.ContainsKey(MarketID)
   End Function

   Public ReadOnly Property Count As Integer
      Get
         Return moHash.Count
      End Get
   End Property

   ''' <summary>
   ''' This public GetEnumerator lets For Each run over the list, as PositionListGroup.Init does. It
   ''' yields the dictionary's values, and ConcurrentDictionary enumeration does not throw when
   ''' entries are added during the loop.
   ''' </summary>
   Public Function GetEnumerator() As System.Collections.IEnumerator
      Return moHash.Values.GetEnumerator
   End Function

   ''' <summary>
   ''' Lets subclasses announce a full update, with pbUPLOnly False.
   ''' </summary>
   Protected Sub RaisePositionUpdate(poPosition As Position)
      RaiseEvent PositionUpdate(poPosition, False)
   End Sub

   ''' <summary>
   ''' Reaches only positions already stored; later ones get the notice in GetPosition.
   ''' </summary>
   Friend Sub RaisePositionComplete()
      For Each loPos As Position In moHash.Values
         loPos.RaisePositionComplete()
      Next
   End Sub

   Private Sub PositionUpdateHandler(poPosition As Position, pbUPLOnly As Boolean)
      RaiseEvent PositionUpdate(poPosition, pbUPLOnly)
   End Sub

   Private Sub OrderAddedHandler(poPosition As Position, poOrders As OrderList.UpdateList)
      RaiseEvent OrderAdded(poPosition, poOrders)
   End Sub

   ''' <summary>
   ''' Sender is replaced by this list, while the event arguments pass through unchanged.
   ''' </summary>
   Private Sub OrderUpdateHandler(sender As Object, e As OrderUpdateEventArgs)
      RaiseEvent OrderUpdate(Me, e)
   End Sub

   Private Sub OrderRemovedHandler(poPosition As Position, poOrders As OrderList.UpdateList)
      RaiseEvent OrderRemoved(poPosition, poOrders)
   End Sub

   Private Sub OrderFillHandler(poPosition As Position, poOrder As Order, poTrade As Trade)
      RaiseEvent OrderFill(poPosition, poOrder, poTrade)
   End Sub

   Private Sub OrderFillLegHandler(poPosition As Position, poOrder As Order, poTradeLeg As TradeLeg)
      RaiseEvent OrderFillLeg(poPosition, poOrder, poTradeLeg)
   End Sub

   Private Sub OrderPerformanceHandler(poPosition As Position, poOrders As OrderList.UpdateList, penResponse As ResponsePending)
      RaiseEvent OrderPerformance(poPosition, poOrders, penResponse)
   End Sub

End Class
