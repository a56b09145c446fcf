' Adapts a volatility profile to the option pricing calls of its series model.
' VolatilityProfileModel takes a profile that has a contract expiry. It works out the time to
' expiry and the cash value of the underlying's minimum price increment, then passes both with the
' caller's inputs to moProfile.Series.Model; when a call throws, it traces the error and returns
' Nothing. VolatilityProfileModelEmpty answers the same interface with Nothing or zero for
' profiles without an expiry, and IsEmpty tells the two apart. VolatilityProfileAuto fills itself
' from contract skew messages: it turns base knots into clamped VolatilityItems, sets the ATM
' snapshot and reference cash, loads the knots into its calculator and picks interpolation
' settings by knot count. Its CreateModel builds a VolatilityProfileModel over itself.
Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.OptionsMath.Models
Imports System.Math
Imports T4.Trading.OrderBookRouter



''' <summary>
''' The series model is looked up through the profile on every call and is not cached here. Only the
''' expiry and the price increment are fixed at construction.
''' </summary>
Public Class VolatilityProfileModel
    Implements IVolatilityProfileModel

    ''' <summary>
    ''' Set once in the constructor; after construction succeeds it is never Nothing.
    ''' </summary>
    Private moProfile As VolatilityProfileBase

    ''' <summary>
    ''' Filled by the profile's TryGetContractExpiry in the constructor. GetTimeInYears and
    ''' GetTimeInDays read its first strike's market, and GetClosestStrikeCash searches its strike
    ''' groups.
    ''' </summary>
    Private moContractExpiry As ContractExpiry

    ''' <summary>
    ''' Passed as the last fixed argument to most model calls. It stays Nothing when the profile has
    ''' no underlying market, and the model then receives Nothing.
    ''' </summary>
    Private mdecUndMinPriceIncrementCash As Decimal? = Nothing

    ''' <summary>
    ''' Protected Friend, so it is built from within the assembly or a derived class, as
    ''' VolatilityProfileAuto.CreateModel does. Construction fails unless the profile can supply a
    ''' contract expiry, which is why expiry-less profiles need VolatilityProfileModelEmpty.
    ''' </summary>
    Protected Friend Sub New(ByVal profile As VolatilityProfileBase)
        moProfile = profile
        ' Checked before the expiry lookup, because that lookup goes through moProfile and would
        ' otherwise fail on a Nothing profile.
        If profile Is Nothing Then Throw New Exception("VolatilityProfileModel::New Profile cannot be empty.")
        If moProfile.TryGetContractExpiry(moContractExpiry) = False Then Throw New Exception("VolatilityProfileModel::New Use VolatilityProfileModelEmpty when no contract expiry exists.")

        Dim und As Market = Nothing
        ' A missing underlying market is not an error here; the increment simply stays Nothing.
        If moProfile.TryGetUnderlyingMarket(und) Then
            ' Converts one MinPriceIncrement of the underlying into cash, so the model works in
            ' the same cash units as the strike and future arguments.
            mdecUndMinPriceIncrementCash = Price.ToCash(und, und.MinPriceIncrement)
        End If
    End Sub

    ''' <summary>
    ''' Always False for this class; VolatilityProfileModelEmpty returns True, so callers can branch
    ''' before pricing.
    ''' </summary>
    Public Function IsEmpty() As Boolean Implements IVolatilityProfileModel.IsEmpty
        Return False
    End Function
    ''' <summary>
    ''' Which quantity comes back is selected by modeloutput and computed by the series model. This
    ''' wrapper only adds the time in years and the price increment. A Nothing result can mean the
    ''' model failed or the model itself returned Nothing.
    ''' </summary>
    Public Function GetValue(modeloutput As DALLEDEX.OptionsMath.Util.ModelOutputType, callput As CallPutType, futurecash As Double?, strikecash As Double?, volatility As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetValue
        ' Default result, kept if anything in the Try block throws.
        GetValue = Nothing
        Try
            ' GetTimeInYears runs inside the Try, so a failure while working out expiry time is
            ' also caught, traced and turned into Nothing.
            GetValue = moProfile.Series.Model.GetValue(modeloutput, callput, futurecash, strikecash, volatility, GetTimeInYears(userpriortradedate), mdecUndMinPriceIncrementCash)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetValue Error:{0}", ex.ToString, "Error"))
        End Try
    End Function
    ''' <summary>
    ''' The low and high volatility and future bounds go to the model unchanged. Time and increment
    ''' are placed between the strike and those bounds to match the model's parameter order.
    ''' </summary>
    Public Function GetIterativeDelta(callput As CallPutType, strikecash As Double?, lowvolatility As Double?, highvolatility As Double?, lowfuturecash As Double?, highfuturecash As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetIterativeDelta
        GetIterativeDelta = Nothing
        Try
            GetIterativeDelta = moProfile.Series.Model.GetIterativeDelta(callput, strikecash, GetTimeInYears(userpriortradedate), mdecUndMinPriceIncrementCash, lowvolatility, highvolatility, lowfuturecash, highfuturecash)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetIterativeDelta Error:{0}", ex.ToString, "Error"))
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as GetIterativeDelta, but it also forwards the current future price and the
    ''' strike's own volatility ahead of time and increment.
    ''' </summary>
    Public Function GetIterativeGamma(callput As CallPutType, futurecash As Double?, strikecash As Double?, strikevolatility As Double?, lowvolatility As Double?, highvolatility As Double?, lowfuturecash As Double?, highfuturecash As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetIterativeGamma
        GetIterativeGamma = Nothing
        Try
            GetIterativeGamma = moProfile.Series.Model.GetIterativeGamma(callput, futurecash, strikecash, strikevolatility, GetTimeInYears(userpriortradedate), mdecUndMinPriceIncrementCash, lowvolatility, highvolatility, lowfuturecash, highfuturecash)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetIterativeGamma Error:{0}", ex.ToString, "Error"))
        End Try
    End Function
    ''' <summary>
    ''' Forwards future, strike and volatility plus time in years and the increment; any error
    ''' yields Nothing.
    ''' </summary>
    Public Function GetStraddleCash(futurecash As Double?, strikecash As Double?, volatility As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetStraddleCash
        GetStraddleCash = Nothing
        Try
            GetStraddleCash = moProfile.Series.Model.GetStraddleCash(futurecash, strikecash, volatility, GetTimeInYears(userpriortradedate), mdecUndMinPriceIncrementCash)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetStraddleCash Error:{0}", ex.ToString, "Error"))
        End Try
    End Function
    ''' <summary>
    ''' The ATM strike and ATM volatility are forwarded alongside the strike's own values; the
    ''' result is whatever the model returns.
    ''' </summary>
    Public Function GetOEV(futurecash As Double?, strikecash As Double?, volatility As Double?, atmstrikecash As Double?, atmvolatility As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetOEV
        GetOEV = Nothing
        Try
            GetOEV = moProfile.Series.Model.GetOEV(futurecash, strikecash, volatility, atmstrikecash, atmvolatility, GetTimeInYears(userpriortradedate), mdecUndMinPriceIncrementCash)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetOEV Error:{0}", ex.ToString, "Error"))
        End Try
    End Function
    ''' <summary>
    ''' Shorter GetOEG overload without bounds; the model receives time and increment as its last
    ''' arguments.
    ''' </summary>
    Public Function GetOEG(futurecash As Double?, strikecash As Double?, volatility As Double?, atmstrikecash As Double?, atmvolatility As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetOEG
        GetOEG = Nothing
        Try
            GetOEG = moProfile.Series.Model.GetOEG(futurecash, strikecash, volatility, atmstrikecash, atmvolatility, GetTimeInYears(userpriortradedate), mdecUndMinPriceIncrementCash)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetOEG Error:{0}", ex.ToString, "Error"))
        End Try
    End Function
    ''' <summary>
    ''' Overload that adds low/high volatility, low/high future and ATM low/high volatility bounds.
    ''' In the model call these follow time and increment, in the same order as the parameters here.
    ''' </summary>
    Public Function GetOEG(futurecash As Double?, strikecash As Double?, volatility As Double?, atmstrikecash As Double?, atmvolatility As Double?, lowvolatility As Double?, highvolatility As Double?, lowfuturecash As Double?, highfuturecash As Double?, atmlowvolatility As Double?, atmhighvolatility As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetOEG
        GetOEG = Nothing
        Try
            GetOEG = moProfile.Series.Model.GetOEG(futurecash, strikecash, volatility, atmstrikecash, atmvolatility, GetTimeInYears(userpriortradedate), mdecUndMinPriceIncrementCash, lowvolatility, highvolatility, lowfuturecash, highfuturecash, atmlowvolatility, atmhighvolatility)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetOEG Error:{0}", ex.ToString, "Error"))
        End Try
    End Function
    ''' <summary>
    ''' Same argument shape as GetOEV and the short GetOEG, forwarded to the model's GetOET.
    ''' </summary>
    Public Function GetOET(futurecash As Double?, strikecash As Double?, volatility As Double?, atmstrikecash As Double?, atmvolatility As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetOET
        GetOET = Nothing
        Try
            GetOET = moProfile.Series.Model.GetOET(futurecash, strikecash, volatility, atmstrikecash, atmvolatility, GetTimeInYears(userpriortradedate), mdecUndMinPriceIncrementCash)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetOET Error:{0}", ex.ToString, "Error"))
        End Try
    End Function
    ''' <summary>
    ''' Needs only the ATM volatility, not the ATM strike, together with time and increment.
    ''' </summary>
    Public Function GetSlopePremium(futurecash As Double?, strikecash As Double?, volatility As Double?, atmvolatility As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetSlopePremium
        GetSlopePremium = Nothing
        Try
            GetSlopePremium = moProfile.Series.Model.GetSlopePremium(futurecash, strikecash, volatility, atmvolatility, GetTimeInYears(userpriortradedate), mdecUndMinPriceIncrementCash)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetSlopePremium Error:{0}", ex.ToString, "Error"))
        End Try
    End Function
    ''' <summary>
    ''' Neither time nor increment is passed, so the result depends only on the strike and future
    ''' cash as the model computes it. The argument order is strike first, then future.
    ''' </summary>
    Public Function GetStrikeDistancePercentage(strikecash As Double?, futurecash As Double?) As Double? Implements IVolatilityProfileModel.GetStrikeDistancePercentage
        GetStrikeDistancePercentage = Nothing
        Try
            GetStrikeDistancePercentage = moProfile.Series.Model.GetStrikeDistancePercentage(strikecash, futurecash)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetStrikeDistancePercentage Error:{0}", ex.ToString, "Error"))
        End Try
    End Function
    ''' <summary>
    ''' Adds a volatility to the strike and future but supplies no time to expiry; the DTE variant
    ''' below adds time.
    ''' </summary>
    Public Function GetStrikeStandardDeviation(strikecash As Double?, futurecash As Double?, cruxvol As Double?) As Double? Implements IVolatilityProfileModel.GetStrikeStandardDeviation
        GetStrikeStandardDeviation = Nothing
        Try
            GetStrikeStandardDeviation = moProfile.Series.Model.GetStrikeStandardDeviation(strikecash, futurecash, cruxvol)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetStrikeStandardDeviation Error:{0}", ex.ToString, "Error"))
        End Try
    End Function

    ''' <summary>
    ''' Gives the model time as days plus the days-per-year count from the series' DTE calculation
    ''' type, rather than a single year fraction.
    ''' </summary>
    Public Function GetStrikeStandardDeviationDTE(strikecash As Double?, futurecash As Double?, cruxvol As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetStrikeStandardDeviationDTE
        GetStrikeStandardDeviationDTE = Nothing
        Try
            GetStrikeStandardDeviationDTE = moProfile.Series.Model.GetStrikeStandardDeviationDTE(strikecash, futurecash, GetTimeInDays(userpriortradedate), GetDaysInAYear, cruxvol)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetStrikeStandardDeviationDTE Error:{0}", ex.ToString, "Error"))
        End Try
    End Function

    ''' <summary>
    ''' Only the strike volatility is forwarded; no time or increment is involved.
    ''' </summary>
    Public Function GetStrikeRent(strikevolatility As Double?) As Double? Implements IVolatilityProfileModel.GetStrikeRent
        GetStrikeRent = Nothing
        Try
            GetStrikeRent = moProfile.Series.Model.GetStrikeRent(strikevolatility)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetStrikeRent Error:{0}", ex.ToString, "Error"))
        End Try
    End Function

    ''' <summary>
    ''' Solves a volatility from a straddle cash price for the given call/put side. Time is inserted
    ''' before straddlecash in the model call.
    ''' </summary>
    Public Function GetImpliedVolatility(callput As CallPutType, futurecash As Double?, strikecash As Double?, straddlecash As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetImpliedVolatility
        GetImpliedVolatility = Nothing
        Try
            GetImpliedVolatility = moProfile.Series.Model.GetImpliedVolatility(callput, futurecash, strikecash, GetTimeInYears(userpriortradedate), straddlecash, mdecUndMinPriceIncrementCash)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetImpliedVolatility Error:{0}", ex.ToString, "Error"))
        End Try
    End Function

    ''' <summary>
    ''' Overload without callput; the model is asked for the implied volatility from strike, future,
    ''' time and straddle cash alone.
    ''' </summary>
    Public Function GetImpliedVolatility(futurecash As Double?, strikecash As Double?, straddlecash As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetImpliedVolatility
        GetImpliedVolatility = Nothing
        Try
            GetImpliedVolatility = moProfile.Series.Model.GetImpliedVolatility(futurecash, strikecash, GetTimeInYears(userpriortradedate), straddlecash, mdecUndMinPriceIncrementCash)
        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityModelHelper::GetImpliedVolatility Error:{0}", ex.ToString, "Error"))
        End Try
    End Function

    ''' <summary>
    ''' Not wrapped in Try, so an exception from the series lookup or TIY reaches the caller.
    ''' </summary>
    Public Function GetDaysInAYear() As Integer Implements IVolatilityProfileModel.GetDaysInAYear
        Return TIY.GetDaysInAYear(moProfile.Series.Config.DTECalcType)
    End Function

    ''' <summary>
    ''' Manual DTE is used only when current-date time is requested. With usepriortradedate True,
    ''' the market-based calculation is always used even if manual DTE is allowed. Example: if
    ''' ManualDTE is 30 and TIY reports 365 days, the result is 30/365 ≈ 0.0822.
    ''' </summary>
    Public Function GetTimeInYears(Optional usepriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetTimeInYears
        GetTimeInYears = Nothing
        If usepriortradedate = False AndAlso moProfile.Config.AllowManualDTE Then
            GetTimeInYears = moProfile.Config.ManualDTE / TIY.GetDaysInAYear(moProfile.Series.Config.DTECalcType)
        Else
            GetTimeInYears = TIY.GetTimeInYears(moContractExpiry.GetFirstStrike.CallOrPutMarket, moProfile.Series.Config.ExpiryDateType, moProfile.Series.Config.AdjustDTE, moProfile.Series.Config.DTECalcType, usepriortradedate)
        End If

        ' The floor keeps the time strictly positive for the model. For example, -0.01 or 0
        ' becomes 0.00000001, while a Nothing result stays Nothing.
        If GetTimeInYears.HasValue Then GetTimeInYears = Max(GetTimeInYears.Value, 0.00000001)
    End Function

    ''' <summary>
    ''' Unlike GetTimeInYears, manual DTE is returned whenever AllowManualDTE is set, whatever
    ''' usepriortradedate says.
    ''' </summary>
    Public Function GetTimeInDays(Optional ByVal usepriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetTimeInDays
        GetTimeInDays = Nothing
        If moProfile.Config.AllowManualDTE Then
            GetTimeInDays = moProfile.Config.ManualDTE
        Else
            GetTimeInDays = TIY.GetTimeInDays(moContractExpiry.GetFirstStrike.CallOrPutMarket, moProfile.Series.Config.ExpiryDateType, moProfile.Series.Config.AdjustDTE, moProfile.Series.Config.DTECalcType, usepriortradedate)
        End If

        ' Same 0.00000001 floor as GetTimeInYears, applied here in days.
        If GetTimeInDays.HasValue Then GetTimeInDays = Max(GetTimeInDays.Value, 0.00000001)
    End Function


    ''' <summary>
    ''' Returns the strike cash of the group that the expiry reports as closest, or Nothing if it
    ''' reports none. There is no Try, so exceptions from the lookup reach the caller.
    ''' </summary>
    Public Function GetClosestStrikeCash(cash As Double?) As Double? Implements IVolatilityProfileModel.GetClosestStrikeCash
        GetClosestStrikeCash = Nothing

        Dim sn As ContractExpiryStrike = moContractExpiry.GetClosestStrikeGroup(cash)
        If sn IsNot Nothing Then
            GetClosestStrikeCash = sn.StrikeCash
        End If
    End Function
End Class


''' <summary>
''' Used where a profile has no contract expiry. Every method returns Nothing, so callers get no
''' values instead of an exception, and IsEmpty is True.
''' </summary>
Public Class VolatilityProfileModelEmpty
    Implements IVolatilityProfileModel
    Protected Friend Sub New()
    End Sub

    Public Function IsEmpty() As Boolean Implements IVolatilityProfileModel.IsEmpty
        Return True
    End Function

    Public Function GetDaysInAYear() As Integer Implements IVolatilityProfileModel.GetDaysInAYear
        ' Nothing converts to 0 for an Integer, so a caller dividing by this value must check
        ' IsEmpty first.
        Return Nothing
    End Function

    Public Overloads Function GetImpliedVolatility(futurecash As Double?, strikecash As Double?, straddlecash As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetImpliedVolatility
        Return Nothing
    End Function

    Public Overloads Function GetImpliedVolatility(callput As CallPutType, futurecash As Double?, strikecash As Double?, straddlecash As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetImpliedVolatility
        Return Nothing
    End Function

    Public Function GetIterativeDelta(callput As CallPutType, strikecash As Double?, lowvolatility As Double?, highvolatility As Double?, lowfuturecash As Double?, highfuturecash As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetIterativeDelta
        Return Nothing
    End Function

    Public Function GetIterativeGamma(callput As CallPutType, futurecash As Double?, strikecash As Double?, strikevolatility As Double?, lowvolatility As Double?, highvolatility As Double?, lowfuturecash As Double?, highfuturecash As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetIterativeGamma
        Return Nothing
    End Function

    Public Function GetOEG(futurecash As Double?, strikecash As Double?, volatility As Double?, atmstrikecash As Double?, atmvolatility As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetOEG
        Return Nothing
    End Function
    Public Function GetOEG(futurecash As Double?, strikecash As Double?, volatility As Double?, atmstrikecash As Double?, atmvolatility As Double?, lowvolatility As Double?, highvolatility As Double?, lowfuturecash As Double?, highfuturecash As Double?, atmlowvolatility As Double?, atmhighvolatility As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetOEG
        Return Nothing
    End Function

    Public Function GetOET(futurecash As Double?, strikecash As Double?, volatility As Double?, atmstrikecash As Double?, atmvolatility As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetOET
        Return Nothing
    End Function

    Public Function GetOEV(futurecash As Double?, strikecash As Double?, volatility As Double?, atmstrikecash As Double?, atmvolatility As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetOEV
        Return Nothing
    End Function

    Public Function GetSlopePremium(futurecash As Double?, strikecash As Double?, volatility As Double?, atmvolatility As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetSlopePremium
        Return Nothing
    End Function

    Public Function GetStraddleCash(futurecash As Double?, strikecash As Double?, volatility As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetStraddleCash
        Return Nothing
    End Function

    Public Function GetStrikeDistancePercentage(strikecash As Double?, futurecash As Double?) As Double? Implements IVolatilityProfileModel.GetStrikeDistancePercentage
        Return Nothing
    End Function

    Public Function GetStrikeStandardDeviation(strikecash As Double?, futurecash As Double?, cruxvol As Double?) As Double? Implements IVolatilityProfileModel.GetStrikeStandardDeviation
        Return Nothing
    End Function
    Public Function GetStrikeStandardDeviationDTE(strikecash As Double?, futurecash As Double?, cruxvol As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetStrikeStandardDeviationDTE
        Return Nothing
    End Function

    Public Function GetStrikeRent(strikevolatility As Double?) As Double? Implements IVolatilityProfileModel.GetStrikeRent
        Return Nothing
    End Function

    Public Function GetTimeInDays(Optional usepriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetTimeInDays
        Return Nothing
    End Function

    Public Function GetTimeInYears(Optional usepriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetTimeInYears
        Return Nothing
    End Function

    Public Function GetValue(modeloutput As DALLEDEX.OptionsMath.Util.ModelOutputType, callput As CallPutType, futurecash As Double?, strikecash As Double?, volatility As Double?, Optional userpriortradedate As Boolean = False) As Double? Implements IVolatilityProfileModel.GetValue
        Return Nothing
    End Function

    Public Function GetClosestStrikeCash(cash As Double?) As Double? Implements IVolatilityProfileModel.GetClosestStrikeCash
        ' Assigning Nothing to the function name gives the same result as Return Nothing in the
        ' other methods.
        GetClosestStrikeCash = Nothing
    End Function


End Class
''' <summary>
''' Immutable class for storing volatility profile draw item. 
''' </summary>
''' <remarks></remarks>
Public Class VolatilityItem
    ''' <summary>
    ''' Both fields are ReadOnly and assigned only in the constructor, so an item never changes
    ''' after it is created.
    ''' </summary>
    Public ReadOnly StrikeCash As Double
    Public ReadOnly Volatility As Double

    ''' <summary>
    ''' Both inputs are required, and Nothing throws. Strike cash is stored as given, but volatility
    ''' is clamped into the Min/Max range. For example, 0 becomes 0.0001, 12000 becomes 9999.9999,
    ''' and 0.25 is kept.
    ''' </summary>
    Public Sub New(strikecash As Double?, volatility As Double?)
        If strikecash Is Nothing Then Throw New Exception("VolatilityItem::New StrikeTicks cannot be empty.")
        If volatility Is Nothing Then Throw New Exception("VolatilityItem::New Invalid cannot be empty.")

        Me.StrikeCash = CDbl(strikecash)
        Me.Volatility = Min(Max(CDbl(volatility), VolatilityItem.MinVolatility), VolatilityItem.MaxVolatility)
    End Sub

    ''' <summary>
    ''' Bounds for the constructor's clamp. Max is applied before Min, so the stored value always
    ''' lies between these two constants.
    ''' </summary>
    Public Const MinVolatility As Double = 0.0001
    Public Const MaxVolatility As Double = 9999.9999
End Class

''' <summary>
''' Profile fed from contract skew messages. It always reports itself configured and non-empty,
''' cannot be marked deleted, and its Save does nothing.
''' </summary>
Public Class VolatilityProfileAuto
    Inherits VolatilityProfileBase

    ''' <summary>
    ''' FloatRate and MaxCurves are set after the base constructor runs, so they replace whatever
    ''' the base set. SetContractSkewData may later change MaxCurves when more than one knot is
    ''' loaded.
    ''' </summary>
    Protected Friend Sub New(series As ModelSeriesBase, ByVal expirydate As Integer)
        MyBase.New(series, expirydate)
        Config.FloatRate = 0.0D
        Config.MaxCurves = 6
    End Sub

    Public Overrides ReadOnly Property IsConfigured As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property IsEmpty As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The getter is fixed at Not_Deleted and the setter discards its value, so assigning Deleted
    ''' has no effect.
    ''' </summary>
    Public Overrides Property Deleted As Deleted
        Get
            Return Messages.Deleted.Not_Deleted
        End Get
        Set(value As Deleted)

        End Set
    End Property

    ''' <summary>
    ''' Empty override, so calling Save on this profile writes nothing.
    ''' </summary>
    Public Overrides Sub Save()
    End Sub

    ''' <summary>
    ''' A Nothing message is ignored. Any other message is wrapped in ContractSkewData and applied
    ''' through SetContractSkewData.
    ''' </summary>
    Public Overrides Sub ProcessContractSkewExpiry(poMessage As Messages.MsgContractSkew2.Expiry)
        If poMessage Is Nothing = False Then
            Dim objConsolidatedExpiry As New ContractSkewData(poMessage)

            SetContractSkewData(objConsolidatedExpiry)
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the profile from one skew data set. It clears the snapshot and the calculator's
    ''' knots and interpolants first, so nothing from an earlier message survives, then loads the
    ''' new values. Any exception is traced and swallowed, which can leave the profile cleared but
    ''' only partly rebuilt.
    ''' </summary>
    Public Sub SetContractSkewData(data As ContractSkewData)
        Try
            If data Is Nothing = False Then
                ClearSnapshot()
                VolCalc.ClearKnotsAndInterpolants()

                Dim knots = New List(Of VolatilityItem)
                ' Each BaseKnots entry becomes a VolatilityItem, with the key as strike cash and
                ' the value as volatility, so out-of-range volatilities are clamped here. A
                ' Nothing key or value throws and ends the rebuild through the Catch.
                For Each kvp In data.BaseKnots
                    knots.Add(New VolatilityItem(kvp.Key, kvp.Value))
                Next

                ' The ATM snapshot is set before the knots are loaded. Its settlement argument is
                ' read from Snapshot after ClearSnapshot has run.
                SetATMSnapshot(data.UnderlyingCash, Snapshot.UnderlyingSettlementCash, data.TimeInYears)
                Config.ReferenceCash = data.UnderlyingCash

                ' The interpolation settings below are chosen after loading, from the knot count
                ' in Config.
                VolCalc.SetKnots(knots)
                ' With a single knot, cubic interpolation is used and MaxCurves keeps its current
                ' value.
                If Config.Knots.Count = 1 Then
                    Config.KnotInterpolationMethod = KnotInterpolationMethodType.Cubic

                    Config.KnotCreateMethod = KnotCreateMethodType.Manual
                Else
                    Config.KnotInterpolationMethod = KnotInterpolationMethodType.QuarticCubic
                    Config.KnotCreateMethod = KnotCreateMethodType.Manual
                    ' CInt rounds to the nearest integer, with ties to even, and does not
                    ' truncate. For example, 12 knots give 2.4, so 2 curves; 13 give 2.6, so 3; 2
                    ' knots give 0.4, so 0, which the next line raises to 1; 200 knots give 40,
                    ' which is capped at 25.
                    Dim curves As Integer = CInt(Config.Knots.Count * 0.2)
                    Config.MaxCurves = Min(Max(curves, 1), 25)
                End If

            End If

        Catch ex As Exception
            Trace.WriteLine(String.Format("VolatilityProfileAuto::SetContractSkewData Error:{0}", ex.ToString, "Error"))
        End Try
    End Sub

    Protected Overrides Function CreateVolatilityCalculator() As VolCalculatorBase
        Return Vol.CreateVolCalculator(Me)
    End Function

    ''' <summary>
    ''' Always builds the full model, never the empty one. VolatilityProfileModel's constructor
    ''' throws if this profile cannot supply a contract expiry.
    ''' </summary>
    Protected Overrides Function CreateModel() As IVolatilityProfileModel
        Return New VolatilityProfileModel(Me)
    End Function
End Class
