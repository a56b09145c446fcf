' Prices an option on a binomial tree through the CRRBinomial routine, using a set number of steps
' and an American or European style, and builds further sensitivities by running that routine
' again with volatility, risk-free rate or time nudged. Changing Steps or AmericanEuropean calls
' ClearCache, and NumericalAnalytical stays Analytical because its override setter discards every
' assignment. OnGetValue first checks its inputs, then prices once at the given inputs, and then
' picks or combines results according to the requested output type.
Option Explicit On
Option Strict On
Option Compare Binary
Option Infer Off

Imports System.Collections.Concurrent

Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.OptionsMath.OptionsMath.StandardTrees
Imports System.ComponentModel

Namespace Models
    Public Class CRRBinomialModel
        Inherits ModelBase

#Region " Declarations "
        ''' <summary>
        ''' Step count used by the constructor and advertised as the designer default for Steps.
        ''' </summary>
        Private Const DEF_Steps As Integer = 20
        Private Const DEF_AmericanEuropean As AmericanEuropeanType = AmericanEuropeanType.American

        ''' <summary>
        ''' Backing fields for Steps and AmericanEuropean, read directly by OnGetValue when it calls
        ''' CRRBinomial.
        ''' </summary>
        Private miSteps As Integer
        Private meAmericanEuropean As AmericanEuropeanType

        Private mdblOptionValue As Double?
        Private mdblDelta, mdblGamma, mdblTheta As Double?


        ''' <summary>
        ''' Each instance gets its own Guid when it is built.
        ''' </summary>
        Private mId As Guid = Guid.NewGuid
#End Region

#Region " Public Override Properties "
        Public Overrides ReadOnly Property ModelType() As ModelType
            Get
                Return ModelType.OptionBinomialCRR
            End Get
        End Property

#End Region

#Region " Constructor "
        Public Sub New(dblRFR As Double, penRFRType As ModelRateType, dblCOC As Double, penCOCType As ModelRateType, piDaysInYear As Integer)
            Call MyBase.New(dblRFR, penRFRType, dblCOC, penCOCType, piDaysInYear)

            ' Assigned through the properties rather than the fields, so ClearCache also runs
            ' during construction.
            Steps = DEF_Steps
            AmericanEuropean = AmericanEuropeanType.American

            ' Written on the base property directly, because the override below ignores anything
            ' assigned to it.
            MyBase.NumericalAnalytical = NumericalAnalytical.Analytical
        End Sub
#End Region

#Region " Methods "
#End Region

#Region " Events "
#End Region

#Region " Properties "

        <DefaultValue(DEF_Steps)>
        Public Property Steps() As Integer
            Get
                Return miSteps
            End Get
            Set(ByVal iSteps As Integer)
                ' Every assignment calls ClearCache, even when the value has not changed.
                miSteps = iSteps
                Call ClearCache()
            End Set
        End Property

        <DefaultValue(1)>
        Public Property AmericanEuropean() As AmericanEuropeanType
            Get
                Return meAmericanEuropean
            End Get
            Set(ByVal eAmericanEuropean As AmericanEuropeanType)
                meAmericanEuropean = eAmericanEuropean
                Call ClearCache()
            End Set
        End Property

        ''' <summary>
        ''' The setter is empty, so callers cannot switch this model away from the value set in the
        ''' constructor.
        ''' </summary>
        Public Overrides Property NumericalAnalytical As NumericalAnalytical
            Get
                Return MyBase.NumericalAnalytical
            End Get
            Set(ByVal eNA As NumericalAnalytical)
            End Set
        End Property
#End Region

#Region " Internal Overrides "
        ''' <summary>
        ''' Returns Nothing when callput is 0 or when volatility, strike or future is missing, and
        ''' also for any output type not handled below; a missing timeinyears is treated as 0.
        ''' </summary>
        Friend Overrides Function OnGetValue(modeloutput As ModelOutputType, callput As CallPutType, futurecash As Double?, strikecash As Double?, volatility As Double?, timeinyears As Double?, tickcashvalue As Double?) As Double?
            Dim dblVolatilityHigh As Double?
            Dim dblVolatilityLow As Double?

            Dim dblRetVal As Double? = Nothing

            Dim dblPrice As Double?
            Dim dblDelta As Double? = Nothing
            Dim dblGamma As Double? = Nothing
            Dim dblTheta As Double? = Nothing

            dblPrice = Nothing

            If callput = 0 Then
                Exit Function
            End If

            If volatility.HasValue = False Then
                Exit Function
            End If

            If strikecash.HasValue = False Then
                Exit Function
            End If

            If futurecash.HasValue = False Then
                Exit Function
            End If

            ' The four trailing variables receive price, delta, gamma and theta; this pass runs
            ' for every output type, and the dvdv case depends on its price.
            Call CRRBinomial(meAmericanEuropean, callput, futurecash.Value, strikecash.Value, timeinyears.GetValueOrDefault(), GetCCRiskFreeRate(timeinyears.GetValueOrDefault()), GetCCCostOfCarry(timeinyears.GetValueOrDefault()), volatility.Value, miSteps, DaysInYear, dblPrice, dblDelta, dblGamma, dblTheta)

            Select Case modeloutput
                Case ModelOutputType.p
                    dblRetVal = dblPrice
                Case ModelOutputType.d
                    dblRetVal = dblDelta
                Case ModelOutputType.g
                    ' Gamma is scaled by tickcashvalue, so a missing tick value makes the result
                    ' Nothing.
                    dblRetVal = dblGamma * tickcashvalue
                Case ModelOutputType.t

                    dblRetVal = dblTheta

                Case ModelOutputType.v
                    Dim dblValueHigh As Double?
                    Dim dblValueLow As Double?

                    ' Central difference over a 0.02 volatility spread, halved. For example,
                    ' volatility 0.20 gives prices at 0.21 and 0.19; if those are 5.30 and 4.90,
                    ' the result is (5.30 - 4.90) / 2 = 0.20 per 0.01 of volatility.
                    Call CRRBinomial(meAmericanEuropean, callput, futurecash.Value, strikecash.Value, timeinyears.GetValueOrDefault(), GetCCRiskFreeRate(timeinyears.GetValueOrDefault()), GetCCCostOfCarry(timeinyears.GetValueOrDefault()), volatility.Value + 0.01, miSteps, DaysInYear, dblValueHigh, CType(DaysInYear, Double?), Nothing, Nothing)
                    Call CRRBinomial(meAmericanEuropean, callput, futurecash.Value, strikecash.Value, timeinyears.GetValueOrDefault(), GetCCRiskFreeRate(timeinyears.GetValueOrDefault()), GetCCCostOfCarry(timeinyears.GetValueOrDefault()), volatility.Value - 0.01, miSteps, DaysInYear, dblValueLow, Nothing, Nothing, Nothing)

                    If dblValueHigh.HasValue AndAlso dblValueLow.HasValue Then
                        dblVolatilityHigh = dblValueHigh - dblValueLow
                        dblRetVal = dblVolatilityHigh / 2.0
                    End If
                Case ModelOutputType.dddv
                    ' Recursive calls return delta at volatility +0.01 and -0.01; half their
                    ' difference gives the change in delta per 0.01 of volatility.
                    dblVolatilityHigh = OnGetValue(ModelOutputType.d, callput, futurecash, strikecash, volatility + 0.01, timeinyears, tickcashvalue)
                    dblVolatilityLow = OnGetValue(ModelOutputType.d, callput, futurecash, strikecash, volatility - 0.01, timeinyears, tickcashvalue)

                    If dblVolatilityHigh.HasValue AndAlso dblVolatilityLow.HasValue Then
                        dblVolatilityHigh = dblVolatilityHigh - dblVolatilityLow
                        dblRetVal = dblVolatilityHigh / 2.0
                    End If

                Case ModelOutputType.dvdv
                    Dim dblVolTime, dblPriceHigh, dblPriceLow, dblTwicePrice As Double?

                    ' Here dblVolTime receives the price at +0.01 volatility and dblPriceHigh the
                    ' price at -0.01, whatever their names suggest.
                    Call CRRBinomial(meAmericanEuropean, callput, futurecash.Value, strikecash.Value, timeinyears.GetValueOrDefault(), GetCCRiskFreeRate(timeinyears.GetValueOrDefault()), GetCCCostOfCarry(timeinyears.GetValueOrDefault()), volatility.Value + 0.01, miSteps, DaysInYear, dblVolTime, Nothing, Nothing, Nothing)
                    Call CRRBinomial(meAmericanEuropean, callput, futurecash.Value, strikecash.Value, timeinyears.GetValueOrDefault(), GetCCRiskFreeRate(timeinyears.GetValueOrDefault()), GetCCCostOfCarry(timeinyears.GetValueOrDefault()), volatility.Value - 0.01, miSteps, DaysInYear, dblPriceHigh, Nothing, Nothing, Nothing)

                    ' Second difference P(+) - 2P + P(-). For example, 5.30 - 2 * 5.08 + 4.90 =
                    ' 0.04. It needs the base price from the first call.
                    If dblPrice.HasValue AndAlso dblVolTime.HasValue AndAlso dblPriceHigh.HasValue Then
                        dblPriceLow = dblVolTime
                        dblTwicePrice = 2.0 * dblPrice
                        dblVolatilityHigh = dblPriceLow - dblTwicePrice
                        dblRetVal = dblVolatilityHigh + dblPriceHigh

                    End If

                Case ModelOutputType.dddi
                    Dim dblGam, dbldddp As Double?
                    ' Both calls fill the delta slot: the first with the risk-free rate raised by
                    ' 0.01, the second at the unchanged rate. The result is a one-sided difference
                    ' and is not halved.
                    Call CRRBinomial(meAmericanEuropean, callput, futurecash.Value, strikecash.Value, timeinyears.GetValueOrDefault(), GetCCRiskFreeRate(timeinyears.GetValueOrDefault()) + 0.01, GetCCCostOfCarry(timeinyears.GetValueOrDefault()), volatility.Value, miSteps, DaysInYear, Nothing, dblGam, Nothing, Nothing)
                    Call CRRBinomial(meAmericanEuropean, callput, futurecash.Value, strikecash.Value, timeinyears.GetValueOrDefault(), GetCCRiskFreeRate(timeinyears.GetValueOrDefault()), GetCCCostOfCarry(timeinyears.GetValueOrDefault()), volatility.Value, miSteps, DaysInYear, Nothing, dbldddp, Nothing, Nothing)

                    If dblGam.HasValue AndAlso dbldddp.HasValue Then
                        dblRetVal = dblGam - dbldddp
                    End If

                Case ModelOutputType.dt
                    Dim dblFinRetOne, dblFinalRetTwo As Double?

                    ' Delta with time shortened by one day, minus delta now. With 365 days and 0.5
                    ' years, the first call uses about 0.49726 years, while both rates are still
                    ' taken at the full 0.5.
                    Call CRRBinomial(meAmericanEuropean, callput, futurecash.Value, strikecash.Value, timeinyears.GetValueOrDefault() - (1.0 / DaysInYear), GetCCRiskFreeRate(timeinyears.GetValueOrDefault()), GetCCCostOfCarry(timeinyears.GetValueOrDefault()), volatility.Value, miSteps, DaysInYear, Nothing, dblFinRetOne, Nothing, Nothing)
                    Call CRRBinomial(meAmericanEuropean, callput, futurecash.Value, strikecash.Value, timeinyears.GetValueOrDefault(), GetCCRiskFreeRate(timeinyears.GetValueOrDefault()), GetCCCostOfCarry(timeinyears.GetValueOrDefault()), volatility.Value, miSteps, DaysInYear, Nothing, dblFinalRetTwo, Nothing, Nothing)

                    If dblFinRetOne.HasValue AndAlso dblFinalRetTwo.HasValue Then
                        dblRetVal = dblFinRetOne - dblFinalRetTwo
                    End If

                Case ModelOutputType.vt
                    ' Vega one day closer to expiry minus vega now, each computed by the v case
                    ' above.
                    Dim dblValuePrior As Double? = OnGetValue(ModelOutputType.v, callput, futurecash, strikecash, volatility, timeinyears - (1.0 / DaysInYear), tickcashvalue)
                    Dim dblValue As Double? = OnGetValue(ModelOutputType.v, callput, futurecash, strikecash, volatility, timeinyears, tickcashvalue)

                    If dblValuePrior.HasValue AndAlso dblValue.HasValue Then
                        dblRetVal = dblValuePrior - dblValue
                    End If
            End Select

            Return dblRetVal
        End Function

#End Region

    End Class
End Namespace
