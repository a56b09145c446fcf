''' <summary>
''' Given an Order object and MBO object provides a mechanism to derive current order position in the book
''' </summary>
Public Class OrderPosition

    ''' <summary>
    ''' The book entry being positioned; when no order matched it is Nothing, all counts stay 0 and
    ''' IsEmpty stays True.
    ''' </summary>
    Public ReadOnly Property Order As MBOOrder

    Public ReadOnly Property OrdersTotal As Integer
        Get
            Return miOrdersTotal
        End Get
    End Property
    Private miOrdersTotal As Integer = 0

    Public ReadOnly Property OrdersAhead As Integer
        Get
            Return miOrdersAhead
        End Get
    End Property
    Private miOrdersAhead As Integer

    Public ReadOnly Property VolumeTotal As Integer
        Get
            Return miVolumeTotal
        End Get
    End Property
    Private miVolumeTotal As Integer = 0

    Public ReadOnly Property VolumeAhead As Integer
        Get
            Return miVolumeAhead
        End Get
    End Property
    Private miVolumeAhead As Integer = 0

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return mbIsEmpty
        End Get
    End Property
    Private mbIsEmpty As Boolean = True

    Public Sub New(poMBOOrder As MBOOrder, poMBO As MarketByOrder)
        If Not poMBOOrder Is Nothing AndAlso Not poMBO Is Nothing Then
            Me.Order = poMBOOrder
            Init(poMBO)
        End If
    End Sub

    ''' <summary>
    ''' The exchange order ID's text before the first underscore is parsed as a number and matched
    ''' against book OrderIDs; for example, an ID of 12345_2 looks up order 12345.
    ''' </summary>
    Public Sub New(poOrder As Order, poMBO As MarketByOrder)
        If Not poMBO Is Nothing AndAlso Not poOrder Is Nothing AndAlso Not poOrder.ExchangeOrderID = "" Then
            Dim sID As String = poOrder.ExchangeOrderID.Split("_"c)(0)
            Dim iID As Long = 0

            If Long.TryParse(sID, iID) Then
                ' Orders is keyed by OrderID, so at most one order matches; if none matches, Order
                ' is left as Nothing.
                Me.Order = (From o In poMBO.Orders.Values Where o.OrderID = iID).SingleOrDefault
            End If

            ' Init runs even when parsing failed, and it does nothing while Order is Nothing.
            Init(poMBO)
        End If
    End Sub

    ''' <summary>
    ''' Same lookup as the Order overload, taking the exchange ID from an OrderAction instead.
    ''' </summary>
    Public Sub New(poOrder As OrderAction, poMBO As MarketByOrder)
        If Not poMBO Is Nothing AndAlso Not poOrder Is Nothing AndAlso Not poOrder.ExchangeOrderID = "" Then
            Dim sID As String = poOrder.ExchangeOrderID.Split("_"c)(0)
            Dim iID As Long = 0

            If Long.TryParse(sID, iID) Then
                Me.Order = (From o In poMBO.Orders.Values Where o.OrderID = iID).SingleOrDefault
            End If

            Init(poMBO)
        End If
    End Sub

    ''' <summary>
    ''' Finds the order's price level on its side and counts the orders there with a lower Priority
    ''' as ahead of it. For example, a level holding priorities 1, 2 and 4 with volumes 5, 3 and 2
    ''' gives the priority-4 order OrdersAhead 2, VolumeAhead 8, OrdersTotal 3 and VolumeTotal 10.
    ''' </summary>
    Private Sub Init(poMBO As MarketByOrder)
        Try
            If Me.Order IsNot Nothing Then
                Dim oPriceLevel As MBOPriceLevel = Nothing

                If Me.Order.BidOffer = BidOffer.BID Then
                    poMBO.Bids.TryGetValue(Me.Order.Price, oPriceLevel)
                Else
                    poMBO.Offers.TryGetValue(Me.Order.Price, oPriceLevel)
                End If

                ' With no level at the order's price in this book, the position is reset to empty.
                If oPriceLevel IsNot Nothing Then
                    Dim voSelectedOrders = From oOrder In oPriceLevel.Orders Where oOrder.Priority < Me.Order.Priority
                    ' One pass folds the count and volume of the orders ahead into a tuple that
                    ' starts at (0, 0).
                    Dim tpAcc = (voSelectedOrders).Aggregate(
                        Tuple.Create(0, 0),
                        Function(acc, a)
                            Return Tuple.Create(acc.Item1 + 1, acc.Item2 + a.Volume)
                        End Function
                    )

                    miOrdersTotal = oPriceLevel.NumOfOrders
                    miOrdersAhead = tpAcc.Item1
                    miVolumeTotal = oPriceLevel.Volume
                    miVolumeAhead = tpAcc.Item2
                    mbIsEmpty = False
                Else
                    miOrdersTotal = 0
                    miOrdersAhead = 0
                    miVolumeTotal = 0
                    miVolumeAhead = 0
                    mbIsEmpty = True
                End If
            End If
        Catch ex As Exception
            ' Any exception is traced and not rethrown, so the values set before the failure
            ' remain.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

End Class
