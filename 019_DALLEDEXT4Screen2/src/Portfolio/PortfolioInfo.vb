Imports DALLEDEX.APIPlus

Namespace Portfolio

    ''' <summary>Which trades a report or position takes: by the trade date they belong to.</summary>
    Friend Enum InventoryType
        Undefined = 0
        All = 1
        CurrentTradeDate = 2
        PreviousTradeDate = 3
        TradeEntered = 4
        ''' <summary>The inventory carried in from the previous trade date.</summary>
        PreviousDay = PreviousTradeDate
    End Enum

    ''' <summary>Which part of a position NetPositionInfo.GetTheoreticalPL values.</summary>
    Friend Enum TheoreticalProfitLossType
        Undefined = 0
        PreviousDay = 1
        CurrentDay = 2
        Total = 3
    End Enum

    ''' <summary>
    ''' The price conversion of a market kept apart from the market (tick, decimals, point value,
    ''' price code), so reports convert prices and cash without holding the market.
    ''' </summary>
    Friend Class PriceConversionDefinition
        Implements Price.IMarketConversion

        Private ReadOnly mMinPriceIncrement As Price
        Private ReadOnly miDecimals As Integer
        Private ReadOnly mdecPointValue As Decimal
        Private ReadOnly msPriceCode As String

        Public Sub New(ByVal minpriceincrement As Price, ByVal decimals As Integer, ByVal pointvalue As Decimal, ByVal pricecode As String)
            mMinPriceIncrement = minpriceincrement
            miDecimals = decimals
            mdecPointValue = pointvalue
            msPriceCode = pricecode
        End Sub

        Public ReadOnly Property MinPriceIncrement As Price Implements Price.IMarketConversion.MinPriceIncrement
            Get
                Return mMinPriceIncrement
            End Get
        End Property

        Public ReadOnly Property Decimals As Integer Implements Price.IMarketConversion.Decimals
            Get
                Return miDecimals
            End Get
        End Property

        Public ReadOnly Property PointValue As Decimal Implements Price.IMarketConversion.PointValue
            Get
                Return mdecPointValue
            End Get
        End Property

        Public ReadOnly Property PriceCode As String Implements Price.IMarketConversion.PriceCode
            Get
                Return msPriceCode
            End Get
        End Property

        Public ReadOnly Property ClearingDecimals As Integer Implements Price.IMarketConversion.ClearingDecimals
            Get
                Return miDecimals
            End Get
        End Property

        Public ReadOnly Property RealDecimals As Integer Implements Price.IMarketConversion.RealDecimals
            Get
                Return miDecimals
            End Get
        End Property

        Public ReadOnly Property MarketID As String Implements Price.IMarketConversion.MarketID
            Get
                Return ""
            End Get
        End Property

        Public ReadOnly Property VPT As VPT Implements Price.IMarketConversion.VPT
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property MinCabPrice As Price? Implements Price.IMarketConversion.MinCabPrice
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property YieldBasis As Integer Implements Price.IMarketConversion.YieldBasis
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property YieldParValue As Double Implements Price.IMarketConversion.YieldParValue
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property YieldPaymentsPerYear As Double Implements Price.IMarketConversion.YieldPaymentsPerYear
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property YieldRate As Double Implements Price.IMarketConversion.YieldRate
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property YieldRedemption As Double Implements Price.IMarketConversion.YieldRedemption
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property YieldValueDenominator As Integer Implements Price.IMarketConversion.YieldValueDenominator
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property YieldYears As Integer Implements Price.IMarketConversion.YieldYears
            Get
                Return 0
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return String.Format("MinPriceIncrement:{0} Decimals:{1} PointValue:{2} PriceCode:{3}", mMinPriceIncrement, miDecimals, mdecPointValue, msPriceCode)
        End Function
    End Class

    ''' <summary>
    ''' The underlying market of a group of option positions: its contract, price conversion,
    ''' maintenance margin and the spot cash the margin scenarios start from. An empty one stands
    ''' for positions without an underlying.
    ''' </summary>
    Friend Class UndMarketInfo
        Public ReadOnly uMarketID As String = ""
        Public ReadOnly uMarket As Market
        Public ReadOnly uContract As Contract
        Public ReadOnly uConvDef As PriceConversionDefinition
        Public ReadOnly uMaintMargin As Double?
        Public ReadOnly uSOMCash As Double?
        Public ReadOnly IsEmpty As Boolean = True

        Public Sub New(ByVal undmarket As Market, ByVal maintmargin As Double?, ByVal somcash As Double?)
            If undmarket IsNot Nothing Then
                uMarket = undmarket
                uMarketID = undmarket.MarketID
                uContract = undmarket.Contract
                uConvDef = New PriceConversionDefinition(undmarket.MinPriceIncrement, undmarket.Decimals, undmarket.PointValue, undmarket.PriceCode)
                uMaintMargin = maintmargin
                uSOMCash = somcash
                IsEmpty = False
            End If
        End Sub

        Public Shared Function CreateDefaultInfo() As UndMarketInfo
            Return New UndMarketInfo(Nothing, Nothing, Nothing)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("UnderlyingMarketID:{0} MaintMargin:{1} SOMCash:{2} {3}", uMarketID, uMaintMargin, uSOMCash, uConvDef)
        End Function
    End Class

    ''' <summary>
    ''' One fill as the analyzer counts it: BuySell is +1 or -1 so Volume * BuySell is the signed
    ''' quantity, and TradeCash the trade price in cash.
    ''' </summary>
    Friend Class TradeInfo
        Public ReadOnly UniqueID As String
        Public ReadOnly TradeID As String
        Public ReadOnly AccountID As String
        Public ReadOnly MarketID As String
        Public ReadOnly BuySell As Integer
        Public ReadOnly Volume As Integer
        Public ReadOnly TradeCash As Double
        Public ReadOnly Inventory As InventoryType
        Public ReadOnly TradeDate As DateTime
        Public ReadOnly TradeTime As DateTime
        Public ReadOnly SequenceOrder As Integer

        Public Sub New(ByVal tradeid As String, ByVal accountid As String, ByVal marketid As String, ByVal buysell As Integer, ByVal volume As Integer, ByVal tradecash As Double, ByVal inventory As InventoryType, ByVal tradedate As DateTime, ByVal tradetime As DateTime, ByVal sequenceorder As Integer)
            Me.TradeID = tradeid
            Me.UniqueID = accountid & "|" & marketid & "|" & tradeid
            Me.AccountID = accountid
            Me.MarketID = marketid
            Me.BuySell = buysell
            Me.Volume = volume
            Me.TradeCash = tradecash
            Me.Inventory = inventory
            Me.TradeDate = tradedate
            Me.TradeTime = tradetime
            Me.SequenceOrder = sequenceorder
        End Sub
    End Class
End Namespace
