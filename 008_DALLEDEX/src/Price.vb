Imports System.Globalization

''' <summary>
''' A market price in points (the exchange's decimal quote). The market's conversion values turn it
''' into display text (Decimals, PriceCode), ticks (MinPriceIncrement or the VPT) and cash
''' (PointValue: one point is worth PointValue, one tick MinPriceIncrement * PointValue).
''' </summary>
<Serializable>
Public Structure Price
    Implements IComparable, IComparable(Of Price), IEquatable(Of Price)

    ''' <summary>
    ''' What a price needs to know about its market to convert itself.
    ''' </summary>
    Public Interface IMarketConversion
        ReadOnly Property ClearingDecimals As Integer
        ReadOnly Property Decimals As Integer
        ReadOnly Property MarketID As String
        ''' <summary>
        ''' When VPT is not Nothing, every tick method of Price uses it instead of this fixed
        ''' increment.
        ''' </summary>
        ReadOnly Property MinPriceIncrement As Price
        ReadOnly Property PointValue As Decimal
        ReadOnly Property PriceCode As String
        ReadOnly Property RealDecimals As Integer
        ReadOnly Property VPT As VPT
        ''' <summary>
        ''' IsValid accepts this price even when it is off the tick grid.
        ''' </summary>
        ReadOnly Property MinCabPrice As Price?
        ReadOnly Property YieldBasis As Integer
        ReadOnly Property YieldParValue As Double
        ReadOnly Property YieldPaymentsPerYear As Double
        ReadOnly Property YieldRate As Double
        ReadOnly Property YieldRedemption As Double
        ReadOnly Property YieldValueDenominator As Integer
        ReadOnly Property YieldYears As Integer
    End Interface

    ''' <summary>A market known only by its conversion values (the controls' price scales use one as a placeholder). A VPT spec makes its ticks variable.</summary>
    Public Class Market
        Implements IMarketConversion
        Private ReadOnly msMarketID As String
        Private ReadOnly msPriceCode As String
        Private ReadOnly moMinPriceIncrement As Price
        Private ReadOnly miDecimals As Integer
        Private ReadOnly mdPointValue As Decimal
        Private ReadOnly moVPT As VPT
        Private ReadOnly moMinCabPrice As Price?
        ''' <summary>
        ''' The point value arrives as a Double and is stored as a Decimal. The VPT is built only
        ''' for a non-empty spec; otherwise it stays Nothing and the fixed increment sets the ticks.
        ''' </summary>
        Public Sub New(marketID As String, priceCode As String, minPriceIncrement As Price, decimals As Integer, pointValue As Double, Optional vptSpec As String = "", Optional minCabPrice As Price? = Nothing)
            msMarketID = marketID : msPriceCode = priceCode : moMinPriceIncrement = minPriceIncrement
            miDecimals = decimals : mdPointValue = CDec(pointValue) : moMinCabPrice = minCabPrice
            If Not String.IsNullOrEmpty(vptSpec) Then moVPT = New VPT(vptSpec, marketID, minCabPrice, minPriceIncrement)
        End Sub
        ''' <summary>
        ''' ClearingDecimals, Decimals and RealDecimals all return miDecimals, so the three decimal
        ''' forms agree for this class.
        ''' </summary>
        Public ReadOnly Property ClearingDecimals As Integer Implements IMarketConversion.ClearingDecimals
            Get
                Return miDecimals
            End Get
        End Property
        Public ReadOnly Property Decimals As Integer Implements IMarketConversion.Decimals
            Get
                Return miDecimals
            End Get
        End Property
        Public ReadOnly Property MarketID As String Implements IMarketConversion.MarketID
            Get
                Return msMarketID
            End Get
        End Property
        Public ReadOnly Property MinPriceIncrement As Price Implements IMarketConversion.MinPriceIncrement
            Get
                Return moMinPriceIncrement
            End Get
        End Property
        Public ReadOnly Property PointValue As Decimal Implements IMarketConversion.PointValue
            Get
                Return mdPointValue
            End Get
        End Property
        Public ReadOnly Property PriceCode As String Implements IMarketConversion.PriceCode
            Get
                Return msPriceCode
            End Get
        End Property
        Public ReadOnly Property RealDecimals As Integer Implements IMarketConversion.RealDecimals
            Get
                Return miDecimals
            End Get
        End Property
        Public ReadOnly Property VPT As VPT Implements IMarketConversion.VPT
            Get
                Return moVPT
            End Get
        End Property
        Public ReadOnly Property MinCabPrice As Price? Implements IMarketConversion.MinCabPrice
            Get
                Return moMinCabPrice
            End Get
        End Property
        ''' <summary>
        ''' The yield values are never assigned here, so they stay zero. With YieldYears zero,
        ''' ToYield returns the price unchanged.
        ''' </summary>
        Public ReadOnly Property YieldBasis As Integer Implements IMarketConversion.YieldBasis
        Public ReadOnly Property YieldParValue As Double Implements IMarketConversion.YieldParValue
        Public ReadOnly Property YieldPaymentsPerYear As Double Implements IMarketConversion.YieldPaymentsPerYear
        Public ReadOnly Property YieldRate As Double Implements IMarketConversion.YieldRate
        Public ReadOnly Property YieldRedemption As Double Implements IMarketConversion.YieldRedemption
        Public ReadOnly Property YieldValueDenominator As Integer Implements IMarketConversion.YieldValueDenominator
        Public ReadOnly Property YieldYears As Integer Implements IMarketConversion.YieldYears
    End Class

    ''' <summary>
    ''' The whole value of a price. Every operator and conversion works on this one Decimal, and a
    ''' default Price is zero.
    ''' </summary>
    Private ReadOnly mValue As Decimal

    Public Shared ReadOnly Zero As New Price(0D)
    Public Shared ReadOnly MinValue As New Price(Decimal.MinValue)
    ''' <summary>
    ''' These are the Decimal extremes. Adding to MaxValue or subtracting from MinValue throws an
    ''' OverflowException.
    ''' </summary>
    Public Shared ReadOnly MaxValue As New Price(Decimal.MaxValue)

    Public Sub New(value As Decimal)
        mValue = value
    End Sub

#Region " Value "

    Public ReadOnly Property Value As Decimal
        Get
            Return mValue
        End Get
    End Property

    Public ReadOnly Property DecimalValue As Decimal
        Get
            Return mValue
        End Get
    End Property

    Public Function ToDouble() As Double
        Return CDbl(mValue)
    End Function

    Public Function ToDecimal() As Decimal
        Return mValue
    End Function

    ''' <summary>Invariant text without trailing zeros, so one price always gives one text (a key).</summary>
    Public Overrides Function ToString() As String
        ' The "#" digits drop trailing zeros: 1.50 gives "1.5" and 2.000 gives "2". Decimal
        ' equality also treats 1.5 and 1.50 as equal, so equal prices give equal text.
        Return mValue.ToString("0.############################", CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Decimal gives 1.5 and 1.50 the same hash, which keeps hashing consistent with Equals.
        Return mValue.GetHashCode()
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Nothing or a boxed value of another type is never equal to a price.
        If TypeOf obj Is Price Then Return DirectCast(obj, Price).mValue = mValue
        Return False
    End Function

    Public Overloads Function Equals(other As Price) As Boolean Implements IEquatable(Of Price).Equals
        Return other.mValue = mValue
    End Function

    Public Function CompareTo(other As Price) As Integer Implements IComparable(Of Price).CompareTo
        Return mValue.CompareTo(other.mValue)
    End Function

    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Nothing sorts before every price. A non-Price object makes DirectCast throw
        ' InvalidCastException.
        If obj Is Nothing Then Return 1
        Return mValue.CompareTo(DirectCast(obj, Price).mValue)
    End Function

#End Region

#Region " Operators "

    Public Shared Operator +(a As Price, b As Price) As Price
        Return New Price(a.mValue + b.mValue)
    End Operator

    Public Shared Operator -(a As Price, b As Price) As Price
        Return New Price(a.mValue - b.mValue)
    End Operator

    Public Shared Operator -(a As Price) As Price
        Return New Price(-a.mValue)
    End Operator

    Public Shared Operator *(a As Price, b As Decimal) As Price
        Return New Price(a.mValue * b)
    End Operator

    Public Shared Operator *(a As Decimal, b As Price) As Price
        Return New Price(a * b.mValue)
    End Operator

    Public Shared Operator *(a As Price, b As Double) As Price
        ' The Double factor is converted to Decimal first. CDec throws on NaN or infinity.
        Return New Price(a.mValue * CDec(b))
    End Operator

    Public Shared Operator /(a As Price, b As Decimal) As Price
        ' Dividing by a zero Decimal throws DivideByZeroException.
        Return New Price(a.mValue / b)
    End Operator

    ''' <summary>How many whole b fit in a (truncated towards zero), e.g. 10 \ 0.25 = 40.</summary>
    Public Shared Operator \(a As Price, b As Price) As Decimal
        ' The result is truncated, not floored: -0.9 \ 0.25 = -3, not -4. A zero b throws.
        Return Decimal.Truncate(a.mValue / b.mValue)
    End Operator

    Public Shared Operator Mod(a As Price, b As Price) As Price
        ' The remainder takes the sign of a: -1.1 Mod 0.25 = -0.1.
        Return New Price(a.mValue Mod b.mValue)
    End Operator

    Public Shared Operator =(a As Price, b As Price) As Boolean
        Return a.mValue = b.mValue
    End Operator

    Public Shared Operator <>(a As Price, b As Price) As Boolean
        Return a.mValue <> b.mValue
    End Operator

    Public Shared Operator <(a As Price, b As Price) As Boolean
        Return a.mValue < b.mValue
    End Operator

    Public Shared Operator >(a As Price, b As Price) As Boolean
        Return a.mValue > b.mValue
    End Operator

    Public Shared Operator <=(a As Price, b As Price) As Boolean
        Return a.mValue <= b.mValue
    End Operator

    Public Shared Operator >=(a As Price, b As Price) As Boolean
        Return a.mValue >= b.mValue
    End Operator

    Public Shared Widening Operator CType(p As Price) As Decimal
        Return p.mValue
    End Operator

    Public Shared Widening Operator CType(p As Price) As Decimal?
        Return p.mValue
    End Operator

    Public Shared Widening Operator CType(p As Price?) As Decimal?
        If p.HasValue Then Return p.Value.mValue
        Return Nothing
    End Operator

    ''' <summary>
    ''' A narrowing conversion, so under Option Strict a Decimal becomes a Price only through an
    ''' explicit CType.
    ''' </summary>
    Public Shared Narrowing Operator CType(d As Decimal) As Price
        Return New Price(d)
    End Operator

    Public Shared Narrowing Operator CType(d As Double) As Price
        Return New Price(CDec(d))
    End Operator

#End Region

#Region " Plain helpers "

    Public Shared Function Abs(p As Price) As Price
        Return New Price(Math.Abs(p.mValue))
    End Function

    Public Shared Function Min(a As Price, b As Price) As Price
        ' On a tie, a is returned. Max does the same.
        Return If(a.mValue <= b.mValue, a, b)
    End Function

    Public Shared Function Max(a As Price, b As Price) As Price
        Return If(a.mValue >= b.mValue, a, b)
    End Function

    ''' <summary>Halfway between two prices; Nothing when either is missing.</summary>
    Public Shared Function Midpoint(a As Price?, b As Price?) As Price?
        If Not a.HasValue OrElse Not b.HasValue Then Return Nothing
        ' The midpoint can fall off the tick grid: 99.5 and 100 give 99.75.
        Return New Price((a.Value.mValue + b.Value.mValue) / 2D)
    End Function

    Public Shared Function FromDecimalN(d As Decimal?) As Price?
        If Not d.HasValue Then Return Nothing
        Return New Price(d.Value)
    End Function

    ''' <summary>Reads a price written by ToInvariant; Nothing for empty or unreadable text.</summary>
    Public Shared Function FromInvariant(text As String) As Price?
        Dim d As Decimal
        If String.IsNullOrWhiteSpace(text) Then Return Nothing
        ' Besides plain numbers, exponent text such as "1.5E2" (150) and group separators are
        ' accepted. Reading is invariant, matching ToString.
        If Decimal.TryParse(text.Trim(), NumberStyles.Number Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, d) Then Return New Price(d)
        Return Nothing
    End Function

    Public Shared Function ToInvariant(p As Price?) As String
        If Not p.HasValue Then Return ""
        Return p.Value.ToString()
    End Function

    ''' <summary>10 ^ decimals: 2 decimals give a denominator of 100.</summary>
    Public Shared Function DecimalsToDenominator(decimals As Integer) As Integer
        ' Zero or negative decimals give 1. From 10 decimals up, 10 ^ decimals no longer fits an
        ' Integer and CInt throws.
        If decimals <= 0 Then Return 1
        Return CInt(Math.Pow(10, decimals))
    End Function

    Public Shared Function DenominatorToDecimals(denominator As Integer) As Integer
        Dim liDecimals As Integer = 0
        Dim liValue As Integer = denominator
        ' Counts the divisions by 10 while the value is at least 10: 100 gives 2 and 1000 gives 3.
        ' A non-power of ten truncates, so 32 and 64 both give 1.
        While liValue >= 10
            liValue \= 10
            liDecimals += 1
        End While
        Return liDecimals
    End Function

    ''' <summary>The tick in units of the denominator: 0.25 at 2 decimals gives 25.</summary>
    Public Shared Function MinPriceIncrementToNumerator(minPriceIncrement As Price, decimals As Integer) As Decimal
        ' 0.25 at 2 decimals: 0.25 * 100 = 25.
        Return minPriceIncrement.mValue * DecimalsToDenominator(decimals)
    End Function

#End Region

#Region " Ticks "

    ''' <summary>The price n ticks above zero (through the VPT where the market has one).</summary>
    Public Shared Function FromIncrements(market As IMarketConversion, increments As Decimal) As Price
        If market.VPT IsNot Nothing Then Return market.VPT.IncrementsToPrice(increments)
        ' Without a VPT ticks are linear: 4 increments at 0.25 give 1.00.
        Return New Price(market.MinPriceIncrement.mValue * increments)
    End Function

    Public Function ToIncrements(market As IMarketConversion) As Decimal
        If market.VPT IsNot Nothing Then Return market.VPT.PriceToIncrements(Me)
        ' A zero increment gives 0 instead of dividing by zero. Otherwise the result can be
        ' fractional: 10.1 / 0.25 = 40.4.
        If market.MinPriceIncrement.mValue = 0 Then Return 0D
        Return mValue / market.MinPriceIncrement.mValue
    End Function

    Public Function AddIncrements(market As IMarketConversion, increments As Decimal) As Price
        If market.VPT IsNot Nothing Then Return market.VPT.AddNums(Me, increments)
        ' Fixed-tick case: 10.00 plus 3 increments of 0.25 gives 10.75.
        Return New Price(mValue + market.MinPriceIncrement.mValue * increments)
    End Function

    ''' <summary>The cash worth of n ticks; with a price and a VPT, the ticks are counted from that price.</summary>
    Public Shared Function IncrementsToCash(market As IMarketConversion, increments As Decimal, Optional price As Price? = Nothing) As Decimal
        Dim loDistance As Price
        ' With a VPT the tick size can vary along the price scale, so the distance is measured
        ' from the actual price. Otherwise it is the distance from zero, e.g. 4 ticks of 0.25 =
        ' 1.00, which at PointValue 50 is worth 50.
        If market.VPT IsNot Nothing AndAlso price.HasValue Then
            loDistance = market.VPT.AddNums(price.Value, increments) - price.Value
        Else
            loDistance = FromIncrements(market, increments)
        End If
        Return loDistance.mValue * market.PointValue
    End Function

    ''' <summary>The tick prices on either side of a price (both equal the price when it is on a tick).</summary>
    Private Sub Bracket(market As IMarketConversion, ByRef lo As Price, ByRef hi As Price)
        ' Both sides start at the price itself, so with no VPT and a zero increment all rounding
        ' leaves the price unchanged.
        lo = Me
        hi = Me
        If market.VPT IsNot Nothing Then
            ' The VPT's tick nearest to the count is checked against the price. If it lies below,
            ' the next tick up is the upper side; if above, the tick one lower is the lower side;
            ' if equal, both stay on the price.
            Dim ldIncrements As Decimal = market.VPT.PriceToIncrements(Me)
            Dim loTick As Price = market.VPT.IncrementsToPrice(ldIncrements)
            If loTick < Me Then
                lo = loTick
                hi = market.VPT.IncrementsToPrice(ldIncrements + 1D)
            ElseIf loTick > Me Then
                hi = loTick
                lo = market.VPT.IncrementsToPrice(ldIncrements - 1D)
            End If
        ElseIf market.MinPriceIncrement.mValue <> 0 Then
            Dim ldInc As Decimal = market.MinPriceIncrement.mValue
            ' Floor rather than truncate, so negatives go towards minus infinity. -0.3 at 0.25
            ' gives Floor(-1.2) = -2, so lo is -0.50 and hi is -0.25. 10.1 gives lo 10.00 and hi
            ' 10.25.
            Dim ldTicks As Decimal = Math.Floor(mValue / ldInc)
            lo = New Price(ldTicks * ldInc)
            ' A price already on the grid keeps hi equal to itself, so RoundUp leaves it
            ' unchanged.
            If lo.mValue <> mValue Then hi = New Price((ldTicks + 1D) * ldInc)
        End If
    End Sub

    Public Function RoundDown(market As IMarketConversion) As Price
        Dim lo, hi As Price
        Bracket(market, lo, hi)
        Return lo
    End Function

    Public Function RoundUp(market As IMarketConversion) As Price
        Dim lo, hi As Price
        Bracket(market, lo, hi)
        Return hi
    End Function

    ''' <summary>The nearest tick price; halfway rounds up.</summary>
    Public Function RoundToNearest(market As IMarketConversion) As Price
        Dim lo, hi As Price
        Bracket(market, lo, hi)
        ' With the 0.25 tick, 10.125 is 0.125 from both 10.00 and 10.25. Since the test is
        ' strictly less than, it rounds to 10.25.
        If mValue - lo.mValue < hi.mValue - mValue Then Return lo
        Return hi
    End Function

    ''' <summary>The tick price on the far side from zero: up for positive prices, down for negative.</summary>
    Public Function RoundAwayFromZero(market As IMarketConversion) As Price
        ' -0.3 at 0.25 gives -0.50. Zero is on the grid, so it stays 0.
        If mValue < 0 Then Return RoundDown(market)
        Return RoundUp(market)
    End Function

    ''' <summary>A price the market can trade: on its tick grid, or its cabinet price.</summary>
    Public Function IsValid(market As IMarketConversion) As Boolean
        If market.MinCabPrice.HasValue AndAlso market.MinCabPrice.Value = Me Then Return True
        ' On the grid exactly when the lower side of Bracket is the price. With no VPT and a zero
        ' increment, Bracket returns the price itself, so every price passes.
        Return RoundDown(market) = Me
    End Function

#End Region

#Region " Cash "

    ''' <summary>Cash worth of the price: points * PointValue.</summary>
    Public Shared Function ToCash(market As IMarketConversion, price As Price) As Decimal
        ' 2.5 points at PointValue 50 are worth 125.
        Return price.mValue * market.PointValue
    End Function

    Public Shared Function ToCash(market As IMarketConversion, price As Price?) As Decimal?
        If Not price.HasValue Then Return Nothing
        Return ToCash(market, price.Value)
    End Function

    Public Function ToCash(market As IMarketConversion) As Decimal
        Return ToCash(market, Me)
    End Function

    ''' <summary>The price worth the given cash (not rounded to a tick).</summary>
    Public Shared Function FromCash(market As IMarketConversion, cash As Decimal) As Price
        ' A zero point value would divide by zero, so the cash amount is taken as points
        ' unchanged.
        If market.PointValue = 0 Then Return New Price(cash)
        ' 125 cash at PointValue 50 gives 2.5 points.
        Return New Price(cash / market.PointValue)
    End Function

#End Region

#Region " Decimal forms "

    Public Function ToRealDecimal(market As IMarketConversion) As Decimal
        ' Negative decimals are treated as 0. Halves round away from zero, so 1.005 at 2 decimals
        ' gives 1.01 and -1.005 gives -1.01.
        Return Math.Round(mValue, Math.Max(market.RealDecimals, 0), MidpointRounding.AwayFromZero)
    End Function

    Public Function ToClearingDecimal(market As IMarketConversion) As Decimal
        Return Math.Round(mValue, Math.Max(market.ClearingDecimals, 0), MidpointRounding.AwayFromZero)
    End Function

    Public Shared Function FromClearingDecimal(market As IMarketConversion, value As Decimal) As Price
        ' Rounded the same way as ToClearingDecimal, so a value read back keeps the clearing
        ' precision.
        Return New Price(Math.Round(value, Math.Max(market.ClearingDecimals, 0), MidpointRounding.AwayFromZero))
    End Function

    ''' <summary>
    ''' Yield (percent a year) of a bond priced at this price per 100 of redemption: coupon
    ''' YieldRate percent paid YieldPaymentsPerYear times over YieldYears years. Solved by Newton's
    ''' method. A market without a term gives the price back.
    ''' </summary>
    Public Function ToYield(market As IMarketConversion) As Decimal
        ' A non-positive payment count is treated as once a year.
        Dim ldblFreq As Double = If(market.YieldPaymentsPerYear > 0, market.YieldPaymentsPerYear, 1.0)
        ' The number of coupon periods, e.g. 10 years paid twice a year gives 20.
        Dim liPeriods As Integer = CInt(Math.Round(market.YieldYears * ldblFreq))
        ' Without a term, or for a non-positive price, the price itself is returned as the yield.
        If liPeriods <= 0 OrElse mValue <= 0 Then Return mValue
        Dim ldblRedemption As Double = If(market.YieldRedemption > 0, market.YieldRedemption, 100.0)
        ' The coupon per period in price points. YieldRate is the yearly coupon on the redemption,
        ' e.g. 5 on 100, giving 2.5 at two payments a year.
        Dim ldblCoupon As Double = market.YieldRate / ldblFreq
        Dim ldblPrice As Double = CDbl(mValue)
        ' The starting guess is 5 % a year expressed per period.
        Dim ldblY As Double = 0.05 / ldblFreq
        ' Newton's method on PV(y) = price. It runs at most 100 times and stops once a step is
        ' below 1e-10.
        For liIter As Integer = 1 To 100
            Dim ldblPV As Double = 0, ldblDeriv As Double = 0
            For k As Integer = 1 To liPeriods
                ' The discount (1 + y)^-k, whose derivative is -k (1 + y)^(-k-1). That is the term
                ' subtracted into ldblDeriv.
                Dim ldblDisc As Double = Math.Pow(1 + ldblY, -k)
                ldblPV += ldblCoupon * ldblDisc
                ldblDeriv -= k * ldblCoupon * ldblDisc / (1 + ldblY)
            Next
            Dim ldblLast As Double = Math.Pow(1 + ldblY, -liPeriods)
            ldblPV += ldblRedemption * ldblLast
            ldblDeriv -= liPeriods * ldblRedemption * ldblLast / (1 + ldblY)
            Dim ldblStep As Double = (ldblPV - ldblPrice) / ldblDeriv
            ldblY -= ldblStep
            If Math.Abs(ldblStep) < 0.0000000001 Then Exit For
        Next
        ' The per-period rate is turned into percent a year and rounded to 6 places. A price of
        ' 100 with coupon 5 and redemption 100 converges to 5.
        Return CDec(Math.Round(ldblY * ldblFreq * 100.0, 6))
    End Function

#End Region

#Region " Display "

    ''' <summary>The program-wide price and strike display modes, set from the user's settings at load.</summary>
    Public Shared Property PriceDisplay As PriceDisplayMode = PriceDisplayMode.Price_Format
    ''' <summary>
    ''' Both modes are Shared, so changing one affects every caller in the process.
    ''' </summary>
    Public Shared Property StrikeDisplay As PriceDisplayMode = PriceDisplayMode.Price_Format

    ''' <summary>
    ''' Fraction layout of the price codes with a fraction part: denominator of the fraction and the
    ''' steps within one fraction unit (halves, quarters). Nothing for decimal display.
    ''' </summary>
    Private Shared Function GetFraction(priceCode As String, ByRef denominator As Integer, ByRef steps As Integer) As Boolean
        ' steps defaults to 1, so the plain 32nds and 64ths codes need not set it. An unknown code
        ' returns False and leaves denominator as the caller passed it.
        steps = 1
        Select Case priceCode
            Case "F", "ME", "25"
                denominator = 32
            Case "H", "MG", "27"
                denominator = 32 : steps = 2
            Case "I", "MH"
                denominator = 32 : steps = 4
            Case "G", "26", "MF"
                denominator = 64
            Case "J", "MI"
                denominator = 64 : steps = 2
            Case Else
                Return False
        End Select
        Return True
    End Function

    Private Shared Function FormatDecimal(value As Decimal, decimals As Integer) As String
        ' Negative decimals are treated as 0. The value is rounded away from zero before the "F"
        ' format and written with the current culture's separator, e.g. 2.345 at 2 gives "2.35" in
        ' an English culture.
        Return Math.Round(value, Math.Max(decimals, 0), MidpointRounding.AwayFromZero).ToString("F" & Math.Max(decimals, 0).ToString(), CultureInfo.CurrentCulture)
    End Function

    Private Shared Function FormatFraction(value As Decimal, denominator As Integer, steps As Integer) As String
        ' Works on the absolute value and adds "-" at the end, so -1.5 in 32nds shows as "-1'16".
        Dim ldAbs As Decimal = Math.Abs(value)
        Dim ldWhole As Decimal = Math.Floor(ldAbs)
        ' Whole steps of the finest unit, e.g. 0.515625 in half 32nds is 33 steps: 16 32nds and a half.
        Dim ldSteps As Decimal = Math.Round((ldAbs - ldWhole) * denominator * steps, MidpointRounding.AwayFromZero)
        ' Rounding can reach a full unit: 0.999 in 32nds gives 31.968, rounded to 32. That carries
        ' into the whole part, giving "1'00".
        If ldSteps >= denominator * steps Then
            ldWhole += 1D
            ldSteps = 0D
        End If
        ' Whole fraction units: 33 half-steps \ 2 = 16 thirty-seconds.
        Dim liUnits As Integer = CInt(ldSteps) \ steps
        Dim lsText As String = If(value < 0, "-", "") & ldWhole.ToString("0", CultureInfo.InvariantCulture) & "'" & liUnits.ToString("00")
        If steps > 1 Then
            Dim liPart As Integer = CInt(ldSteps) Mod steps
            ' Halves add "0" or "5" and quarters one of "0", "2", "5", "7". 0.515625 in half 32nds
            ' is 33 steps, shown as "0'165".
            lsText &= If(steps = 2, (liPart * 5).ToString(), {"0", "2", "5", "7"}(liPart))
        End If
        Return lsText
    End Function

    ''' <summary>The price as the market shows it ("" for no price).</summary>
    Public Shared Function ToDisplay(market As IMarketConversion, price As Price?) As String
        If Not price.HasValue Then Return ""
        Dim liDenominator, liSteps As Integer
        ' Fraction codes take precedence. Every other code shows in decimals with the market's
        ' Decimals.
        If GetFraction(market.PriceCode, liDenominator, liSteps) Then Return FormatFraction(price.Value.mValue, liDenominator, liSteps)
        Return FormatDecimal(price.Value.mValue, market.Decimals)
    End Function

    Public Function ToDisplay(market As IMarketConversion) As String
        Return ToDisplay(market, Me)
    End Function

    ''' <summary>With a sign option, positive values show a leading "+".</summary>
    Public Shared Function ToDisplay(market As IMarketConversion, price As Price?, displayOption As PriceDisplayOption) As String
        Dim lsText As String = ToDisplay(market, price)
        Select Case displayOption
            Case PriceDisplayOption.ShowSign, PriceDisplayOption.WithPlusMinus
                ' Only positive values get "+". Zero stays bare and negatives already carry "-".
                ' WithPlusMinus behaves like ShowSign here.
                If price.HasValue AndAlso price.Value.mValue > 0 Then lsText = "+" & lsText
        End Select
        Return lsText
    End Function

    ''' <summary>
    ''' Shows at least the given number of decimals (average prices are seldom on a tick); fraction
    ''' markets show the decimal form when it is not on a fraction step.
    ''' </summary>
    Public Shared Function ToDisplay(market As IMarketConversion, price As Price?, precision As Integer) As String
        Return ToDisplay(market, price, precision, False)
    End Function

    Public Shared Function ToDisplay(market As IMarketConversion, price As Price?, precision As Integer, trimZeros As Boolean) As String
        If Not price.HasValue Then Return ""
        Dim liDenominator, liSteps As Integer
        If GetFraction(market.PriceCode, liDenominator, liSteps) Then
            ' Scaled by the finest step, a value on a fraction step is a whole number: 0.515625 *
            ' 64 = 33 uses the fraction form, while 0.51 * 64 = 32.64 falls through to decimals.
            Dim ldScaled As Decimal = price.Value.mValue * liDenominator * liSteps
            If ldScaled = Decimal.Truncate(ldScaled) Then Return ToDisplay(market, price)
        ElseIf precision <= market.Decimals Then
            Return ToDisplay(market, price)
        End If
        Dim lsText As String = FormatDecimal(price.Value.mValue, Math.Max(precision, market.Decimals))
        ' Trimming keeps at least the market's decimals: with 2 decimals and precision 4, 1.2500
        ' gives "1.25" and 1.2530 gives "1.253".
        If trimZeros Then lsText = TrimDecimals(lsText, market.Decimals)
        Return lsText
    End Function

    ''' <summary>
    ''' The display in one of the price forms, with up to the given decimals (trailing zeros trimmed).
    ''' </summary>
    Public Shared Function ToDisplay(market As IMarketConversion, price As Price?, decimals As Integer, mode As PriceDisplayMode) As String
        If Not price.HasValue Then Return ""
        Dim ldValue As Decimal
        Select Case mode
            Case PriceDisplayMode.Price_Format
                Return ToDisplay(market, price)
            Case PriceDisplayMode.Clearing, PriceDisplayMode.ClearingDecimal
                ldValue = price.Value.ToClearingDecimal(market)
            Case PriceDisplayMode.RealDecimal, PriceDisplayMode.Decimal
                ldValue = price.Value.ToRealDecimal(market)
            Case Else
                ldValue = price.Value.mValue
        End Select
        ' Trimmed down to no decimals when all are zero: 1.2500 gives "1.25" and 3.000 gives "3".
        ' The Price_Format branch returns the market display untrimmed.
        Return TrimDecimals(FormatDecimal(ldValue, decimals), 0)
    End Function

    Private Shared Function TrimDecimals(text As String, keep As Integer) As String
        ' The current culture's separator matches what FormatDecimal writes. Text without it is
        ' returned as it is.
        Dim lsSep As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim liPos As Integer = text.IndexOf(lsSep, StringComparison.Ordinal)
        If liPos < 0 Then Return text
        ' The shortest text kept: the separator plus keep digits, or the separator position when
        ' keep is 0, so every decimal zero may go.
        Dim liMinLength As Integer = If(keep > 0, liPos + lsSep.Length + keep, liPos)
        Dim lsText As String = text
        While lsText.Length > liMinLength AndAlso lsText.EndsWith("0")
            lsText = lsText.Substring(0, lsText.Length - 1)
        End While
        ' A separator left bare is dropped: "3." becomes "3".
        If lsText.EndsWith(lsSep) Then lsText = lsText.Substring(0, lsText.Length - lsSep.Length)
        Return lsText
    End Function

    ''' <summary>A model value (theo, greeks) shown with the given number of decimals.</summary>
    Public Shared Function ToDisplayRounded(market As IMarketConversion, value As Decimal?, precision As Integer) As String
        If Not value.HasValue Then Return ""
        Return FormatDecimal(value.Value, precision)
    End Function

    Public Shared Function ToDisplayRounded(market As IMarketConversion, value As Price?, precision As Integer) As String
        ' Uses the widening Price? to Decimal? conversion, so a missing price gives "".
        Return ToDisplayRounded(market, CType(value, Decimal?), precision)
    End Function

    ''' <summary>Reads text shown by ToDisplay (decimal or handle'fraction form); Nothing when unreadable.</summary>
    Public Shared Function FromDisplay(market As IMarketConversion, text As String) As Price?
        If String.IsNullOrWhiteSpace(text) Then Return Nothing
        Dim lsText As String = text.Trim()
        Dim liDenominator, liSteps As Integer
        ' The apostrophe form is read only for fraction markets. Elsewhere the text goes to the
        ' decimal parse below, which rejects the apostrophe.
        If lsText.Contains("'") AndAlso GetFraction(market.PriceCode, liDenominator, liSteps) Then
            Dim lbNegative As Boolean = lsText.StartsWith("-")
            If lbNegative Then lsText = lsText.Substring(1)
            Dim lsParts() As String = lsText.Split("'"c)
            Dim liWhole As Integer
            ' An empty whole part, as in "'16", counts as 0.
            If lsParts.Length <> 2 OrElse Not Integer.TryParse(If(lsParts(0) = "", "0", lsParts(0)), liWhole) Then Return Nothing
            Dim lsFrac As String = lsParts(1)
            Dim liPart As Integer = 0
            ' A three-digit fraction ends in a sub-step suffix; two digits are plain units with no
            ' sub-step. An unknown suffix makes the text unreadable.
            If liSteps > 1 AndAlso lsFrac.Length = 3 Then
                liPart = Array.IndexOf(If(liSteps = 2, {"0", "5"}, {"0", "2", "5", "7"}), lsFrac.Substring(2))
                If liPart < 0 Then Return Nothing
                lsFrac = lsFrac.Substring(0, 2)
            End If
            Dim liUnits As Integer
            ' The units must be below the denominator, so "1'32" is rejected in 32nds.
            If Not Integer.TryParse(lsFrac, liUnits) OrElse liUnits >= liDenominator Then Return Nothing
            ' "0'165" in half 32nds: 16 units and part 1 give (16 * 2 + 1) / 64 = 0.515625, the
            ' reverse of FormatFraction.
            Dim ldValue As Decimal = liWhole + (liUnits * liSteps + liPart) / CDec(liDenominator * liSteps)
            Return New Price(If(lbNegative, -ldValue, ldValue))
        End If
        Dim ldResult As Decimal
        ' The current culture is tried first, so the user's own separator wins. The invariant
        ' culture is the fallback.
        If Decimal.TryParse(lsText, NumberStyles.Number, CultureInfo.CurrentCulture, ldResult) OrElse
           Decimal.TryParse(lsText, NumberStyles.Number, CultureInfo.InvariantCulture, ldResult) Then
            Return New Price(ldResult)
        End If
        Return Nothing
    End Function

#End Region

#Region " Strikes "

    ''' <summary>A strike shown in its underlying's format, without trailing decimal zeros.</summary>
    Public Shared Function ToStrikeDisplay(underlying As IMarketConversion, strike As Price?) As String
        If Not strike.HasValue Then Return ""
        Dim liDenominator, liSteps As Integer
        ' Fraction underlyings keep their fraction text. Decimal ones lose trailing zeros, so
        ' "105.00" becomes "105".
        If GetFraction(underlying.PriceCode, liDenominator, liSteps) Then Return ToDisplay(underlying, strike)
        Return TrimDecimals(ToDisplay(underlying, strike), 0)
    End Function

    ''' <summary>
    ''' The strike price of an option market: its strike (in strike units) times the contract's
    ''' reference ratio, rounded to the underlying's tick.
    ''' </summary>
    Public Shared Function FromStrike(underlying As IMarketConversion, strikeDetails As MarketStrikeDetails, contractStrike As ContractDetails.StrikeDetails) As Price
        ' Missing strike details give Zero, not Nothing.
        If strikeDetails Is Nothing OrElse Not strikeDetails.StrikePrice.HasValue Then Return Zero
        ' A missing or zero reference ratio counts as 1.
        Dim ldRatio As Decimal = If(contractStrike IsNot Nothing AndAlso contractStrike.ReferenceRatio <> 0, CDec(contractStrike.ReferenceRatio), 1D)
        Dim loPrice As New Price(CDec(strikeDetails.StrikePrice.Value) * ldRatio)
        If underlying Is Nothing Then Return loPrice
        ' Strike 105 with ratio 0.01 gives 1.05. On a 0.1 tick that is halfway between 1.0 and
        ' 1.1, so RoundToNearest gives 1.1.
        Return loPrice.RoundToNearest(underlying)
    End Function

#End Region

End Structure
