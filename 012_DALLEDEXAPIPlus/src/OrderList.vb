''' <summary>
''' Keeps the orders tied to a Position keyed by UniqueID and forwards each order's fill events as
''' its own Friend events. Adding an order subscribes to its OrderFill and OrderFillLeg events, and
''' Remove and Clear unsubscribe, so the handlers stay attached exactly while an order is in the
''' list. The nested UpdateList is a separate collection of orders for one account and market that
''' drops duplicates.
''' </summary>
Public Class OrderList
  Implements IEnumerable(Of Order)

  Public Class UpdateList
    Private moHa As New HashArrayList
    Public ReadOnly Account As Account
    Public ReadOnly Market As Market

    Public Historical As Boolean

    Public Sub New(ByVal poAccount As Account, ByVal poMarket As Market)
      Account = poAccount
      Market = poMarket
    End Sub

    Public Sub Add(ByVal poOrder As Order)
      ' Nothing and any order whose UniqueID is already present are ignored, so the first order
      ' added for an ID is the one kept.
      If poOrder IsNot Nothing AndAlso Not moHa.Contains(poOrder.UniqueID) Then
        moHa.Add(poOrder, poOrder.UniqueID)
      End If
    End Sub

    Default Public ReadOnly Property Item(ByVal OrderID As String) As Order
      Get
        Return moHa(OrderID)
      End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As Order
      Get
        Return moHa(index)
      End Get
    End Property

    Public Function Contains(ByVal OrderID As String) As Boolean
      Return moHa.Contains(OrderID)
    End Function

    ''' <summary>
    ''' Returns the count of orders in the update list
    ''' </summary>
    ReadOnly Property Count() As Integer
      Get
        Return moHa.Count
      End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator
      Return moHa.GetEnumerator
    End Function
  End Class

  Private moHost As Host
  Private moPosition As Position
  Private moHash As New Dictionary(Of String, Order)

  Friend Event OrderFill(ByVal poOrder As Order, ByVal poTrade As Trade)
  Friend Event OrderFillLeg(ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)
  Friend Event OrderRemoved(ByVal poOrder As Order)

  Public ReadOnly Property Host() As DALLEDEX.APIPlus.Host
    Get
      Return moHost
    End Get
  End Property


#Region "Public Methods"

  Friend Sub New(ByVal poHost As Host, ByVal poPosition As Position)
    moHost = poHost
    moPosition = poPosition
  End Sub

  Public Sub Add(ByVal poOrder As Order)
    ' A duplicate UniqueID is ignored without replacing the stored order. This also stops a second
    ' set of fill handlers from being attached.
    If Not moHash.ContainsKey(poOrder.UniqueID) Then
      moHash.Add(poOrder.UniqueID, poOrder)
      AddHandlers(poOrder)
    End If
  End Sub

  Friend Sub Remove(ByVal poOrder As Order, Optional ByVal pbRaiseEvent As Boolean = True)
    ' Only an order found in the list has its handlers detached and its own Remove called, with
    ' pbRaiseEvent passed through.
    If moHash.ContainsKey(poOrder.UniqueID) Then
      moHash.Remove(poOrder.UniqueID)
      RemoveHandlers(poOrder)
      poOrder.Remove(pbRaiseEvent)
    End If
  End Sub

  Public Sub Clear()
    ' Unlike Remove, Clear only detaches the handlers; it does not call Remove on the orders.
    For Each loOrder In moHash.Values
      RemoveHandlers(loOrder)
    Next
    moHash.Clear()
  End Sub

  Default Public ReadOnly Property Item(ByVal UniqueID As String) As Order
    Get
      Dim loOrder As Order = Nothing
      ' A missing ID returns Nothing instead of throwing, but a Nothing key still throws from the
      ' Dictionary.
      If moHash.TryGetValue(UniqueID, loOrder) Then
        Return loOrder
      End If
      Return Nothing
    End Get
  End Property

  Public Function Contains(ByVal UniqueID As String) As Boolean
    Return moHash.ContainsKey(UniqueID)
  End Function

  Public ReadOnly Property Count() As Integer
    Get
      Return moHash.Count
    End Get
  End Property

  Public Function Clone() As Dictionary(Of String, Order)
    ' Returns a shallow copy: the dictionary is new, but the Order objects are shared. The copy
    ' can therefore be enumerated while this list changes.
    Return New Dictionary(Of String, Order)(moHash)
  End Function

#End Region

#Region "Private Methods"

#Region "Event Handling"

  Private Sub AddHandlers(ByVal poOrder As Order)
    AddHandler poOrder.OrderFill, AddressOf OrderFillHandler
    AddHandler poOrder.OrderFillLeg, AddressOf OrderFillLegHandler
  End Sub

  Private Sub RemoveHandlers(ByVal poOrder As Order)
    RemoveHandler poOrder.OrderFill, AddressOf OrderFillHandler
    RemoveHandler poOrder.OrderFillLeg, AddressOf OrderFillLegHandler
  End Sub

  Private Sub OrderFillHandler(ByVal poOrder As Order, ByVal poTrade As Trade)
    RaiseEvent OrderFill(poOrder, poTrade)
  End Sub

  Private Sub OrderFillLegHandler(ByVal poOrder As Order, ByVal poTradeLeg As TradeLeg)
    RaiseEvent OrderFillLeg(poOrder, poTradeLeg)
  End Sub

#End Region

#End Region

#Region " IEnumerable Interface Implementation "

  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    ' Both enumerators walk the dictionary values, which come in no guaranteed order. Adding or
    ' removing orders while enumerating throws.
    Return moHash.Values.GetEnumerator
  End Function

  Public Function IEnumerable_GetEnumerator() As System.Collections.Generic.IEnumerator(Of Order) Implements System.Collections.Generic.IEnumerable(Of Order).GetEnumerator
    Return moHash.Values.GetEnumerator
  End Function

#End Region

End Class
