' Holds one leg of an option strategy built from a fixed market snapshot. The constructor works
' out call/put, strike cash and the display strings from the Market once, and subclasses fill the
' price and Greek properties in CalculateValues. The BuySell, Ratio, LegPrice and LegDelta setters
' call CalculateValues only when the stored value actually changes, so a recalculation always sees
' the new input already stored. IsLoaded always reports True and ignores writes. Subclasses set a
' public flag, exposed as HasCalculatedResults, to report whether the last calculation produced
' outputs.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.OptionsMath.Util
Imports T4Definitions

Namespace OptionStrategies
    Public MustInherit Class StrategySnapshotLegBase : Implements IStrategyLeg
        ''' <summary>
        ''' Nothing is computed here; the price and Greek properties stay at their defaults until
        ''' Init or CalculateValues runs.
        ''' </summary>
        Protected Sub New(market As Market, buysell As BuySell, ratio As Integer, futurespricescope As FuturesPriceCalculationScopeType, legprice As Price?, legdelta As String)
            If market Is Nothing Then Throw New Exception("StrategyLegBase::New Error: Market can not be nothing.")

            moMarket = market
            ' Call/put is derived from the contract type once, so CallPut never changes for the
            ' life of the leg.
            meCallPut = OptionsMath.Util.Modeling.GetCallPut(market.ContractType)
            ' StrikeCash stays Nothing when the market carries no strike price; otherwise the
            ' strike is converted to cash against the market returned by GetUnderlyingOrSelf.
            If market.StrikePrice IsNot Nothing Then mdblStrikeCash = Price.ToCash(market.GetUnderlyingOrSelf(), market.StrikePrice)
            If moMarket IsNot Nothing Then
                ' Display strings are captured once here, and the Description properties only
                ' return these stored copies.
                mstrDescriptionFull = $"{market.Display.ContractID} {market.Display.ShortDescription(False)}"
                mstrDescriptionExchange = $"{market.Display.ExchangeID}"
                mstrDescriptionContract = $"{market.Display.ContractID}"
                mstrDescriptionStrike = Price.ToStrikeDisplay(market.GetUnderlyingOrSelf(), market.StrikePrice)
                mstrDescriptionContractMonth = $"{market.Display.ContractID} {market.Display.ExpiryDate}"
            Else
                mstrDescriptionFull = "(empty)"
                mstrDescriptionExchange = "(empty)"
                mstrDescriptionContract = "(empty)"
                mstrDescriptionStrike = ""
                mstrDescriptionContractMonth = "(empty)"
            End If

            ' Leg price and delta are written to the fields rather than through their properties,
            ' so construction does not trigger CalculateValues.
            moLegPrice = legprice
            msLegDelta = legdelta

            meFuturesPriceScope = futurespricescope
            meBuySell = buysell
            miRatio = ratio
        End Sub

        Public ReadOnly Property MarketID As String Implements IStrategyLeg.MarketID
            Get
                Return moMarket.MarketID
            End Get
        End Property

        Property IsLoaded As Boolean Implements IStrategyLeg.IsLoaded
            Get
                Return True
            End Get
            Set(value As Boolean)
                ' Snapshot data is inherently "loaded" so no-op on set.
            End Set
        End Property

        Public ReadOnly Property Market As Market Implements IStrategyLeg.Market
            Get
                Return moMarket
            End Get
        End Property

        Public ReadOnly Property Expiry As Integer
            Get
                Return Market.ExpiryDate
            End Get
        End Property

        Public ReadOnly Property CallPut As OptionsMath.CallPutType
            Get
                Return meCallPut
            End Get
        End Property

        Public ReadOnly Property StrikeCash As Double?
            Get
                Return mdblStrikeCash
            End Get
        End Property

        ''' <summary>
        ''' Set by subclass calculations; the option leg stores the at-the-money underlying price in
        ''' cash here, and it is Nothing until then.
        ''' </summary>
        Public Property AtTheMoneyCash As Double?

        Public ReadOnly Property FuturesPriceScope As FuturesPriceCalculationScopeType
            Get
                Return meFuturesPriceScope
            End Get
        End Property

        ''' <summary>
        ''' Stays None until a subclass calculation records why the leg could not be priced.
        ''' </summary>
        Public Property LegDisqualifyingReason As DisqualifyingReason = DisqualifyingReason.None

        Public Property BuySell As BuySell Implements IStrategyLeg.BuySell
            Get
                Return meBuySell
            End Get
            Set(value As BuySell)
                ' Assigning the current side does nothing; only a real change re-runs
                ' CalculateValues.
                If meBuySell.Equals(value) = False Then
                    meBuySell = value
                    CalculateValues()
                End If
            End Set
        End Property

        Public Property VegaPrice As Price?

        Public Property WeightedVegaPrice As Price?

        Public Property VegaDollars As Double?

        Public Property OEV As Double?

        Public Property Gamma As Double?

        Public Property OEG As Double?

        Public Property WeightedGamma As Double?

        Public Property ThetaPrice As Price?

        Public Property OET As Double?

        Public Property CruxVol As Double?

        Public Property TIY As Double?

        Public Property Volatility As Double?

        Public ReadOnly Property DisplayTheo As String
            Get
                Return Price.ToDisplay(moMarket, TheoPrice)
            End Get
        End Property

        Private meCallPut As OptionsMath.CallPutType
        Private moMarket As Market = Nothing
        Private mdblStrikeCash As Double?
        Private meFuturesPriceScope As FuturesPriceCalculationScopeType = FuturesPriceCalculationScopeType.Day_EndOfDay

        Public Overrides Function ToString() As String
            Return Market.ToString
        End Function

        ''' <summary>
        ''' Called by the input setters after each change, so implementations own all recomputation
        ''' of the price and Greek properties.
        ''' </summary>
        Public MustOverride Sub CalculateValues()
        Public MustOverride Sub Init()

        Public MustOverride ReadOnly Property FutureOptionType As OptionsMath.FutureOptionType

        Public MustOverride ReadOnly Property IsFuture As Boolean Implements IStrategyLeg.IsFuture
        Public MustOverride ReadOnly Property IsOption As Boolean Implements IStrategyLeg.IsOption

        Public Property Ratio As Integer Implements IStrategyLeg.Ratio
            Get
                Return miRatio
            End Get
            Set(value As Integer)
                ' The value is clamped to 1..999 before the comparison, so 0 becomes 1 and 1500
                ' becomes 999; if the clamped value equals the current ratio, nothing is stored or
                ' recalculated.
                If Math.Min(999, Math.Max(1, value)) <> miRatio Then
                    miRatio = Math.Min(999, Math.Max(1, value))
                    CalculateValues()
                End If
            End Set
        End Property

        Private meBuySell As BuySell = BuySell.BOT
        Private miRatio As Integer = 1
        Private moLegPrice As Price? = Nothing
        Private msLegDelta As String = ""

        Public Property LegPrice As Price? Implements IStrategyLeg.LegPrice
            Get
                Return moLegPrice
            End Get
            Set(value As Price?)
                ' Nullable.Equals treats two Nothing values as equal and otherwise compares the
                ' wrapped prices, so only a real change triggers recalculation.
                If Not Nullable.Equals(value, moLegPrice) Then
                    moLegPrice = value
                    CalculateValues()
                End If
            End Set
        End Property

        Property LegDelta As String Implements IStrategyLeg.LegDelta
            Get
                Return msLegDelta
            End Get
            Set(value As String)
                ' VB string comparison treats Nothing and "" as equal, so assigning Nothing to an
                ' empty delta neither stores it nor recalculates.
                If value <> msLegDelta Then
                    msLegDelta = value
                    CalculateValues()
                End If
            End Set
        End Property

        ''' <summary>
        ''' These stay Nothing until a subclass calculation assigns them.
        ''' </summary>
        Public Property TheoPrice As Price? = Nothing
        Public Property PremiumPrice As Price? = Nothing Implements IStrategyLeg.PremiumPrice
        Public Property Delta As Double?
        Public Property WeightedDelta As Double?

        Dim mstrDescriptionFull As String = "(empty)"
        Dim mstrDescriptionExchange As String = "(empty)"
        Dim mstrDescriptionContract As String = "(empty)"
        Dim mstrDescriptionStrike As String = ""
        Dim mstrDescriptionContractMonth As String = "(empty)"

        Public Overridable ReadOnly Property DescriptionFull As String
            Get
                Return mstrDescriptionFull
            End Get
        End Property

        Public ReadOnly Property DescriptionExchange As String
            Get
                Return mstrDescriptionExchange
            End Get
        End Property

        Public ReadOnly Property DescriptionContract As String
            Get
                Return mstrDescriptionContract
            End Get
        End Property

        Public ReadOnly Property DescriptionStrike As String
            Get
                Return mstrDescriptionStrike
            End Get
        End Property

        Public ReadOnly Property DescriptionContractMonth As String
            Get
                Return mstrDescriptionContractMonth
            End Get
        End Property

        ''' <summary>
        ''' A public field, so subclasses can clear it at the start of a calculation and set it
        ''' after the outputs are computed; the read-only property below returns the same value.
        ''' </summary>
        Public mblnHasCalculatedResults As Boolean = False
        Public ReadOnly Property HasCalculatedResults As Boolean
            Get
                Return mblnHasCalculatedResults
            End Get
        End Property
    End Class

End Namespace
