''' <summary>
''' Working order for a price
''' </summary>
''' <remarks></remarks>
Public Class PriceOrder

    Public ReadOnly Order As Order
    Private miWorkingVolume As Integer
    Public ReadOnly Price As Price

    Friend Sub New(ByVal poOrder As Order, ByVal poPrice As Price)
        Order = poOrder
        miWorkingVolume = Order.WorkingVolume
        Price = poPrice
    End Sub

    ''' <summary>
    ''' Update position of order and return delta
    ''' </summary>
    ''' <param name="poOrder"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function Update(ByVal poOrder As Order) As Integer
        ' Returns the change since the last call. For example, a stored 10 and a new working
        ' volume of 7 give -3, and 7 is then stored.
        Dim liCurrentVolume As Integer = poOrder.WorkingVolume - miWorkingVolume
        miWorkingVolume = poOrder.WorkingVolume

        Return liCurrentVolume
    End Function

    ''' <summary>
    ''' order volume at price
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property WorkingVolume() As Integer
        Get
            Return miWorkingVolume
        End Get
    End Property

End Class


''' <summary>
''' All working orders for a price
''' </summary>
''' <remarks></remarks>
Public Class PriceOrders

    'buy/sell pending volume
    Private moBuys As New Dictionary(Of String, PriceOrder)
    Private moSells As New Dictionary(Of String, PriceOrder)

    Private miBuyVolume As Integer = 0
    Private miSellVolume As Integer = 0

    Public ReadOnly Price As Price

#Region "Constructors"

    Friend Sub New(ByVal poPrice As Price)
        Price = poPrice
    End Sub

#End Region

#Region "Updates from Lists"

    ''' <summary>
    ''' update internal lists based on current status of order return true if changes
    ''' </summary>
    ''' <param name="poOrder"></param>
    ''' <remarks></remarks>
    Friend Function Update(ByVal poOrder As Order) As Boolean
        ' A zero volume, a newly added order or a non-zero change in an existing order
        ' returns True.
        Dim lblnUpdated As Boolean = False
        ' A zero working volume takes the order out of this level and always counts as a change,
        ' even if the order was not here.
        If poOrder.WorkingVolume = 0 Then
            Me.Remove(poOrder)
            lblnUpdated = True
        Else
            Dim loOrder As PriceOrder = Nothing
            If poOrder.BuySell = BuySell.Buy Then
                ' The side comes from the order's BuySell, so an order is looked up only in its
                ' own side's dictionary.
                moBuys.TryGetValue(poOrder.UniqueID, loOrder)
            Else
                moSells.TryGetValue(poOrder.UniqueID, loOrder)
            End If

            If loOrder IsNot Nothing Then
                Dim liDelta As Integer = loOrder.Update(poOrder)
                If liDelta <> 0 Then
                    If poOrder.BuySell = BuySell.Buy Then
                        miBuyVolume += liDelta
                    Else
                        miSellVolume += liDelta
                    End If

                    lblnUpdated = True
                End If
            Else
                ' The TryGetValue above guarantees that the key is absent, so Add does not throw
                ' on a duplicate.
                If poOrder.BuySell = BuySell.Buy Then
                    miBuyVolume += poOrder.WorkingVolume
                    moBuys.Add(poOrder.UniqueID, New PriceOrder(poOrder, Price))
                Else
                    miSellVolume += poOrder.WorkingVolume
                    moSells.Add(poOrder.UniqueID, New PriceOrder(poOrder, Price))
                End If
                lblnUpdated = True
            End If
        End If

        Return lblnUpdated
    End Function

    ''' <summary>
    ''' adjust internal lists in response to position change
    ''' </summary>
    ''' <param name="poOrder"></param>
    ''' <remarks></remarks>
    Friend Sub Remove(ByVal poOrder As Order)
        Dim loOrder As PriceOrder = Nothing
        If poOrder.BuySell = BuySell.Buy Then
            moBuys.TryGetValue(poOrder.UniqueID, loOrder)
        Else
            moSells.TryGetValue(poOrder.UniqueID, loOrder)
        End If

        If loOrder IsNot Nothing Then
            ' The level's volume drops by the cached volume, not the order's current one. For
            ' example, a cached 5 lowers BuyVolume by 5.
            Dim liDelta As Integer = -loOrder.WorkingVolume
            If liDelta <> 0 Then
                If poOrder.BuySell = BuySell.Buy Then
                    miBuyVolume += liDelta
                    moBuys.Remove(poOrder.UniqueID)
                Else
                    miSellVolume += liDelta
                    moSells.Remove(poOrder.UniqueID)
                End If
            End If
        End If
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Current order volume at this price
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property BuyVolume() As Integer
        Get
            Return miBuyVolume
        End Get
    End Property

    ''' <summary>
    ''' Current order volume at this price
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property SellVolume() As Integer
        Get
            Return miSellVolume
        End Get
    End Property

    ''' <summary>
    ''' Working buys at this price
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Buys() As IEnumerable(Of PriceOrder)
        Get
            Return moBuys.Values
        End Get
    End Property

    ''' <summary>
    ''' Working sells at this price
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Sells() As IEnumerable(Of PriceOrder)
        Get
            Return moSells.Values
        End Get
    End Property

#End Region

    ''' <summary>
    ''' PositionWorkingOrders keys levels by this string, so it must match Price.ToString.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Price.ToString()
    End Function

End Class
