Imports System.ComponentModel

' Shared option definitions of DALLEDEX.OptionsMath. This part references no other part, so the
' names that Functions, Models and Util (and the callers in 012 and 019) use live here.

''' <summary>
''' Side of an option: 1 for a call, -1 for a put, 0 when not set. The other names are the ones
''' the callers write for the same three values, plus Call_Put for "both sides".
''' </summary>
Public Enum CallPutType
    <Description("")> Undefined = 0
    Def = 0
    None_ = 0
    None = 0
    Na = 0
    noneselected = 0
    <Description("Call")> [Call] = 1
    Call_ = 1
    <Description("Put")> Put = -1
    Put_ = -1
    <Description("Call/Put")> Call_Put = 2
    All = 2
End Enum

''' <summary>
''' How a rate is quoted. Percent (and Undefined) is taken as already continuous
''' (Functions.ConvertingToCCRate leaves it as it is); the others are converted from their
''' compounding period.
''' </summary>
Public Enum ModelRateType
    <Description("")> Undefined = 0
    <Description("Percent")> Percent = 1
    <Description("Annually")> Annually = 2
    Annual = 2
    <Description("Semi-Annually")> SemiAnnually = 3
    <Description("Quarterly")> Quarterly = 4
    <Description("Monthly")> Monthly = 5
    <Description("Daily")> Daily = 6
End Enum

''' <summary>
''' Pricing model of a series (012 ModelSeriesBase.UpdateModel picks the class).
''' </summary>
Public Enum ModelType
    <Description("")> Undefined = 0
    <Description("CRR Binomial")> OptionBinomialCRR = 1
    CRRBinomial = 1
    CRR = 1
    <Description("Bjerksund-Stensland 1993")> BjerksundStensland93 = 2
    <Description("Eurodollar Black")> EurodollarBlack = 3
    <Description("Bachelier")> Bachelier = 4
    <Description("Black-Scholes-Merton")> BlackScholesMerton = 5
    Black_Scholes = 5
    <Description("Barone-Adesi-Whaley American Approximation")> AmericanApprox = 6
    EBAWAmericanApprox = 6
    <Description("Jump Diffusion Binomial")> JumpDiffusionBinomial = 7
    <Description("DerivaPrice")> DerivaPriceModel = 8
End Enum

''' <summary>
''' Whether a contract is an option (and of which kind) or a future. Util.Modeling.GetFutureOption
''' gives FOP for calls, puts and FOP contracts, OOF for OOF contracts, Future for futures and NONE otherwise; the
''' callers compare it with Option (= FOP) and Future.
''' </summary>
Public Enum FutureOptionType
    <Description("")> NONE = 0
    NotApplicable = 0
    <Description("OOF")> OOF = 1
    <Description("Option")> FOP = 2
    [Option] = 2
    Options = 2
    O = 2
    OptionsOnFutures = 2
    American = 2
    FuturesStyle = 2
    <Description("Future")> Future = 3
    Futures = 3
    FutureType = 3
    FuturesAndCash = 3
End Enum

''' <summary>
''' Local copy of the contract kinds the option math reads. The shared members carry the same
''' numbers as DALLEDEX.ContractType (008), so VB callers pass theirs without a conversion.
''' </summary>
Public Enum ContractType
    Undefined = 0
    Future = 1
    [Call] = 2
    Put = 3
    OOF = 11
    FOP = 12
End Enum

''' <summary>
''' Helpers the models call unqualified (Models.ModelBase imports this module).
''' </summary>
Public Module Econometrics

    ''' <summary>
    ''' Call when the strike is at or above the future, put below it, Undefined when either is
    ''' missing (Util.Modeling.GetCallPutFromATMStrike).
    ''' </summary>
    Public Function GetCallPutFromATMStrike(futurecash As Double?, strikecash As Double?) As CallPutType
        Return Util.Modeling.GetCallPutFromATMStrike(futurecash, strikecash)
    End Function

End Module
