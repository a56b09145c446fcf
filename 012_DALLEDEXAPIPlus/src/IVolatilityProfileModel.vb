Imports DALLEDEX.OptionsMath.Util

''' <summary>
''' Pricing and volatility calculations on nullable inputs, returning nullable results.
''' </summary>
Public Interface IVolatilityProfileModel

    Function IsEmpty() As Boolean

    ''' <summary>
    ''' modeloutput selects which result is computed for the given call or put.
    ''' </summary>
    Function GetValue(ByVal modeloutput As ModelOutputType, callput As CallPutType,
futurecash As Double?, strikecash As Double?, volatility As Double?,
Optional ByVal userpriortradedate As Boolean = False) As Double?


    ' # Iterative Option Price Delta, Gamma derivatives
    Function GetIterativeDelta(ByVal callput As CallPutType,
             strikecash As Double?,
                 lowvolatility As Double?, highvolatility As Double?,
                     lowfuturecash As Double?, highfuturecash As Double?,
                         Optional ByVal userpriortradedate As Boolean = False) As Double?

    ' gamma using delta draws function (not percent), and should literally be the iterative slope of delta (it shouldn't retain any original point deltas values)
    Function GetIterativeGamma(ByVal callput As CallPutType,
           futurecash As Double?, strikecash As Double?, strikevolatility As Double?,
               lowvolatility As Double?, highvolatility As Double?,
                   lowfuturecash As Double?, highfuturecash As Double?,
                       Optional ByVal userpriortradedate As Boolean = False) As Double?

    Function GetStraddleCash(ByVal futurecash As Double?, strikecash As Double?, volatility As Double?,
      Optional ByVal userpriortradedate As Boolean = False) As Double?

    ''' <summary>
    ''' Takes the at-the-money strike and volatility as well as the strike's own.
    ''' </summary>
    Function GetOEV(ByVal futurecash As Double?, strikecash As Double?, volatility As Double?,
       atmstrikecash As Double?, atmvolatility As Double?,
       Optional ByVal userpriortradedate As Boolean = False) As Double?

    ' # Option Extrinsic Gamma [OEG]: [2 + (Vega/OEV)] dOEV/dDelta
    Overloads Function GetOEG(ByVal futurecash As Double?, strikecash As Double?, volatility As Double?,
       atmstrikecash As Double?, atmvolatility As Double?,
       Optional ByVal userpriortradedate As Boolean = False) As Double?


    ' Version 2 
    Overloads Function GetOEG(ByVal futurecash As Double?, strikecash As Double?, volatility As Double?,
       atmstrikecash As Double?, atmvolatility As Double?,
       lowvolatility As Double?, highvolatility As Double?,
       lowfuturecash As Double?, highfuturecash As Double?,
       atmLowvolatility As Double?, atmhighvolatility As Double?,
       Optional ByVal userpriortradedate As Boolean = False) As Double?


    ' # Option Extrinsic Theta [OET]: -Vega*vol*0.5*365/tty   in units of Days
    Function GetOET(ByVal futurecash As Double?, strikecash As Double?, volatility As Double?,
       atmstrikecash As Double?, atmvolatility As Double?,
       Optional ByVal userpriortradedate As Boolean = False) As Double?


    Function GetSlopePremium(ByVal futurecash As Double?, strikecash As Double?, volatility As Double?, atmvolatility As Double?,
                                     Optional ByVal userpriortradedate As Boolean = False) As Double?


    ''' <summary>
    ''' Argument order is strike then future, the reverse of the pricing members. Swapping them
    ''' compiles without error.
    ''' </summary>
    Function GetStrikeDistancePercentage(ByVal strikecash As Double?, futurecash As Double?) As Double?


    ''' <summary>
    ''' Same strike-then-future order. cruxvol is the volatility used for the deviation.
    ''' </summary>
    Function GetStrikeStandardDeviation(ByVal strikecash As Double?, futurecash As Double?, cruxvol As Double?) As Double?


    ''' <summary>
    ''' Like GetStrikeStandardDeviation, but it also takes the prior-trade-date flag.
    ''' </summary>
    Function GetStrikeStandardDeviationDTE(ByVal strikecash As Double?, futurecash As Double?, cruxvol As Double?,
                                           Optional ByVal userpriortradedate As Boolean = False) As Double?


    ' ------------------------------------------------------------------------------------------------------
    '  Strike Rent:  presumed annualized cost of buying the asset, 
    '   insurance and storage (based on delta of a rolling protective put given input strikevol which is 
    '   presumed to be the  put strike's vol).   
    '     * The original intent was to be like a "Yield" on the future (like forex deltas or dividends on stocks)
    '     * It turns out that using the IV as a stand in for Protective put strike vols provides a reasonably practical measure
    '       that requires no I/O.  If a profile side vol input is supplied, the strike vol should probably be taken from there
    ' ------------------------------------------------------------------------------------------------------
    Function GetStrikeRent(ByVal strikevolatility As Double?) As Double?


    ''' <summary>
    ''' The call/put overload. The other overload prices from the straddle alone.
    ''' </summary>
    Function GetImpliedVolatility(ByVal callput As CallPutType, futurecash As Double?, strikecash As Double?, straddlecash As Double?,
                                                   Optional ByVal userpriortradedate As Boolean = False) As Double?


    Function GetImpliedVolatility(ByVal futurecash As Double?, strikecash As Double?, straddlecash As Double?,
                                                   Optional ByVal userpriortradedate As Boolean = False) As Double?


    Function GetDaysInAYear() As Integer

    ' If using the profile date (regardless if it is prior day), the time to the selected expiry
    Function GetTimeInYears(Optional ByVal usepriortradedate As Boolean = False) As Double?

    ' days is just years * 365   ' If using the profile date (regardless if it is prior day), the time to the selected expiry
    Function GetTimeInDays(Optional ByVal usepriortradedate As Boolean = False) As Double?

    ''' <summary>
    ''' Snaps a cash price to a strike.
    ''' </summary>
    Function GetClosestStrikeCash(ByVal cash As Double?) As Double?

End Interface
