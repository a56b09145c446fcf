namespace DALLEDEX.T4Spreader.Execution
{
    /// <summary>
    /// Specifies the Order state within the first tier within the Execution Engine
    /// This is not equivalent to the TT Order State and has no relation with the 
    /// Exchange's Order State, hence do not use this in any place where mapping
    /// of orders might occur in the future. For these scenarios pls use the underlying
    /// mapping order state.
    /// </summary>
    internal enum SpreaderOrderState
    {
        /// <summary>
        /// The spread order has been created but is not yet worked
        /// Typically this happens for non-aggressive orders
        /// </summary>
        Pending = 0,

        /// <summary>
        /// The spread order is now working against the top bids/offers
        /// </summary>
        Working, //1

        /// <summary>
        /// The spread order is submitting a leg
        /// </summary>
        WorkingSubmitting, //2

        /// <summary>
        /// The spread order has sent a leg order 
        /// through to the delegate
        /// </summary>
        WorkingSubmitted, //3

        /// <summary>
        /// The //n comments give the implicit values. The two Submitted states after Complete take
        /// 7 and 8, so new states must be added at the end to keep those numbers.
        /// </summary>
        Failed, //4

        FailedLegExpired, //5

        Complete, //6

        /// <summary>
        /// A submit happened
        /// </summary>
        WorkingSubmittedBalance,

        /// <summary>
        /// A submit has not yet happened typically because of
        /// price limits
        /// </summary>
        WorkingSubmittedNoBalance
    };

    /// <summary>
    /// Defines the results of submitting an outright leg as part of StrategyOrder
    /// </summary>
    internal enum SubmitOrderResult
    {
        /// <summary>
        /// NoSubmit is -1, so it is separate from the default value 0, which means Fail.
        /// </summary>
        NoSubmit = -1,
        Fail = 0,
        Success,
        /// <summary>
        /// Each Exceeded or Delayed value names the check that stopped the leg from being
        /// submitted. Any value other than Success means the leg order was not sent.
        /// </summary>
        ExceededHighLegLimit,
        ExceededLowLegLimit,
        ExceededHighPriceLimit,
        ExceededLowPriceLimit,
        ExceededLegMaxClipSize,
        DelayedMarket,
        ExceededMaxPositionSize,
        ExceededSpreadMaxClipSize
    }

    internal enum PendingOrderAction
    {
        None = 0,
        Pull,
        Revise
    }
}
