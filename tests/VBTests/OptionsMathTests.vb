Imports DALLEDEX.OptionsMath
Imports DALLEDEX.OptionsMath.Models
Imports DALLEDEX.OptionsMath.Util
Imports Xunit

''' <summary>
''' Each pricing model of 007 values calls and puts, gives a Greek and finds back the
''' volatility that priced an option, all through ModelBase.GetValue / GetImpliedVolatility.
''' Reference values: Haug, "The Complete Guide to Option Pricing Formulas" (2nd ed.) examples
''' where the book gives one; otherwise values computed independently of this code (closed forms
''' and a CRR tree written apart, QuantLib's (QLNet 1.13.2) Barone-Adesi-Whaley and
''' Bjerksund-Stensland engines).
''' </summary>
Public Class OptionsMathTests

    Private Const DaysInYear As Integer = 365
    Private Const PointValue As Double = 1

    ''' <summary>
    ''' Rates are given as continuous (ModelRateType.Percent is passed through unconverted).
    ''' The name picks the model class; a number after CRR is the tree's step count.
    ''' </summary>
    Private Shared Function MakeModel(name As String, r As Double, b As Double) As ModelBase
        Select Case name
            Case "BSM"
                Return New BlackScholesMertonModel(r, ModelRateType.Percent, b, ModelRateType.Percent, DaysInYear)
            Case "BSM-Analytical"
                Dim m As New BlackScholesMertonModel(r, ModelRateType.Percent, b, ModelRateType.Percent, DaysInYear)
                m.NumericalAnalytical = NumericalAnalytical.Analytical
                Return m
            Case "EurodollarBlack"
                Return New EurodollarBlack(r, ModelRateType.Percent, b, ModelRateType.Percent, DaysInYear)
            Case "BAW"
                Return New EBAWAmericanApproxModel(r, ModelRateType.Percent, b, ModelRateType.Percent, DaysInYear)
            Case "BS93"
                Return New BjerksundStensland93(r, ModelRateType.Percent, b, ModelRateType.Percent, DaysInYear)
            Case "Bachelier"
                ' Basis cash 25: the normal volatility is v * 25.
                Return New Bachelier(r, ModelRateType.Percent, b, ModelRateType.Percent, DaysInYear, 25)
            Case "CRR-European"
                Dim m As New CRRBinomialModel(r, ModelRateType.Percent, b, ModelRateType.Percent, DaysInYear)
                m.AmericanEuropean = AmericanEuropeanType.European
                Return m
            Case Else
                Dim m As New CRRBinomialModel(r, ModelRateType.Percent, b, ModelRateType.Percent, DaysInYear)
                If name.Length > 3 Then m.Steps = CInt(name.Substring(3))
                Return m
        End Select
    End Function

    Private Shared Function Value(model As ModelBase, output As ModelOutputType, callput As CallPutType,
                                  S As Double, X As Double, T As Double, v As Double) As Double
        Dim result = model.GetValue(output, callput, S, X, v, T, CDec(PointValue))
        Assert.True(result.HasValue, $"{model.ModelType} {output} {callput} gave no value")
        Return result.Value
    End Function

    ' callput: 1 call, -1 put (as 019 passes them).
    <Theory>
    <InlineData("BSM", 1, 60.0, 65.0, 0.25, 0.08, 0.08, 0.3, 2.1334, 0.0001)>              ' Haug's example
    <InlineData("BSM", -1, 100.0, 95.0, 0.5, 0.1, 0.05, 0.2, 2.4648, 0.0001)>             ' Haug's example (index, q = 5%)
    <InlineData("BSM-Analytical", 1, 60.0, 65.0, 0.25, 0.08, 0.08, 0.3, 2.1334, 0.0001)>
    <InlineData("BSM-Analytical", -1, 100.0, 95.0, 0.5, 0.1, 0.05, 0.2, 2.4648, 0.0001)>
    <InlineData("EurodollarBlack", 1, 249981.0, 249981.0, 0.75, 0.1, 0.0, 0.28 * 19 / 249981, 1.7011, 0.0001)> ' Haug's example, Black-76 (F 19) on the level 250000 - price
    <InlineData("EurodollarBlack", -1, 245000.0, 245500.0, 0.25, 0.05, 0.0, 0.004, 526.8466, 0.001)>
    <InlineData("EurodollarBlack", 1, 245000.0, 245500.0, 0.25, 0.05, 0.0, 0.004, 33.0577, 0.001)>
    <InlineData("BAW", 1, 100.0, 110.0, 0.2, 0.08, 0.0, 0.25, 1.26703, 0.0001)>            ' QLNet BAW engine
    <InlineData("BAW", -1, 100.0, 90.0, 0.2, 0.08, 0.0, 0.25, 0.972257, 0.0001)>
    <InlineData("BAW", -1, 100.0, 100.0, 0.2, 0.08, 0.08, 0.25, 3.808769, 0.0001)>
    <InlineData("BS93", 1, 100.0, 110.0, 0.2, 0.08, 0.0, 0.25, 1.262986, 0.0001)>          ' QLNet Bjerksund-Stensland engine
    <InlineData("BS93", -1, 100.0, 90.0, 0.2, 0.08, 0.0, 0.25, 0.968946, 0.0001)>
    <InlineData("BS93", -1, 100.0, 100.0, 0.2, 0.08, 0.08, 0.25, 3.757161, 0.0001)>
    <InlineData("Bachelier", 1, 100.0, 95.0, 0.5, 0.05, 0.0, 0.2, 5.125636, 0.00001)>      ' (S-X)N(d) + s*sqrt(T)*n(d), s = 5
    <InlineData("Bachelier", -1, 100.0, 95.0, 0.5, 0.05, 0.0, 0.2, 0.125636, 0.00001)>
    <InlineData("CRR5", -1, 100.0, 95.0, 0.5, 0.08, 0.08, 0.3, 4.9192, 0.0001)>            ' Haug's example, American put, 5 steps: 4.92
    <InlineData("CRR", 1, 100.0, 95.0, 0.5, 0.08, 0.08, 0.3, 13.263557, 0.00001)>         ' 20-step tree
    <InlineData("CRR", -1, 100.0, 95.0, 0.5, 0.08, 0.08, 0.3, 4.774701, 0.00001)>
    Public Sub ModelValuesMatchReferenceValues(model As String, callput As Integer, S As Double, X As Double,
                                               T As Double, r As Double, b As Double, v As Double,
                                               expected As Double, tolerance As Double)
        Dim m = MakeModel(model, r, b)
        Dim actual = Value(m, ModelOutputType.Premium, CType(callput, CallPutType), S, X, T, v)
        Assert.InRange(actual, expected - tolerance, expected + tolerance)
    End Sub

    ''' <summary>
    ''' European models: call minus put is the discounted forward minus the discounted strike
    ''' (Bachelier: undiscounted, S - X). The Eurodollar model prices a call on the price as a put on
    ''' 250000 - price, so its parity is exp(-rT) (F - X) on the price.
    ''' </summary>
    <Theory>
    <InlineData("BSM", 100.0, 95.0, 0.5, 0.08, 0.08, 0.3)>
    <InlineData("BSM-Analytical", 100.0, 110.0, 0.5, 0.1, 0.05, 0.2)>
    <InlineData("CRR-European", 100.0, 95.0, 0.5, 0.08, 0.08, 0.3)>
    <InlineData("EurodollarBlack", 245000.0, 245500.0, 0.25, 0.05, 0.0, 0.004)>
    <InlineData("Bachelier", 100.0, 95.0, 0.5, 0.05, 0.0, 0.2)>
    Public Sub EuropeanModelsKeepPutCallParity(model As String, S As Double, X As Double,
                                               T As Double, r As Double, b As Double, v As Double)
        Dim m = MakeModel(model, r, b)
        Dim callValue = Value(m, ModelOutputType.p, CallPutType.Call, S, X, T, v)
        Dim putValue = Value(m, ModelOutputType.p, CallPutType.Put, S, X, T, v)

        Dim expected As Double
        Select Case model
            Case "Bachelier"
                expected = S - X
            Case "EurodollarBlack"
                expected = Math.Exp(-r * T) * (S - X)
            Case Else
                expected = S * Math.Exp((b - r) * T) - X * Math.Exp(-r * T)
        End Select
        Assert.Equal(expected, callValue - putValue, 4)
    End Sub

    ''' <summary>
    ''' One Greek per model. Delta is per unit of the underlying, gamma times the point value
    ''' (1 here), vega per 0.01 of volatility.
    ''' </summary>
    <Theory>
    <InlineData("BSM", 1, 105.0, 100.0, 0.5, 0.1, 0.0, 0.36, ModelOutputType.Delta, 0.5946, 0.0001)>             ' Haug's example, futures option delta
    <InlineData("BSM-Analytical", -1, 105.0, 100.0, 0.5, 0.1, 0.0, 0.36, ModelOutputType.Delta, -0.3566, 0.0001)>
    <InlineData("BSM", 1, 55.0, 60.0, 0.75, 0.1, 0.1, 0.3, ModelOutputType.Gamma, 0.0278, 0.0001)>                ' Haug's example
    <InlineData("BSM-Analytical", 1, 55.0, 60.0, 0.75, 0.105, 0.0695, 0.3, ModelOutputType.Vega, 0.185027, 0.000001)> ' S e^((b-r)T) n(d1) sqrt(T) / 100
    <InlineData("CRR200", 1, 100.0, 95.0, 0.5, 0.08, 0.08, 0.3, ModelOutputType.Delta, 0.70417, 0.001)>           ' tends to the Black-Scholes delta
    <InlineData("EurodollarBlack", 1, 245000.0, 245500.0, 0.25, 0.05, 0.0, 0.004, ModelOutputType.Delta, 0.128863, 0.0001)> ' -(put delta on the level)
    <InlineData("BAW", -1, 100.0, 90.0, 0.2, 0.08, 0.0, 0.25, ModelOutputType.Delta, -0.157015, 0.0001)>          ' QLNet BAW, central difference
    <InlineData("BS93", -1, 100.0, 90.0, 0.2, 0.08, 0.0, 0.25, ModelOutputType.Delta, -0.156696, 0.0001)>         ' QLNet Bjerksund-Stensland
    <InlineData("Bachelier", 1, 100.0, 95.0, 0.5, 0.05, 0.0, 0.2, ModelOutputType.Delta, 0.921350, 0.000001)>      ' N(d)
    Public Sub ModelGreeksMatchReferenceValues(model As String, callput As Integer, S As Double, X As Double,
                                               T As Double, r As Double, b As Double, v As Double,
                                               output As ModelOutputType, expected As Double, tolerance As Double)
        Dim m = MakeModel(model, r, b)
        Dim actual = Value(m, output, CType(callput, CallPutType), S, X, T, v)
        Assert.InRange(actual, expected - tolerance, expected + tolerance)
    End Sub

    ''' <summary>
    ''' The bisection in ModelBase settles to five decimals on the volatility that priced the
    ''' option.
    ''' </summary>
    <Theory>
    <InlineData("BSM", 1, 60.0, 65.0, 0.25, 0.08, 0.08, 0.3)>
    <InlineData("BSM-Analytical", -1, 100.0, 95.0, 0.5, 0.1, 0.05, 0.2)>
    <InlineData("CRR", -1, 100.0, 95.0, 0.5, 0.08, 0.08, 0.3)>
    <InlineData("EurodollarBlack", 1, 245000.0, 245500.0, 0.25, 0.05, 0.0, 0.004)>
    <InlineData("BAW", -1, 100.0, 90.0, 0.2, 0.08, 0.0, 0.25)>
    <InlineData("BS93", 1, 100.0, 110.0, 0.2, 0.08, 0.0, 0.25)>
    <InlineData("Bachelier", -1, 100.0, 95.0, 0.5, 0.05, 0.0, 0.2)>
    Public Sub ImpliedVolatilityFindsThePricingVolatility(model As String, callput As Integer, S As Double, X As Double,
                                                          T As Double, r As Double, b As Double, v As Double)
        Dim side = CType(callput, CallPutType)
        Dim premium = Value(MakeModel(model, r, b), ModelOutputType.p, side, S, X, T, v)

        Dim implied = MakeModel(model, r, b).GetImpliedVolatility(side, S, X, T, premium, CDec(PointValue))

        Assert.True(implied.HasValue)
        Assert.InRange(implied.Value, v - 0.00002, v + 0.00002)
    End Sub

    ''' <summary>
    ''' A daily-compounded rate is converted to a continuous one close to it before pricing (Haug's
    ''' example at 8%).
    ''' </summary>
    <Fact>
    Public Sub DailyRatesPriceCloseToTheSameContinuousRate()
        Dim m As New BlackScholesMertonModel(0.08, ModelRateType.Daily, 0.08, ModelRateType.Daily, DaysInYear)
        Assert.InRange(Value(m, ModelOutputType.Premium, CallPutType.Call, 60.0, 65.0, 0.25, 0.3), 2.1234, 2.1434)
    End Sub

    ''' <summary>
    ''' A request with no side set gives no value, and the put's values that follow stay those of a
    ''' put.
    ''' </summary>
    <Theory>
    <InlineData(ModelOutputType.p)>
    <InlineData(ModelOutputType.Delta)>
    Public Sub UndefinedSideLeavesThePutValues(output As ModelOutputType)
        Dim m = MakeModel("BSM", 0.1, 0.05)
        Assert.Null(m.GetValue(output, CallPutType.Undefined, 100.0, 95.0, 0.2, 0.5, CDec(PointValue)))
        Assert.Equal(Value(MakeModel("BSM", 0.1, 0.05), output, CallPutType.Put, 100.0, 95.0, 0.5, 0.2),
                     Value(m, output, CallPutType.Put, 100.0, 95.0, 0.5, 0.2))
    End Sub

End Class
