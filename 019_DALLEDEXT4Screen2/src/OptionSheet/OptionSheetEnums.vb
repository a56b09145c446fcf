Imports System.ComponentModel

Namespace OptionSheet

    ''' <summary>The two volatilities the volatility histogram compares.</summary>
    Public Enum VolatilityHistogramType
        ''' <summary>
        ''' Undefined is 0, the value a field of this enum holds before it is set, and it has no
        ''' Description text.
        ''' </summary>
        Undefined = 0
        <Description("Theoretical Volatility vs Market Volatility")>
        TheoVsMkt = 1
        <Description("Theoretical Volatility vs Settlement Volatility")>
        TheoVsSettle = 2
        <Description("Market Volatility vs Settlement Volatility")>
        MktVsSettle = 3
    End Enum
End Namespace
