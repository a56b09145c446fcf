Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.T4Screen2.Portfolio.Config

Namespace Portfolio.Reports

    ''' <summary>
    ''' Values one market at a chosen underlying cash, volatility and time: an option through its
    ''' analysis series model (the what-if adjusted profile volatility, time to expiry and the
    ''' underlying's tick cash), a future as the underlying cash itself (delta 1, no other greeks).
    ''' IsPriced is False for an option without an analysis profile, strike or underlying.
    ''' </summary>
    Friend Class PositionPricer
        Public ReadOnly Market As MarketInfo
        Public ReadOnly Und As UndMarketInfo
        Public ReadOnly Config As AnalyzerFormConfig
        Public ReadOnly IsOption As Boolean
        Public ReadOnly IsPriced As Boolean
        Public ReadOnly Profile As VolatilityProfileBase
        Public ReadOnly TimeInYears As Double
        Public ReadOnly DaysToExpiry As Double
        Public ReadOnly Basis As Decimal?
        Public ReadOnly DeltaWeight As Double = 1.0
        Public ReadOnly VegaWeight As Double = 1.0

        ''' <summary>One day in years, the step of the time greeks.</summary>
        Public Const OneDay As Double = 1.0 / 365.0
        ''' <summary>One volatility point, the step of the volatility greeks.</summary>
        Public Const OneVolPoint As Double = 0.01

        Public Sub New(ByVal marketinfo As MarketInfo, ByVal undmarketinfo As UndMarketInfo, ByVal config As AnalyzerFormConfig)
            Me.Market = marketinfo
            Me.Und = undmarketinfo
            Me.Config = config
            IsOption = marketinfo.CallPut = OptionsMath.CallPutType.Call OrElse marketinfo.CallPut = OptionsMath.CallPutType.Put
            If config IsNot Nothing AndAlso config.ApplyWeight AndAlso undmarketinfo IsNot Nothing AndAlso Not undmarketinfo.IsEmpty AndAlso undmarketinfo.uContract.UserData IsNot Nothing Then
                DeltaWeight = undmarketinfo.uContract.UserData.DeltaWeighting
                VegaWeight = undmarketinfo.uContract.UserData.VegaWeighting
            End If
            If IsOption Then
                Dim p As VolatilityProfileBase = Nothing
                If marketinfo.StrikeCash.HasValue AndAlso undmarketinfo IsNot Nothing AndAlso Not undmarketinfo.IsEmpty AndAlso
                   ReportBase.TryGetAnalysisProfile(marketinfo.Market, config, p) Then
                    Profile = p
                    DaysToExpiry = ReportBase.GetMarketDTE(marketinfo.Market, config, p.Series.Config.DTECalcType)
                    TimeInYears = ReportBase.GetMarketTIY(marketinfo.Market, config, p.Series.Config.DTECalcType)
                    Basis = Price.ToCash(undmarketinfo.uConvDef, undmarketinfo.uConvDef.MinPriceIncrement)
                    IsPriced = True
                End If
            Else
                DaysToExpiry = ReportBase.GetMarketDTE(marketinfo.Market, config)
                IsPriced = marketinfo.Market IsNot Nothing
            End If
        End Sub

        ''' <summary>The what-if adjusted volatility at the strike for this underlying cash; 0 for a future.</summary>
        Public Function Volatility(ByVal undcash As Double) As Double
            If Not IsOption OrElse Not IsPriced Then Return 0
            Return ReportBase.GetVolAdjustedForWhatIf(Profile.VolCalc.GetVolatility(Market.StrikeCash, undcash), Config)
        End Function

        ''' <summary>Cash value of one contract.</summary>
        Public Function Value(ByVal undcash As Double, ByVal vol As Double, Optional ByVal tiyoverride As Double? = Nothing) As Double?
            Return Greek(ModelOutputType.p, undcash, vol, tiyoverride)
        End Function

        ''' <summary>A model output of one contract; for a future the value is the underlying cash and the delta 1.</summary>
        Public Function Greek(ByVal output As ModelOutputType, ByVal undcash As Double, ByVal vol As Double, Optional ByVal tiyoverride As Double? = Nothing) As Double?
            If Not IsPriced Then Return Nothing
            If Not IsOption Then
                Select Case output
                    Case ModelOutputType.p : Return undcash
                    Case ModelOutputType.d : Return 1.0
                    Case Else : Return 0.0
                End Select
            End If
            Dim tiy As Double = Math.Max(If(tiyoverride.HasValue, tiyoverride.Value, TimeInYears), Modeling.TIMEINYEARSMIN)
            Return Profile.Series.Model.GetValue(output, Market.CallPut, undcash, Market.StrikeCash, vol, tiy, Basis)
        End Function

        ''' <summary>Cash value at expiry: the intrinsic value of an option, the underlying cash of a future.</summary>
        Public Function ExpiryValue(ByVal undcash As Double) As Double?
            If Not IsPriced Then Return Nothing
            If Not IsOption Then Return undcash
            If Market.CallPut = OptionsMath.CallPutType.Call Then Return Math.Max(undcash - Market.StrikeCash.Value, 0)
            Return Math.Max(Market.StrikeCash.Value - undcash, 0)
        End Function

        ''' <summary>Delta at expiry: 1 for a call in the money, -1 for a put in the money, else 0; 1 for a future.</summary>
        Public Function ExpiryDelta(ByVal undcash As Double) As Double?
            If Not IsPriced Then Return Nothing
            If Not IsOption Then Return 1.0
            If Market.CallPut = OptionsMath.CallPutType.Call Then Return If(undcash >= Market.StrikeCash.Value, 1.0, 0.0)
            Return If(undcash <= Market.StrikeCash.Value, -1.0, 0.0)
        End Function

        ''' <summary>The strike nearest the underlying cash and its volatility, for the option-equivalent measures.</summary>
        Public Sub GetAtTheMoney(ByVal undcash As Double, ByRef atmstrikecash As Double?, ByRef atmvolatility As Double?)
            atmstrikecash = Nothing
            atmvolatility = Nothing
            If Not IsOption OrElse Not IsPriced Then Return
            atmstrikecash = Profile.Model.GetClosestStrikeCash(undcash)
            If Not atmstrikecash.HasValue Then atmstrikecash = undcash
            atmvolatility = ReportBase.GetVolAdjustedForWhatIf(Profile.VolCalc.GetVolatility(atmstrikecash, undcash), Config)
        End Sub
    End Class

End Namespace
