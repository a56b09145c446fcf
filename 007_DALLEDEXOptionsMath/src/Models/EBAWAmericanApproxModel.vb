' Values an option with the EBAWAmericanApprox function from Functions.American. OnGetValue checks
' that every input is present and that callput is not 0, and returns Nothing otherwise. Unlike the
' tree model, it does not fall back to zero time. It then passes the risk-free rate and cost of
' carry, both fetched from the base at the option's time, together with the day count and tick
' value. The requested output type is passed straight through, so that function produces every
' output kind itself.
Option Explicit On
Option Strict On
Option Compare Binary

Imports DALLEDEX.OptionsMath.Util

Namespace Models
    Public Class EBAWAmericanApproxModel
        Inherits ModelBase

#Region " Declarations "
#End Region

#Region " Public Override Properties "
        Public Overrides ReadOnly Property ModelType() As ModelType
            Get
                Return ModelType.AmericanApprox
            End Get
        End Property

#End Region

#Region " Constructor "
        Public Sub New(dblRFR As Double, penRFRType As ModelRateType, dblCOC As Double, penCOCType As ModelRateType, piDaysInYear As Integer)
            Call MyBase.New(dblRFR, penRFRType, dblCOC, penCOCType, piDaysInYear)

            ' The base property is set directly; this class does not override it.
            MyBase.NumericalAnalytical = NumericalAnalytical.Analytical
        End Sub
#End Region

#Region " Methods "
#End Region

#Region " Events "
#End Region

#Region " Properties "
#End Region

#Region " Internal Overrides "
        Friend Overrides Function OnGetValue(modeloutput As ModelOutputType, callput As CallPutType, futrealdecimalprice As Double?, strikerealdecimalprice As Double?, volatility As Double?, timeinyears As Double?, tickvalue As Double?) As Double?
            Dim dblPrice As Double? = Nothing

            If callput = 0 Then
                Exit Function
            End If

            If volatility.HasValue = False Then
                Exit Function
            End If

            If strikerealdecimalprice.HasValue = False Then
                Exit Function
            End If

            If futrealdecimalprice.HasValue = False Then
                Exit Function
            End If

            If tickvalue.HasValue = False Then
                Exit Function
            End If

            If timeinyears.HasValue = False Then
                Exit Function
            End If

            ' No post-processing is done: whatever the function returns for this output type,
            ' Nothing included, goes back to the caller.
            dblPrice = Functions.American.EBAWAmericanApprox(modeloutput, callput, futrealdecimalprice.Value, strikerealdecimalprice.Value, timeinyears.Value, GetCCRiskFreeRate(timeinyears.Value), GetCCCostOfCarry(timeinyears.Value), volatility.Value, DaysInYear, tickvalue.Value)

            Return dblPrice
        End Function

#End Region

    End Class
End Namespace
