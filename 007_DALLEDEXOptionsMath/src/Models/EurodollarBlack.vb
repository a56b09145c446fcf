' Values options by mapping the future and strike onto a mirrored scale, 250000 minus each price,
' and then pricing there with the Black-Scholes functions, either analytically or numerically
' according to NumericalAnalytical. In the mirrored space the volatility is rescaled and the
' call/put type is swapped. Afterward delta is negated and, for puts, price gets a floor term
' added back. The constructor chooses the numerical path; other output types come back from the
' pricing functions unchanged.
Option Explicit On
Option Strict On
Option Compare Binary

Imports System.Collections.Concurrent

Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.OptionsMath.Functions.BlackScholesMerton

Namespace Models
    Public Class EurodollarBlack
        Inherits ModelBase

#Region " Declarations "
        Private mId As Guid = Guid.NewGuid
#End Region

#Region " Public Override Properties "
        Public Overrides ReadOnly Property ModelType() As ModelType
            Get
                Return ModelType.EurodollarBlack
            End Get
        End Property

#End Region

#Region " Constructor "
        Public Sub New(dblRFR As Double, penRFRType As ModelRateType, dblCOC As Double, penCOCType As ModelRateType, piDaysInYear As Integer)
            Call MyBase.New(dblRFR, penRFRType, dblCOC, penCOCType, piDaysInYear)

            ' No override exists here, so this sets the base property and makes the numerical path
            ' the default.
            NumericalAnalytical = NumericalAnalytical.Numerical
        End Sub
#End Region

#Region " Methods "
#End Region

#Region " Events "
#End Region

#Region " Properties "
#End Region

#Region " Internal Overrides "
        Friend Overrides Function OnGetValue(modeloutput As ModelOutputType, callput As CallPutType, futurecash As Double?, strikecash As Double?, volatility As Double?, timeinyears As Double?, tickcashvalue As Double?) As Double?
            Dim dblPriceAdust As Double
            Dim dblPrice As Double?

            Dim dblAdjFutPx As Double?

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

            ' The tick value is required even though only the numerical path uses it.
            If tickcashvalue.HasValue = False Then
                Exit Function
            End If

            Select Case callput
                Case CallPutType.Put
                    ' Computed from the original strike, before the mirroring below; it is nonzero
                    ' only for puts struck above 250000.
                    dblPriceAdust = Math.Max(strikecash.Value - 250000, 0)
                Case Else
                    dblPriceAdust = 0
            End Select

            ' The scaling keeps volatility times price unchanged. For example, future 240000 with
            ' volatility 0.01 gives 0.01 * 240000 / 10000 = 0.24 on a mirrored future of 10000,
            ' and strike 241000 becomes 9000.
            volatility = volatility * (futurecash / (250000 - futurecash))
            futurecash = 250000 - futurecash
            strikecash = 250000 - strikecash

            ' Mirroring reverses the direction of price moves, so a call on the original price is
            ' valued as a put on the mirrored one, and the reverse.
            Select Case callput
                Case CallPutType.Call
                    callput = CallPutType.Put
                Case CallPutType.Put
                    callput = CallPutType.Call
            End Select

            Select Case NumericalAnalytical
                Case NumericalAnalytical.Analytical
                    ' The analytical call passes 0 for its two trailing arguments and takes no
                    ' tick value.
                    dblPrice = BlackScholesAnalytical(modeloutput, DaysInYear, callput, futurecash.Value, strikecash.Value, timeinyears.GetValueOrDefault(), GetCCRiskFreeRate(timeinyears.GetValueOrDefault()), GetCCCostOfCarry(timeinyears.GetValueOrDefault()), volatility.Value, 0, 0)
                Case NumericalAnalytical.Numerical
                    dblPrice = BlackScholesNumerical(modeloutput, callput, futurecash.Value, strikecash.Value, timeinyears.GetValueOrDefault(), GetCCRiskFreeRate(timeinyears.GetValueOrDefault()), GetCCCostOfCarry(timeinyears.GetValueOrDefault()), volatility.Value, DaysInYear, tickcashvalue.Value)
            End Select

            ' The mirrored price moves by -1 for each +1 in the future, so delta changes sign;
            ' price gets the put adjustment added, which adds nothing for calls.
            If modeloutput = ModelOutputType.d Then
                dblAdjFutPx = dblPrice
                dblPrice = dblAdjFutPx * -1
            ElseIf modeloutput = ModelOutputType.p Then
                dblAdjFutPx = dblPrice
                dblPrice = dblAdjFutPx + dblPriceAdust
            End If

            Return dblPrice
        End Function

#End Region

    End Class
End Namespace
