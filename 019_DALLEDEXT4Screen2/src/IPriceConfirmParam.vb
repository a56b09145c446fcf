''' <summary>
''' Price confirmation parameters: Init takes a market conversion, optional limit and stop prices
''' and a side, which are then read back.
''' </summary>
Interface IPriceConfirmParam


    Sub Init(ByVal poMarket As Price.IMarketConversion, ByVal poLimitPrice As Price?, ByVal poStopPrice As Price?, ByVal peBuySell As BuySell)


    ReadOnly Property LimitPrice As Price?
    ReadOnly Property StopPrice As Price?
    ReadOnly Property BuySell As BuySell
End Interface
