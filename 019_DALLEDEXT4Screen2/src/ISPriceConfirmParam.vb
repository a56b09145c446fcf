''' <summary>
''' Same as IPriceConfirmParam, but Init takes only optional limit and stop prices.
''' </summary>
Interface ISPriceConfirmParam


    Sub Init(ByVal poLimitPrice As Price?, ByVal poStopPrice As Price?)


    ReadOnly Property LimitPrice As Price?
    ReadOnly Property StopPrice As Price?

End Interface
