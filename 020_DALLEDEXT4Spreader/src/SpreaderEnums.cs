namespace DALLEDEX.T4Spreader
{
    public enum FilledOrderType
    {
        All,
        OnlyCustomStrategies,
        OnlyNonCustomStrategies
    };

    /// <summary>
    /// UnBalanced is the general state. The UnBalanced_ members name the specific way in which the
    /// position is unbalanced.
    /// </summary>
    public enum ImpliedPositionBalance
    {
        /// <summary>
        /// The Strategy Position is Fully Balanced
        /// </summary>
        Balanced,

        /// <summary>
        /// Within this outer and general state is further details
        /// of the unbalanced scenario
        /// </summary>
        UnBalanced,

        /// <summary>
        /// The combined amount of unbalanced positions 
        /// in the various markets is equivalently divisible
        /// by the amount of positions of such markets
        /// </summary>
        UnBalanced_Market_MissingAtLeastOne,

        /// <summary>
        /// There are no positions to make this leg balanced
        /// </summary>
        UnBalanced_Market_MissingAll,

        /// <summary>
        /// The combined amount of buysides' positions 
        /// of the various markets needs to be the same 
        /// of the sell sides' positions
        /// </summary>
        UnBalanced_Sides,

        /// <summary>
        /// The trade ratio requires more implied positions
        /// </summary>
        UnBalanced_TradeRatio_NotEnoughPositions,
        
        /// <summary>
        /// There is definitely a spare position
        /// </summary>
        UnBalanced_TradeRatio_NotExactNumberOfPositions,

        /// <summary>
        /// There are more positions that will make the ratio end up being
        /// multiples of each other
        /// </summary>        
        UnBalanced_TradeRatio_NotExactMultiples,

        /// <summary>
        /// Undetermined is the last member and has no explicit value, so inserting members before
        /// it changes its number.
        /// </summary>
        Undetermined
    }

    public enum SpreadDefinitionValidationResult
    {
        /// <summary>
        /// None is -1, so a default zero value of this enum reads as Success, not None.
        /// </summary>
        [System.ComponentModel.Description("No result from validation")]
        None = -1,
        [System.ComponentModel.Description("Success")]
        Success = 0,
        OK = Success,
        [System.ComponentModel.Description("No legs defined")]
        NoLegs = 1,
        [System.ComponentModel.Description("One or more leg markets not specified")]
        LegMarketMissing = 2,
        [System.ComponentModel.Description("One or more legs have the same market")]
        LegsWithSameMarket = 3,
        [System.ComponentModel.Description("One or more legs have the same market for its contract ids")]
        LegsWithSameMarketForContractId = 4,
        [System.ComponentModel.Description("One or more legs have specific markets that have expired")]
        LegsWithExpiredMarkets = 5,
        [System.ComponentModel.Description("The specified leg for the strategy market details exceeds the number of defined legs")]
        InvalidMarketDetailsLeg = 6,
        [System.ComponentModel.Description("A specified leg pertains to a contract that does not support Yield Quotation Pricing.")]
        YieldCalculationNotSupportedForContract = 7,
        [System.ComponentModel.Description("The market for a specified leg is not available.")]
        LegMarketNotAvailable = 8,
        [System.ComponentModel.Description("Fail")]
        Fail = 9,
        [System.ComponentModel.Description("A specified leg pertains to a contract that does not support Ratio Quotation Method.")]
        RatioCalculationNotSupportedForContract = 10,
        [System.ComponentModel.Description("The maximum number of legs for the Ratio Quotation Method has been exceeded.")]
        RatioStrategyMaxNumberOfLegsExceeded = 11,
        /// <summary>
        /// The trailing comma is valid C#. New results must take the next free number so that
        /// stored codes keep their meaning.
        /// </summary>
        [System.ComponentModel.Description("Leg brackets are unbalanced. The number of Open leg brackets must equal the number of Close leg brackets.")]
        LegBracketsUnbalanced = 12,

    }

    /// <summary>
    /// Internal, so only this assembly can apply or read these levels.
    /// </summary>
    internal enum ConfigUserLevel
    {
        Normal = 0,
        Beta,
        Developer,
        NonUser
    }

    internal enum MessagePost
    {
        Synchronous,
        Asynchronous
    };
    /// <summary>
    /// Specifies the frequency of market price updates
    /// </summary>
    public enum SubscriptionRateMethod
    {
        Fast,

        Normal,

        Slow
    };

}
