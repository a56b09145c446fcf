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
    ''' The underlying market of a group of option positions (a future is its own underlying): its
    ''' contract, price conversion, the maintenance margin move and short option minimum the margin
    ''' scenarios use, and the maintenance-to-initial ratio. An empty one stands for positions
    ''' without an underlying.
    ''' </summary>
    Friend Class UndMarketInfo
        Public ReadOnly uMarketID As String = ""
        Public ReadOnly uMarket As Market
        Public ReadOnly uContract As Contract
        Public ReadOnly uExchangeID As String = ""
        Public ReadOnly uContractID As String = ""
        Public ReadOnly uContractDescription As String = ""
        Public ReadOnly uDescription As String = ""
        Public ReadOnly uExpiry As Integer
        Public ReadOnly uStrategyType As StrategyType
        Public ReadOnly uConvDef As PriceConversionDefinition
        ''' <summary>Maintenance margin of one contract as a cash move of the underlying.</summary>
        Public ReadOnly uMaintMargin As Double?
        ''' <summary>Short option minimum of one contract in cash.</summary>
        Public ReadOnly uSOMCash As Double?
        ''' <summary>Charge per inter-month spread; the contract definition carries none, so 0.</summary>
        Public ReadOnly uSpreadCharge As Double = 0
        Public ReadOnly IsEmpty As Boolean = True

        Public Sub New(ByVal undmarket As Market)
            If undmarket IsNot Nothing Then
                uMarket = undmarket
                uMarketID = undmarket.MarketID
                uContract = undmarket.Contract
                uExchangeID = undmarket.Contract.ExchangeID
                uContractID = undmarket.Contract.ContractID
                uContractDescription = undmarket.Contract.Display.Description(True)
                uDescription = undmarket.Display.Description(True)
                uExpiry = undmarket.ExpiryDate
                uStrategyType = undmarket.StrategyType
                uConvDef = New PriceConversionDefinition(undmarket.MinPriceIncrement, undmarket.Decimals, undmarket.PointValue, undmarket.PriceCode)
                ' Percentages are fractions of the underlying's at-the-money cash.
                Dim atm As Double? = GetAtTheMoneyCash(undmarket)
                uMaintMargin = GetMarginCash(undmarket.Contract.MarginMaintenanceSpec, atm)
                uSOMCash = GetMarginCash(undmarket.Contract.MarginSOM, atm)
                IsEmpty = False
            End If
        End Sub

        Private Shared Function GetMarginCash(ByVal margin As PercentOrNumber, ByVal atmcash As Double?) As Double?
            If Not margin.HasValue Then Return Nothing
            If margin.IsPercentage Then
                If Not atmcash.HasValue Then Return Nothing
                Return CDbl(margin.Value) * atmcash.Value
            End If
            Return CDbl(margin.Value)
        End Function

        ''' <summary>
        ''' Initial margin over maintenance margin (1.1 for 1100 over 1000): the hedge margins for XL
        ''' accounts, the speculative ones otherwise; 1 when the contract does not give both.
        ''' </summary>
        Public Function GetMaintToInitialPerc(ByVal margintype As AccountMarginType) As Double
            If IsEmpty Then Return 1.0
            Dim ratio As Double? = If(margintype = AccountMarginType.XL, uContract.MarginMaintenanceToInitialPercentageHedge, uContract.MarginMaintenanceToInitialPercentageSpec)
            Return ratio.GetValueOrDefault(1.0)
        End Function

        Public Shared Function CreateDefaultInfo() As UndMarketInfo
            Return New UndMarketInfo(Nothing)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("UnderlyingMarketID:{0} MaintMargin:{1} SOMCash:{2} {3}", uMarketID, uMaintMargin, uSOMCash, uConvDef)
        End Function

        ''' <summary>Infos of one underlying market compare equal, so reports group by them.</summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As UndMarketInfo = TryCast(obj, UndMarketInfo)
            Return other IsNot Nothing AndAlso String.Equals(uMarketID, other.uMarketID)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return If(uMarketID, "").GetHashCode()
        End Function
    End Class

    ''' <summary>
    ''' One fill as the analyzer counts it: BuySell is Buy (+1) or Sell (-1) so Volume * BuySell is the signed
    ''' quantity, and TradeCash the trade price in cash.
    ''' </summary>
    Friend Class TradeInfo
        Public ReadOnly UniqueID As String
        Public ReadOnly TradeID As String
        Public ReadOnly AccountID As String
        Public ReadOnly MarketID As String
        Public ReadOnly BuySell As BuySell
        Public ReadOnly Volume As Integer
        Public ReadOnly TradeCash As Decimal
        Public ReadOnly Inventory As InventoryType
        Public ReadOnly TradeDate As DateTime
        Public ReadOnly TradeTime As DateTime
        Public ReadOnly SequenceOrder As Integer

        Public Sub New(ByVal tradeid As String, ByVal accountid As String, ByVal marketid As String, ByVal buysell As BuySell, ByVal volume As Integer, ByVal tradecash As Decimal, ByVal inventory As InventoryType, ByVal tradedate As DateTime, ByVal tradetime As DateTime, ByVal sequenceorder As Integer)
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
