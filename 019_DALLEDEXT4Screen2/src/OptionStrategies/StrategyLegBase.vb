' Holds the state shared by every leg of an option strategy: the market it trades, its side,
' ratio, price and delta inputs, the Greek and theo values, and display strings. The constructor
' rejects a null market, derives the call/put type and the cash strike, and builds the
' descriptions once. Subclasses supply Init, CalculateValues and the future/option flags. Setting
' BuySell, Ratio, LegPrice or LegDelta to a different value calls CalculateValues at once, so
' derived values follow those inputs. A separate event-args class carries the inputs of one leg
' calculation.
Imports DALLEDEX.OptionsMath

Namespace OptionStrategies

	Public MustInherit Class StrategyLegBase
		Implements IDisposable, IStrategyLeg


#Region "Member Variables"

		Private moMarket As APIPlus.Market = Nothing
		Private meCallPut As CallPutType
		''' <summary>
		''' Stays Nothing when the market has no strike price.
		''' </summary>
		Private mdblStrikeCash As Double?
		''' <summary>
		''' The constructor always overwrites this default with its futurespricescope argument.
		''' </summary>
		Private meFuturesPriceScope As FuturesPriceCalculationScopeType = FuturesPriceCalculationScopeType.BasedOnSideOfStrategy
		Public Property LegDisqualifyingReason As modOptions.DisqualifyingReason = modOptions.DisqualifyingReason.None

		''' <summary>
		''' Undefined only until the constructor stores the caller's side.
		''' </summary>
		Private meBuySell As BuySell = BuySell.Undefined  '' BuyOrSell
		Private miRatio As Integer = 1
		''' <summary>
		''' Nullable so a leg can exist without a price; the LegPrice setter handles the Nothing
		''' cases explicitly.
		''' </summary>
		Private moLegPrice As Price? = Nothing
		Private msLegDelta As String = ""
		''' <summary>
		''' Public and writable, while HasCalculatedResults exposes it read-only; nothing in this
		''' class sets it to True.
		''' </summary>
		Public mblnHasCalculatedResults As Boolean = False

		''' <summary>
		''' Placeholder texts; the constructor replaces each one from the market's Display data.
		''' </summary>
		Private mstrDescriptionFull As String = "(empty)"
		Private mstrDescriptionExchange As String = "(empty)"
		Private mstrDescriptionContract As String = "(empty)"
		Private mstrDescriptionStrike As String = ""
		Private mstrDescriptionContractMonth As String = "(empty)"

#End Region
		Public Property IsLoaded As Boolean = False Implements IStrategyLeg.IsLoaded
#Region "Events"

		Public Event Loaded(ByVal sender As Object, ByVal e As EventArgs)
		''' <summary>
		''' Public raiser, because a Visual Basic derived class cannot use RaiseEvent on an event
		''' declared in its base class.
		''' </summary>
		Public Sub RaiseLoaded(ByVal sender As Object, ByVal e As EventArgs)
			RaiseEvent Loaded(sender, e)
		End Sub

		Public Event CalculationComplete(ByVal sender As Object, ByVal e As EventArgs)
		Public Sub RaiseCalculationComplete(ByVal sender As Object, ByVal e As EventArgs)
			RaiseEvent CalculationComplete(sender, e)
		End Sub

#End Region

		''' <summary>
		''' Throws on a null market. The ratio is stored as given, without the 1 to 999 clamp the
		''' Ratio setter applies, and CalculateValues is not run here.
		''' </summary>
		Protected Sub New(ByVal market As APIPlus.Market, ByVal buysell As BuySell, ByVal ratio As Integer, ByVal futurespricescope As FuturesPriceCalculationScopeType, ByVal legprice As Price?, ByVal legdelta As String)
			If market Is Nothing Then
				Throw New Exception("StrategyLegBase::New Error: Market can not be nothing.")
			Else
				Me.moMarket = market
			End If
			' The option type comes from the market's contract type.
			Me.meCallPut = OptionsMath.Util.Modeling.GetCallPut(market.ContractType)

			If market.StrikePrice.HasValue Then
				' The strike is converted to cash using the underlying market's pricing, or the
				' market's own when it has no underlying.
				Me.mdblStrikeCash = CDbl(Price.ToCash(market.GetUnderlyingOrSelf(), market.StrikePrice))
			End If

			' Descriptions are computed once, so later changes to the market's display data are
			' not reflected in them.
			If moMarket IsNot Nothing Then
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

			' Backing fields are assigned directly, so the setters' CalculateValues calls do not
			' run during construction.
			Me.moLegPrice = legprice
			Me.msLegDelta = legdelta

			Me.meFuturesPriceScope = futurespricescope
			Me.meBuySell = buysell
			Me.miRatio = ratio
		End Sub

#Region "Properties"


		Public ReadOnly Property MarketID() As String Implements IStrategyLeg.MarketID
			Get
				Return moMarket.MarketID
			End Get
		End Property

		Public ReadOnly Property Market As APIPlus.Market Implements IStrategyLeg.Market
			Get
				Return moMarket
			End Get
		End Property

		Public ReadOnly Property Expiry As Integer
			Get
				Return Market.ExpiryDate
			End Get
		End Property

		Public ReadOnly Property CallPut As CallPutType
			Get
				Return meCallPut
			End Get
		End Property

		Public ReadOnly Property StrikeCash() As Double?
			Get
				Return mdblStrikeCash
			End Get
		End Property


		Public Property AtTheMoneyCash() As Double?

		Public ReadOnly Property FuturesPriceScope() As FuturesPriceCalculationScopeType
			Get
				Return meFuturesPriceScope
			End Get
		End Property

		Public Property BuySell() As BuySell Implements IStrategyLeg.BuySell
			Get
				Return meBuySell
			End Get
			Set(ByVal Value As BuySell)
				' Recalculates only on a real change, so setting the same side again costs
				' nothing.
				If (meBuySell.Equals(Value) = False) Then
					meBuySell = Value
					CalculateValues()
				End If
			End Set
		End Property

		Public Property VegaPrice() As Price?

		Public Property WeightedVegaPrice() As Price?

		Public Property VegaDollars() As Double?

		Public Property OEV() As Double?

		Public Property Gamma() As Double?

		Public Property OEG() As Double?

		Public Property WeightedGamma() As Double?

		Public Property ThetaPrice() As Price?

		Public Property OET() As Double?

		Public Property CruxVol() As Double?

		Public Property TIY() As Double?

		Public Property Volatility() As Double?

		Public Property DTE() As Double?

		''' <summary>
		''' TheoPrice must have a value. It is a price of this market already (the legs convert their
		''' cash theo), shown in the market's format.
		''' </summary>
		Public ReadOnly Property DisplayTheo As String
			Get
				' Reading this while TheoPrice is Nothing throws, because Value is taken from an
				' empty nullable.
				Return Price.ToDisplay(moMarket, Me.TheoPrice.Value)
			End Get
		End Property

		Public Property Ratio() As Integer Implements IStrategyLeg.Ratio
			Get
				Return miRatio
			End Get
			Set(ByVal Value As Integer)
				' Clamps to the range 1 to 999: 0 becomes 1 and 1500 becomes 999; when the clamped
				' value equals the current ratio, nothing is recalculated.
				Dim newratio As Integer = Math.Min(999, Math.Max(1, Value))
				If newratio <> miRatio Then
					miRatio = Math.Min(999, Math.Max(1, Value))
					CalculateValues()
				End If
			End Set
		End Property

		Public Property LegPrice() As Price? Implements IStrategyLeg.LegPrice
			Get
				Return moLegPrice
			End Get
			Set(ByVal Value As Price?)
				' The HasValue test catches a change between Nothing and a price, because a lifted
				' <> with a Nothing operand yields Nothing, which If treats as False. When both
				' are Nothing, the HasValue values match and the comparison yields Nothing, so no
				' recalculation happens.
				If Value.HasValue <> moLegPrice.HasValue OrElse Value <> moLegPrice Then
					moLegPrice = Value
					CalculateValues()
				End If
			End Set
		End Property

		Public Property LegDelta() As String Implements IStrategyLeg.LegDelta
			Get
				Return msLegDelta
			End Get
			Set(ByVal Value As String)
				' Visual Basic string <> treats Nothing and "" as equal, so switching between them
				' triggers no recalculation.
				If Value <> msLegDelta Then
					msLegDelta = Value
					CalculateValues()
				End If
			End Set
		End Property

		Public Property TheoPrice() As Price? = Nothing

		Public Property PremiumPrice() As Price? = Nothing Implements IStrategyLeg.PremiumPrice

		Public Property Delta() As Double?

		Public Property WeightedDelta() As Double?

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

		Public ReadOnly Property HasCalculatedResults As Boolean
			Get
				Return mblnHasCalculatedResults
			End Get
		End Property

#End Region


#Region "Methods"

		''' <summary>
		''' Called with the sheet's calculation timer; each subclass decides what it sets up.
		''' </summary>
		Public MustOverride Sub Init(timer As OptionSheet.CalculationTimer)
		Public MustOverride Sub CalculateValues()
		''' <summary>
		''' ByRef lets an override replace the caller's reference, not only change the object.
		''' </summary>
		Public MustOverride Sub CopyForSortingToCMEStandards(ByRef strategyleg As StrategyLegBase)


		Public MustOverride ReadOnly Property FutureOptionType As FutureOptionType
		Public MustOverride ReadOnly Property IsFuture As Boolean Implements IStrategyLeg.IsFuture
		Public MustOverride ReadOnly Property IsOption As Boolean Implements IStrategyLeg.IsOption
#End Region

#Region "IDisposable Support"

		Public disposedValue As Boolean ' To detect redundant calls
		''' <summary>
		''' Releases nothing itself; subclasses override it to free their own resources, and the
		''' flag marks the object as disposed.
		''' </summary>
		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			If Not Me.disposedValue Then
				If disposing Then

				End If

			End If
			Me.disposedValue = True
		End Sub


		Public Sub Dispose() Implements IDisposable.Dispose
			Dispose(True)
			' Stops a finalizer from running after an explicit Dispose.
			GC.SuppressFinalize(Me)
		End Sub


#End Region


	End Class

	''' <summary>
	''' An immutable snapshot of one leg calculation's inputs. Every value except CallPut is
	''' nullable, so a consumer must check HasValue before using volatility, strike, at-the-money
	''' price or time in years.
	''' </summary>
	Friend Class StrategyLegCalculationEventArgs
		Inherits EventArgs

#Region "Member Variables"

		Private menCallPut As CallPutType
		Private mdblVolatility As Double?
		Private mdblStrikePrice As Double?
		Private mdblATMPrice As Double?
		Private mdblTimeInYears As Double?
#End Region

		Public Sub New(ByVal penCallPut As CallPutType, ByVal pdblVolatility As Double?, ByVal pdblStrikePrice As Double?, ByVal pdblATMPrice As Double?, ByVal pdblTimeInYears As Double?)
			Me.menCallPut = penCallPut
			Me.mdblVolatility = pdblVolatility
			Me.mdblStrikePrice = pdblStrikePrice
			Me.mdblATMPrice = pdblATMPrice
			Me.mdblTimeInYears = pdblTimeInYears
		End Sub

#Region "Properties"

		Public ReadOnly Property CallPut() As CallPutType
			Get
				Return menCallPut
			End Get
		End Property

		Public ReadOnly Property Volatility() As Double?
			Get
				Return mdblVolatility
			End Get
		End Property

		Public ReadOnly Property StrikePrice() As Double?
			Get
				Return mdblStrikePrice
			End Get
		End Property

		Public ReadOnly Property ATMPrice() As Double?
			Get
				Return mdblATMPrice
			End Get
		End Property

		Public ReadOnly Property TimeInYears() As Double?
			Get
				Return mdblTimeInYears
			End Get
		End Property

#End Region


	End Class

End Namespace
