Imports System.Runtime.CompilerServices

''' <summary>A price as a count of the market's price increments (ticks), as the DDE *_TICKS items give it.</summary>
Public Module PriceTicks

    <Extension()>
    Public Function ToTicks(ByVal poPrice As Price, ByVal poMarket As Price.IMarketConversion) As Decimal
        Return poPrice.ToIncrements(poMarket)
    End Function

End Module
