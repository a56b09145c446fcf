namespace DALLEDEX.T4Spreader
{
    /// <summary>
    /// Undertermined is spelt as shown, and that spelling is part of the public name.
    /// </summary>
    public enum ConnectionState
    {
        Disconnected = 0,
        Connected = 1,
        Reconnected = 2,
        Undertermined = 3
    }
    public enum TradeType
    {
        /// <summary> Retrieve History From The Current Session .</summary>
        CurrentSession = 0,
        /// <summary> Retrieve History From Your Previous Session Up To Now .</summary>
        PreviousSession = 1,
        /// <summary> Retrieve History from Your Last Session, Filtering Trades Done Via LeggedIn .</summary>
        PreviousSessionLeggedIn = 2,
        /// <summary> Retrieve History from Your Last Session, Only Trades Done Via Legged In .</summary>
        LeggedIn = 3
    }
    public enum StrategyTemplate
    {
        Custom = 0,
        UserDefined = 1,
        /// <summary>
        /// None has no explicit value, so it takes 2, one past UserDefined.
        /// </summary>
        None
    };
    public enum StrategyCreation
    {
        New = 0,
        NewFromTemplate = 1,
        Cloned = 2,
        Imported = 3,
        Server = 4,
        Local = 5,
        ApplicationXml = 6,
        /// <summary>
        /// The numeric values are written explicitly, so changing them alters any value that was
        /// stored or exchanged as an integer.
        /// </summary>
        None = 7
    }
    public enum MarketGeneration
    {
        /// <summary>
        /// The Description texts are meant for display. The enum names are what identify each
        /// option in code.
        /// </summary>
        [System.ComponentModel.Description("Adjacent Expiries")]
        AdjacentExpiries = 0,
        [System.ComponentModel.Description("Sequential Expiries")]
        SequentialExpiries = 1,
        [System.ComponentModel.Description("Nearest Adjacent Expiries")]
        NearestAdjacentExpiries = 2,
        [System.ComponentModel.Description("Sequential Calendar Expiries")]
        SequentialCalendars = 3,
        [UserLevelAttribute(ConfigUserLevel.NonUser)]
        AllAdjacentExpiries = AdjacentExpiries,
        [UserLevelAttribute(ConfigUserLevel.NonUser)]
        None = AdjacentExpiries
    }

    /// <summary>
    /// Determines When to update(compute) the quote
    /// </summary>
    public enum QuoteType
    {
        /// <summary>
        /// Depth recomputes the quote from book changes, and Filled, FilledBackout and Busted
        /// recompute it from trade events.
        /// </summary>
        None = 0,
        Depth=1, // Book Depth (MBP)
        Filled=2, // Trades
        FilledBackout = 3,
        Busted = 4,
        Normal = Filled,
        InTemporaryBackout = FilledBackout
    }
    /// <summary>
    /// Specifies whether a book is the offer or the bid
    /// Added the None option in keeping with group Hosting's and API's None implementation
    /// </summary>
    public enum BookType
    {
        /// <summary>
        /// The order is Offer, Bid, None, so Offer has the value 0. Code that casts integers to
        /// this enum relies on that order.
        /// </summary>
        Offer,
        Bid,
        None
    }

    /// <summary>
    /// Specifies the side of the order that will take effect when Order Through Spread is invoked.
    /// </summary>
    public enum AssociativeOperator
    {
        Open = 0,
        Close = 1,
        None = 2
    }

    /// <summary>
    /// Specifies the type of Pricing Operator in the Generic Algebraic Expression.
    /// </summary>
    public enum PricingOperator
    {
        LegSide = 0,
        Multiplication,
        Division
    };

    /// <summary>
    /// Specifies the method used to produce pricing parameters
    /// </summary>
    public enum PricingParametersMethod
    {
        /// <summary>Auto Generate Common Pricing parameters</summary>
        Auto,

        /// <summary>Override Common Pricing parameters</summary>
        Override
    };
    /// <summary>
    /// Specifies the Quotation Method employed on the produced Spread Quote
    /// </summary>
    public enum QuotationMethod
    {
        /// <summary>
        /// UserLevelAttribute with NonUser marks members that are meant to be hidden from normal
        /// user selection.
        /// </summary>
        [UserLevelAttribute(ConfigUserLevel.NonUser)]
        Undetermined,
        Price,
        NetChange,
        Ratio,
        Product,
        [UserLevelAttribute(ConfigUserLevel.NonUser)]
        SingleNet = Price
    }
    /// <summary>
    /// Specifies the type of price used for the underlying legs. This is available only for the Spread
    /// </summary>
    public enum QuotationPricing
    {
        [UserLevelAttribute(ConfigUserLevel.NonUser)]
        Undetermined,
        Cash,
        [UserLevelAttribute(ConfigUserLevel.NonUser)]
        Ticks,
        Decimal,
        Yield,
        /// <summary>
        /// ClearingDecimal has no matching entry in QuotationPricingDescription, so lookups between
        /// the two enums by name will not find it.
        /// </summary>
        ClearingDecimal,
    }

    public enum QuotationPricingDescription
    {
        [System.ComponentModel.Description("Undetermined")]
        Undetermined = 0,

        [System.ComponentModel.Description("The Cash pricing method converts each leg price to Cash (i.e. Cash=Ticks*TickValue/Numerator) and aggregates all legs with multipliers")]
        Cash,

        [System.ComponentModel.Description("The Ticks pricing method uses each leg Tick directly and aggregates all legs with multipliers")]
        Ticks,

        [System.ComponentModel.Description("The Decimal pricing method converts each leg price to Decimal (i.e. Decimal=Ticks/Denominator) and aggregates all legs with multipliers")]
        Decimal,

        [System.ComponentModel.Description("The Yield pricing method converts each leg price to its equivalent yield value and aggregates all legs with multipliers. Only supported for treasuries.")]
        Yield
    }



    /// <summary>
    /// A flags enum. MarketDefinition is 6, which already includes the MarketDetails bit 2, and
    /// Markets is 14, which covers bits 2, 4 and 8. Testing with HasFlag(MarketDetails) therefore
    /// also succeeds for MarketDefinition and Markets.
    /// </summary>
    [System.Flags]
    public enum SpreadChange
    {
        None = 0,
        /// <summary>Strategy Execution has been catered </summary>
        Execution = 1,
        /// <summary>Pricing and MarketDefinition occured</summary>
        MarketDetails = 2,
        /// <summary>Strategy MarketDefinition has been catered</summary>
        MarketDefinition = 6,
        /// <summary>all</summary>
        Markets = 8 + 4 + 2
    }


    public enum StrategyOrderType
    {
        /// <summary> Limit Immediate and Cancel Strategy Order Type </summary>
        LimitIC,
        /// <summary> Limit Strategy Order Type </summary>
        Limit,
        /// <summary> Market Strategy Order Type </summary>
        Market,
        None
    }

    public enum TradeMatching
    {
        /// <summary>
        /// These attributes sit above the XML doc comments. The Description text is the one shown
        /// for each option.
        /// </summary>
        [System.ComponentModel.Description("Time and Quantity")]
        /// <summary>
        /// Normal least step
        /// </summary>
        TimeAndQuantity = 0,

        [System.ComponentModel.Description("Recent Leg")]
        /// <summary>
        /// For securities with differing volume capabilities where by greedy trades
        /// can be simulated.
        /// </summary>
        RecentLeg
    }

    public enum DepthValidationResult
    {
        Undefined,
        UnAvailable,
        NoBook,
        Success,
        Failed
    }
}

/// <summary>
/// This enum is declared outside any namespace, so it lives in the global namespace.
/// </summary>
internal enum Per
{
    Hour,
    Day,
    Ever
};
