Namespace MarketTrader2
    ''' <summary>How a single click on the contract window's price column re-centres the prices.</summary>
    Public Enum ClickPriceCenterMode
        ''' <summary>Scroll to show more prices above or below the clicked price.</summary>
        Price = 0
        ''' <summary>Centre on the market.</summary>
        Market = 1
    End Enum
End Namespace
