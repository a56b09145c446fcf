''' <summary>
''' Represents a price level as a market, an optional price, a volume, an order count and an
''' implied-price type. It converts the price to cash or display text through the shared Price
''' routines. A level counts as empty when it lacks either a market or a price.
''' </summary>
Friend Class PriceVolume

    ''' <summary>
    ''' Shared level with no market and no price, so its IsEmpty is True.
    ''' </summary>
    Public Shared Empty As New PriceVolume(Nothing, Nothing, 0, 0, ImpliedPriceType.NotImplied)

    Public Readonly Market As Market
    Public Readonly Price As Nullable(Of Price)
    Public Readonly Volume As Integer
    Public Readonly NumOfOrders As Integer
    Public ImpliedPriceType As ImpliedPriceType = ImpliedPriceType.NotImplied

    ' returns if this price volume object is valid
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return Me.Market Is Nothing OrElse Me.Price Is Nothing
        End Get
    End Property

    Public Function Cash() As Nullable(Of Decimal)
        If Me.Price.HasValue Then
            Return DALLEDEX.Price.ToCash(Me.Market, Me.Price)
        Else
            Return New Nullable(Of Decimal)
        End If
    End Function

    ''' <summary>
    ''' Overload for callers that need a plain Decimal: the supplied value stands in when there is
    ''' no price, so Cash(0) gives 0.
    ''' </summary>
    Public Function Cash(ByVal pdecNullValue As Decimal) As Decimal
        If Price.HasValue Then
            Return DALLEDEX.Price.ToCash(Market, Price)
        Else
            Return pdecNullValue
        End If
    End Function

    Public Function Display() As String
        Return DALLEDEX.Price.ToDisplay(Me.Market, Me.Price)
    End Function

#Region " Constructors "

    Public Sub New()
        Me.Market = Nothing
        Me.Price = Nothing
        Volume = 0
        NumOfOrders = 0
        ImpliedPriceType = ImpliedPriceType.NotImplied
    End Sub

    Public Sub New(ByVal poMarket As Market, ByVal poPrice As Nullable(Of Price), ByVal piVolume As Integer, ByVal piNumOfOrders As Integer, ByVal peImpliedPriceType As ImpliedPriceType)
        Me.Market = poMarket
        Volume = piVolume
        Me.Price = poPrice
        NumOfOrders = piNumOfOrders
        ImpliedPriceType = peImpliedPriceType
    End Sub

#End Region

#Region " Equals "

    ''' <summary>
    ''' Market is compared by reference and Price by Nullable equality. ImpliedPriceType is not
    ''' compared, so two levels that differ only in that are equal.
    ''' </summary>
    Public Function Equals(ByVal poPriceVolume As PriceVolume) As Boolean
        Return Me.Market Is poPriceVolume.Market AndAlso _
               Me.Price.Equals(poPriceVolume.Price) AndAlso _
               Volume = poPriceVolume.Volume AndAlso NumOfOrders = poPriceVolume.NumOfOrders
    End Function

#End Region

#Region " ToString "

    Public Overrides Function ToString() As String
        If IsEmpty Then
            Return "<Empty>"
        Else
            ' Volume, price and order count; for example, 5 lots in 2 orders reads "5@<price
            ' text>, 2".
            Return String.Format("{0}@{1}, {2}", Me.Volume, Me.Price.ToString, NumOfOrders, ImpliedPriceType.ToString)
        End If
    End Function

#End Region

End Class
