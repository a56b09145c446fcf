Imports System.Collections.Immutable

''' <summary>
''' All orders resting at one price on one side, keyed by OrderID. AddOrder and RemoveOrder
''' return new instances and leave this one unchanged.
''' </summary>
Public Class MBOPriceLevel

    Public ReadOnly Price As Price
    Private ReadOnly moOrders As ImmutableDictionary(Of ULong, MBOOrder)
    Public ReadOnly Property Orders As IEnumerable(Of MBOOrder)
        Get
            Return moOrders.Values
        End Get
    End Property

    Private miVolume As Integer?

    ''' <summary>
    ''' Summed on first read and then cached. The cache holds because the order set never
    ''' changes after construction. Example: volumes 5, 10 and 20 give 35. The LINQ Integer sum
    ''' throws OverflowException past Integer.MaxValue.
    ''' </summary>
    Public ReadOnly Property Volume As Integer
        Get
            If Not miVolume.HasValue Then
                miVolume = moOrders.Values.Sum(Function(order As MBOOrder) order.Volume)
            End If
            Return miVolume.Value
        End Get
    End Property

    Public ReadOnly Property NumOfOrders As Integer
        Get
            Return moOrders.Count
        End Get
    End Property

    Friend Sub New(poPrice As Price)
        Me.Price = poPrice
        moOrders = ImmutableDictionary(Of ULong, MBOOrder).Empty
    End Sub

    Private Sub New(poPrice As Price, poOrders As ImmutableDictionary(Of ULong, MBOOrder))
        Me.Price = poPrice
        moOrders = poOrders
    End Sub


    ''' <summary>
    ''' Adds or updates an MBOOrder to the Orders Collection
    ''' </summary>
    ''' <param name="poOrder">The MBOOrder object being added or updated</param>
    ''' <returns>New instance of MBOPriceLevel</returns>
    Friend Function AddOrder(poOrder As MBOOrder) As MBOPriceLevel
        Dim oOrders As ImmutableDictionary(Of ULong, MBOOrder) = moOrders
        oOrders = oOrders.SetItem(poOrder.OrderID, poOrder)

        Return New MBOPriceLevel(Me.Price, oOrders)
    End Function

    ''' <summary>
    ''' Removes an MBOOrder from the Orders Collection
    ''' </summary>
    ''' <param name="poOrder">The MBOOrder object being removed</param>
    ''' <returns>New instance of MBOPriceLevel</returns>
    Friend Function RemoveOrder(poOrder As MBOOrder) As MBOPriceLevel
        ' An unknown OrderID returns this same instance.
        If moOrders.ContainsKey(poOrder.OrderID) Then
            Dim oOrders As ImmutableDictionary(Of ULong, MBOOrder) = moOrders.Remove(poOrder.OrderID)
            Return New MBOPriceLevel(Me.Price, oOrders)
        Else
            Return Me
        End If
    End Function

    Public Overrides Function ToString() As String
        Return $"{NumOfOrders}/{Volume}@{Price}"
    End Function


End Class
