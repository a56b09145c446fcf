Namespace QuoteBoard

    ''' <summary>
    ''' Positions of the values in a quote board row (MarketGridRow.ToArray). The grid columns are
    ''' named after these members; the row keeps its MarketGridRow at Row (2), the MarketItem of the
    ''' Market column at Market (6) and its group number at GroupIndex (42).
    ''' </summary>
    Public Enum MColDataIndex As Integer
        ''' <summary>
        ''' The grid finds rows by this position (InitGrid sets it as the find index), so AddRow
        ''' with a UniqueID already on the board rewrites that row instead of adding a second one;
        ''' RefreshMarketGridRow and ReindexRows rely on this.
        ''' </summary>
        UniqueID = 0
        ''' <summary>
        ''' ReindexRows numbers the current tab's visible rows 0, 1, 2… in the order they are shown,
        ''' and the grid sorts this column ascending, so the user's order survives a reload.
        ''' </summary>
        Index = 1
        ''' <summary>
        ''' The commands file reads this slot with the literal 2 (moMouseRow(2)), so moving Row to
        ''' another value breaks the context menu unless that literal moves with it.
        ''' </summary>
        Row = 2
        Exchange = 3
        Contract = 4
        ProductExpiryDate = 5
        ''' <summary>
        ''' The editor for this column is filled with a MarketItem for each market of the row's
        ''' contract. Committing a different market replaces the whole row and keeps its group,
        ''' Index, Volume and tab.
        ''' </summary>
        Market = 6
        MarketMode = 7
        ''' <summary>
        ''' Along with NetChangePercent, this column's text takes the colour of the market's trade
        ''' NetChangeColor in CustomCellStyle.
        ''' </summary>
        NetChange = 8
        Range = 9
        History = 10
        ''' <summary>
        ''' CustomCellStyle gives LastTradePrice, LastTradeVolume and TotalTradedVolume one shared
        ''' trade highlight when the row is selected but not focused.
        ''' </summary>
        LastTradePrice = 11
        LastTradeVolume = 12
        ''' <summary>
        ''' Each of the four best bid and offer price and volume columns gets its own highlight
        ''' background when the row is selected but not focused.
        ''' </summary>
        BestBidPrice = 13
        ''' <summary>
        ''' A committed edit here sets the row's Volume through CInt and then rewrites the row. A
        ''' Nothing value leaves the volume as it was.
        ''' </summary>
        BestBidVolume = 14
        BestOfferPrice = 15
        BestOfferVolume = 16
        LastSettlement = 17
        Currency = 18
        ExpiryDate = 19
        ''' <summary>
        ''' Open, High, Low and the columns after them take no special styling or editing in the
        ''' grid's handlers.
        ''' </summary>
        Open = 20
        High = 21
        Low = 22
        TotalTradedVolume = 23
        Volume = 24
        LastTradingDate = 25
        DelistDate = 26
        TradeDate = 27
        OpenInterest = 28
        ClearedVolume = 29
        VWAP = 30
        NetChangePercent = 31
        LastSettlementTicks = 32
        LastSettlementDecimal = 33
        Numerator = 34
        Denominator = 35
        PriceCode = 36
        ExchangeID = 37
        ContractID = 38
        MarketID = 39
        UnderlyingMarketID = 40
        StrategyType = 41
        ''' <summary>
        ''' UpdateTabState finds this column by the member's name (GroupIndex.ToString), so renaming
        ''' the member loses the tab's grouped state.
        ''' </summary>
        GroupIndex = 42
        NetPosition = 43
        WorkingBuys = 44
        WorkingSells = 45
        PullWorking = 46
        Flatten = 47
        NetChangeHeld = 48
        NetChangeHeldPercent = 49
        NetChangeSession = 50
        NetChangeSessionPercent = 51
        HeldSettlementTicks = 52
        HeldSettlementDecimal = 53
        SessionSettlementTicks = 54
        SessionSettlementDecimal = 55
        SessionSettlementAllFormats = 56
        HeldSettlement = 57
        SessionSettlement = 58
        SettlementChange = 59
        SettlementChangePercent = 60
        StrikeDetails = 61
        StrikePriceValue = 62
        ''' <summary>
        ''' A committed edit reloads the row. An Undefined continuation type reloads the plain
        ''' market, and any other type reloads a continuation row whose market follows the settings.
        ''' </summary>
        ContinuationSettings = 63
        LastSettlementNetChange = 64
        LastSettlementNetChangePercent = 65
        BestBidNetChange = 66
        BestBidNetChangePercent = 67
        BestOfferNetChange = 68
        BestOfferNetChangePercent = 69
        LastTradeNetChange = 70
        LastTradeNetChangePercent = 71
    End Enum

    ''' <summary>
    ''' The data index each quote board column reads: the same positions as MColDataIndex.
    ''' </summary>
    Public Enum MColIndex As Integer
        ''' <summary>
        ''' Each member takes its value from the MColDataIndex member of the same name, so a column
        ''' index always equals its data index, and changing a value there moves both.
        ''' </summary>
        UniqueID = MColDataIndex.UniqueID
        Index = MColDataIndex.Index
        Row = MColDataIndex.Row
        Exchange = MColDataIndex.Exchange
        Contract = MColDataIndex.Contract
        ProductExpiryDate = MColDataIndex.ProductExpiryDate
        Market = MColDataIndex.Market
        MarketMode = MColDataIndex.MarketMode
        NetChange = MColDataIndex.NetChange
        Range = MColDataIndex.Range
        History = MColDataIndex.History
        LastTradePrice = MColDataIndex.LastTradePrice
        LastTradeVolume = MColDataIndex.LastTradeVolume
        BestBidPrice = MColDataIndex.BestBidPrice
        BestBidVolume = MColDataIndex.BestBidVolume
        BestOfferPrice = MColDataIndex.BestOfferPrice
        BestOfferVolume = MColDataIndex.BestOfferVolume
        LastSettlement = MColDataIndex.LastSettlement
        Currency = MColDataIndex.Currency
        ExpiryDate = MColDataIndex.ExpiryDate
        Open = MColDataIndex.Open
        High = MColDataIndex.High
        Low = MColDataIndex.Low
        TotalTradedVolume = MColDataIndex.TotalTradedVolume
        Volume = MColDataIndex.Volume
        LastTradingDate = MColDataIndex.LastTradingDate
        DelistDate = MColDataIndex.DelistDate
        TradeDate = MColDataIndex.TradeDate
        OpenInterest = MColDataIndex.OpenInterest
        ClearedVolume = MColDataIndex.ClearedVolume
        VWAP = MColDataIndex.VWAP
        NetChangePercent = MColDataIndex.NetChangePercent
        LastSettlementTicks = MColDataIndex.LastSettlementTicks
        LastSettlementDecimal = MColDataIndex.LastSettlementDecimal
        Numerator = MColDataIndex.Numerator
        Denominator = MColDataIndex.Denominator
        PriceCode = MColDataIndex.PriceCode
        ExchangeID = MColDataIndex.ExchangeID
        ContractID = MColDataIndex.ContractID
        MarketID = MColDataIndex.MarketID
        UnderlyingMarketID = MColDataIndex.UnderlyingMarketID
        StrategyType = MColDataIndex.StrategyType
        GroupIndex = MColDataIndex.GroupIndex
        NetPosition = MColDataIndex.NetPosition
        WorkingBuys = MColDataIndex.WorkingBuys
        WorkingSells = MColDataIndex.WorkingSells
        PullWorking = MColDataIndex.PullWorking
        Flatten = MColDataIndex.Flatten
        NetChangeHeld = MColDataIndex.NetChangeHeld
        NetChangeHeldPercent = MColDataIndex.NetChangeHeldPercent
        NetChangeSession = MColDataIndex.NetChangeSession
        NetChangeSessionPercent = MColDataIndex.NetChangeSessionPercent
        HeldSettlementTicks = MColDataIndex.HeldSettlementTicks
        HeldSettlementDecimal = MColDataIndex.HeldSettlementDecimal
        SessionSettlementTicks = MColDataIndex.SessionSettlementTicks
        SessionSettlementDecimal = MColDataIndex.SessionSettlementDecimal
        SessionSettlementAllFormats = MColDataIndex.SessionSettlementAllFormats
        HeldSettlement = MColDataIndex.HeldSettlement
        SessionSettlement = MColDataIndex.SessionSettlement
        SettlementChange = MColDataIndex.SettlementChange
        SettlementChangePercent = MColDataIndex.SettlementChangePercent
        StrikeDetails = MColDataIndex.StrikeDetails
        StrikePriceValue = MColDataIndex.StrikePriceValue
        ContinuationSettings = MColDataIndex.ContinuationSettings
        LastSettlementNetChange = MColDataIndex.LastSettlementNetChange
        LastSettlementNetChangePercent = MColDataIndex.LastSettlementNetChangePercent
        BestBidNetChange = MColDataIndex.BestBidNetChange
        BestBidNetChangePercent = MColDataIndex.BestBidNetChangePercent
        BestOfferNetChange = MColDataIndex.BestOfferNetChange
        BestOfferNetChangePercent = MColDataIndex.BestOfferNetChangePercent
        LastTradeNetChange = MColDataIndex.LastTradeNetChange
        LastTradeNetChangePercent = MColDataIndex.LastTradeNetChangePercent
    End Enum

End Namespace
