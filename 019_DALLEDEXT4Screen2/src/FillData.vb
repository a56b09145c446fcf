Imports DALLEDEX.APIPlus

''' <summary>
''' Holds a fill price and its displayed value.
''' </summary>
Public Class FillPrice
    Implements IComparable

    ''' <summary>
    ''' The actual price.
    ''' </summary>
    Public ReadOnly Property Price As Price
    ''' <summary>
    ''' The display value of the price.
    ''' </summary>
    Public ReadOnly Property DisplayPrice As String

    ''' <summary>
    ''' Constructs a fill price.
    ''' </summary>
    ''' <param name="price">The actual price.</param>
    ''' <param name="display">The display value of the price.</param>
    Public Sub New(price As Price, display As String)
        _Price = price
        _DisplayPrice = display
    End Sub

    ''' <summary>
    ''' Returns <see cref="DisplayPrice"/>.
    ''' </summary>
    ''' <returns>Returns <see cref="DisplayPrice"/>.</returns>
    Public Overrides Function ToString() As String
        Return DisplayPrice
    End Function

    ''' <summary>
    ''' Compares based on <see cref="Price"/>.
    ''' </summary>
    ''' <returns>The relative order of two fill prices.</returns>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Anything that is not a FillPrice, including Nothing, returns -1, so this instance
        ' sorts first.
        Dim fp As FillPrice = TryCast(obj, FillPrice)
        If fp Is Nothing Then Return -1
        Return Price.CompareTo(fp.Price)
    End Function

End Class

''' <summary>
''' Holds a fill group (by unique id and last fill time).
''' </summary>
Public Class FillGroup
    Implements IComparable, IComparable(Of FillGroup)

    ''' <summary>
    ''' Gets the unique id.
    ''' </summary>
    Public UniqueID As String
    ''' <summary>
    ''' Gets the last fill time.
    ''' </summary>
    Public LastFillTime As DateTime

    ''' <summary>
    ''' Constructs a fill group.
    ''' </summary>
    ''' <param name="uniqueid">The unique id.</param>
    ''' <param name="lastfilltime">The last fill time.</param>
    Public Sub New(uniqueid As String, lastfilltime As DateTime)
        ' Fields are public and writable; changing either after the group is placed in a
        ' sorted collection leaves that collection out of order.
        Me.UniqueID = uniqueid
        Me.LastFillTime = lastfilltime
    End Sub

    ''' <summary>
    ''' Compares based on <see cref="LastFillTime"/> and then <see cref="UniqueID"/>.
    ''' </summary>
    ''' <param name="other">The other <see cref="FillGroup"/> to compare to.</param>
    ''' <returns>The relative order of two groups.</returns>
    Public Function CompareTo(other As FillGroup) As Integer Implements IComparable(Of FillGroup).CompareTo
        ' Oldest last fill comes first. Equal times fall back to UniqueID, compared by
        ' String.CompareTo under the current culture; for example, two groups filled at the
        ' same moment with IDs "A" and "B" sort A then B.
        Dim Result As Integer = LastFillTime.CompareTo(other.LastFillTime)
        If Result = 0 Then Result = UniqueID.CompareTo(other.UniqueID)
        Return Result
    End Function

    ''' <summary>
    ''' Any other object, including Nothing, compares as equal.
    ''' </summary>
    Public Function CompareTo1(obj As Object) As Integer Implements IComparable.CompareTo
        Dim fg As FillGroup = TryCast(obj, FillGroup)
        If fg IsNot Nothing Then
            Return Me.CompareTo(fg)
        Else
            Return 0
        End If
    End Function
End Class

''' <summary>
''' Holds a fill volume with a price.
''' </summary>
Public Class FillVolume
    Implements IComparable(Of FillVolume), IComparable

    ''' <summary>
    ''' Gets the fill volume value.
    ''' </summary>
    Public Value As String
    ''' <summary>
    ''' Gets the fill price.
    ''' </summary>
    Public Price As Price

    ''' <summary>
    ''' Constructs a <see cref="FillVolume"/> object.
    ''' </summary>
    ''' <param name="price">The fill price.</param>
    ''' <param name="value">The string value to display.</param>
    Public Sub New(price As Price, value As String)
        Me.Price = price
        Me.Value = value
    End Sub

    ''' <summary>
    ''' Compares this object to another based on <see cref="Price"/>.
    ''' </summary>
    ''' <param name="other">The other object to compare to.</param>
    ''' <returns>The relative order of two price levels.</returns>
    Public Function CompareTo(other As FillVolume) As Integer Implements IComparable(Of FillVolume).CompareTo
        ' Only Price is compared, so two volumes at the same price compare equal whatever
        ' their Value.
        Return Me.Price.CompareTo(other.Price)
    End Function

    ''' <summary>
    ''' Objects that are not a FillVolume compare as equal.
    ''' </summary>
    Public Function CompareTo1(obj As Object) As Integer Implements IComparable.CompareTo
        Dim fv As FillVolume = TryCast(obj, FillVolume)
        If fv IsNot Nothing Then
            Return Me.CompareTo(fv)
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Overrides <see cref="Object"/>ToString() to return this <see cref="FillVolume"/>'s value.
    ''' </summary>
    ''' <returns>The value of this <see cref="FillVolume"/>.</returns>
    Public Overrides Function ToString() As String
        Return Value
    End Function
End Class

''' <summary>
''' User object for the row object in FillBook
''' </summary>
Public Class OrderFillsByPrice
    Implements IComparable

    ''' <summary>
    ''' Gets the Order.
    ''' </summary>
    Public ReadOnly Order As Order
    Private moTradeAggregate As TradeAggregate

    ''' <summary>
    ''' Gets the Trade Aggregate for this Order - Price combination
    ''' </summary>
    Public ReadOnly Property TradeAggregate As TradeAggregate
        Get
            Return moTradeAggregate
        End Get
    End Property

    ''' <summary>
    ''' order must not be Nothing, since its Account seeds the aggregate. Each instance owns a
    ''' new aggregate that Aggregate merges into.
    ''' </summary>
    Public Sub New(order As Order, market As Market, price As Price, buysell As BuySell, piAveragePricePrecision As Integer)
        Me.Order = order
        Me.moTradeAggregate = New TradeAggregate(order.Account, market, price, buysell, piAveragePricePrecision)
    End Sub

    ''' <summary>
    ''' Merges another aggregate into this one; Nothing is ignored.
    ''' </summary>
    Public Sub Aggregate(aggregate As TradeAggregate)
        If aggregate IsNot Nothing Then
            moTradeAggregate.TryAdd(aggregate)
        End If
    End Sub

    ''' <summary>
    ''' Sorts by ID
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Orders by aggregate first and by order UniqueID only on a tie. A non-matching object
        ' returns -1; if this Order is Nothing the result is 0.
        Dim Result As Integer = 0
        Dim oOrderFills As OrderFillsByPrice = TryCast(obj, OrderFillsByPrice)
        If oOrderFills Is Nothing Then
            Result = -1
        Else
            If Me.Order IsNot Nothing Then
                Result = TradeAggregate.CompareTo(oOrderFills.TradeAggregate)
                If Result = 0 Then
                    Result = Order.UniqueID.CompareTo(oOrderFills.Order.UniqueID)
                End If
            End If
        End If
        Return Result
    End Function

End Class

Public Class PositionFillsByPrice
    Implements IComparable

    Public ReadOnly Account As Account
    Private moTradeAggregate As TradeAggregate

    ''' <summary>
    ''' Gets the Trade Aggregate for this Account - Price combination
    ''' </summary>
    Public ReadOnly Property TradeAggregate As TradeAggregate
        Get
            Return moTradeAggregate
        End Get
    End Property

    ''' <summary>
    ''' Each instance owns a new aggregate for this account, market, price and side, which
    ''' Aggregate merges into.
    ''' </summary>
    Public Sub New(account As Account, market As Market, price As Price, buysell As BuySell, piAveragePricePrecision As Integer)
        Me.Account = account
        moTradeAggregate = New TradeAggregate(account, market, price, buysell, piAveragePricePrecision)
    End Sub

    Public Sub Aggregate(aggregate As TradeAggregate)
        If aggregate IsNot Nothing Then
            moTradeAggregate.TryAdd(aggregate)
        End If
    End Sub

    ''' <summary>
    ''' Orders by aggregate, then by AccountID on a tie. Unlike OrderFillsByPrice, a
    ''' non-matching object returns 1, so this instance sorts after it.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        Dim Result As Integer = 0
        Dim oPositionFills As PositionFillsByPrice = TryCast(obj, PositionFillsByPrice)
        If oPositionFills Is Nothing Then
            Result = 1
        Else
            Result = TradeAggregate.CompareTo(oPositionFills.TradeAggregate)
            If Result = 0 Then
                Result = Account.AccountID.CompareTo(oPositionFills.Account.AccountID)
            End If
        End If
        Return Result
    End Function

End Class
