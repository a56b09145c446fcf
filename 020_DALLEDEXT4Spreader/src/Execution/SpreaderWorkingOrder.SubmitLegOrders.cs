// ========================
//      SpreaderWorkingOrder 
// ========================

using System.Collections.Generic;
using System.Linq;
using DALLEDEX.APIPlus;
using DALLEDEX.Messages;
using DALLEDEX.T4Spreader.Position;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Execution.Report;

namespace DALLEDEX.T4Spreader.Execution
{
    #region SpreaderWorkingOrder (class)
    /// <summary>
    /// Represents an aggregation working order by the spreader - placed in response
    /// to a market order from a client.
    /// </summary>
    internal partial class SpreaderWorkingOrder
    {
        #region private functions

        #region Submit Orders
        /// <summary>
        /// Decides whether and how to place this strategy order's leg orders. Validation failures
        /// reject the order, and market mode checks may finish it, defer it or let it through. An
        /// execution strategy is then chosen from the fill calculator's balance and the order's
        /// price type, and its plan is submitted. A plan with no volume finishes Hit and Undefined
        /// orders but leaves Limit orders as they are.
        /// </summary>
        private void TrySubmitLegOrders()
        {
            // The whole decision runs under mSyncLock, including FinishOrder, the state change and
            // the submission, so the state check and the actions taken on it are not interleaved
            // with other code holding the same lock.
            lock (mSyncLock)
            {
                // Only a Working order is acted on; once the order is WorkingSubmitted or
                // finished, any later call returns at once without touching it.
                if (mOrderState != SpreaderOrderState.Working)
                    return;

                SubmitOrderResult res = SubmitOrderResult.NoSubmit;
                // Validation runs before any market mode check, so a leg on delayed data, a
                // wrong-side or over-filled leg, or a leg with too many consecutive rejections or
                // cancels rejects the order even when the market is closed.
                if ((res = ValidateOrderSubmissions()) != SubmitOrderResult.Success)
                {
                    // The extra reason text is added only for DelayedMarket; a plain Fail gives
                    // just "Leg Rejection."
                    string slDelay = (res == SubmitOrderResult.DelayedMarket) ? " Delayed Markets Not Allowed for Strategy." : "";
                    mExecReport.Append(new TextReportEntry("Order finished due failure to work one or more legs properly."));
                    FinishOrder(OrderChange.Rejected, "Leg Rejection." + slDelay);

                    // Summary for the trace, shaped like "OrdId (id) Buy 5@display (raw) Cash
                    // (cash)"; a null working price gives its default value to the cash figure
                    // through GetValueOrDefault.
                    string lsDisplay = "OrdId (" + mOrder.UniqueID + ") " +
                                    ((mOrder.BuySell == BuySell.Buy) ? "Buy" : "Sell") + " " +
                                    mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" +
                                    mOrder.WorkingPrice.ToString() + ") Cash (" + mOrder.WorkingPrice.GetValueOrDefault().ToCash(mOrder.Market).ToString() +
                                    ") ";

                    // TraceMarket is called after FinishOrder, so the depth snapshot is logged
                    // once the order is already finished.
                    TraceMarket((SpreaderMarket) mOrder.Market, mOrder.Market.MarketID + " - Orders Finished: Leg Rejection." + slDelay + " - " + lsDisplay);

                    // After a validation failure the order is finished and nothing else in this
                    // method runs.
                    return;
                }
                
                // An Undefined mode (the strategy's book cleared while its market is rebuilt) is
                // replaced by the mode the spreader market reports from its legs, as in WorkOrder.
                MarketMode spreadMode = mOrder.Market.GetDepth().Mode;
                if (spreadMode == MarketMode.Undefined)
                    spreadMode = mSpreaderMarket.GetSpreaderMarketMode("SpreaderWorkingOrder::TrySubmitLegOrders", false, false);
                // Mode checks happen only when IsMarketModeToValidate accepts the mode; otherwise
                // the method goes straight to building a strategy, whatever the mode is.
                if (IsMarketModeToValidate(spreadMode))
                {
                    // Modes outside Open, BeforeOrders, DelayedState and Suspended are checked for
                    // closure here; of those four, BeforeOrders is still held back by the next
                    // block, while the other three go on to submission.
                    if (spreadMode != MarketMode.Open && spreadMode != MarketMode.BeforeOrders && spreadMode != MarketMode.DelayedState
                        && spreadMode != MarketMode.Suspended)
                    {
                        SpreaderExecution.Label(mOrder.Market.MarketID + " - Market Mode [" + spreadMode.ToString() + "] OrdId [" + mOrder.UniqueID + "]");
                        // A mode that is not PreOpen finishes the order as closed unless the
                        // previously recorded mode was BeforeOrders. For example, Closed after
                        // Open finishes the order, while Closed after BeforeOrders falls into the
                        // next block and only returns without submitting.
                        if (spreadMode != MarketMode.PreOpen && menPreviousMarketMode != MarketMode.BeforeOrders)
                        {
                            mExecReport.Append(new TextReportEntry("Order finished due to market closure."));
                            // A closed-market finish is marked ChangeFailed, which keeps it apart
                            // from the Rejected finish used for validation failures above.
                            FinishOrder(OrderChange.ChangeFailed, "Market closed.");
                            Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Market Mode [" + spreadMode.ToString() + "] Description [" + mOrder.Market.Display.Description(true) + "]"), MessagePost.Asynchronous);
                            TraceMarket((SpreaderMarket) mOrder.Market, mOrder.Market.MarketID + " - Orders Finished: Market Closure");
                            return;
                        }
                    }
                    // Any mode other than Open, DelayedState or Suspended that got past the
                    // closure check, such as PreOpen or BeforeOrders, returns without submitting
                    // and leaves the order Working.
                    if (spreadMode != MarketMode.Open && spreadMode != MarketMode.DelayedState && spreadMode != MarketMode.Suspended)
                    {
                        // The label, notification and depth trace are written only when the mode
                        // differs from menPreviousMarketMode; in this method that field is
                        // assigned only in the Open block below, so the comparison is against
                        // whatever value it last held.
                        if ((spreadMode == MarketMode.BeforeOrders && menPreviousMarketMode != MarketMode.BeforeOrders) ||
                            (spreadMode == MarketMode.PreOpen && menPreviousMarketMode != MarketMode.PreOpen))
                        {
                            SpreaderExecution.Label(mOrder.Market.MarketID + " - Market Mode [" + spreadMode.ToString() + "] OrdId [" + mOrder.UniqueID + "]");
                            Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Market Mode [" + spreadMode.ToString() + "] Description [" + mOrder.Market.Display.Description(true) + "]"), MessagePost.Asynchronous);
                            string lsDisplay = "OrdId (" + mOrder.UniqueID + ") " +
                                    ((mOrder.BuySell == BuySell.Buy) ? "Buy" : "Sell") + " " +
                                    mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" +
                                    mOrder.WorkingPrice.ToString() + ") Cash (" + mOrder.WorkingPrice.GetValueOrDefault().ToCash(mOrder.Market).ToString() +
                                    ") ";
                            TraceMarket((SpreaderMarket) mOrder.Market, mOrder.Market.MarketID + " - Market Not Open. No Submittal. - " + lsDisplay);
                        }

                        // Returning here keeps the order in Working state with nothing submitted.
                        return;
                    }
                    // On a change into Open the label and notification are sent and the mode is
                    // remembered, so repeated calls while the market stays Open do not repeat
                    // them.
                    if ((spreadMode == MarketMode.Open && menPreviousMarketMode != MarketMode.Open) ||
                        (spreadMode == MarketMode.Closed && menPreviousMarketMode != MarketMode.Closed))
                    {
                        SpreaderExecution.Label(mOrder.Market.MarketID + " - Market Mode [" + spreadMode.ToString() + "] OrdId [" + mOrder.UniqueID + "]");
                        Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Market Mode [" + spreadMode.ToString() + "] Description [" + mOrder.Market.Display.Description(true) + "]"), MessagePost.Asynchronous);
                        // This stored value is also what the closure and not-open checks above
                        // compare against on later calls.
                        menPreviousMarketMode = spreadMode;
                    }
                }

                // Stays null for any price type other than Hit, Undefined or Limit; then nothing
                // below runs and the method ends with the order still Working.
                ExecutionStrategy strategy = null;
                if (mExecutionFillCalc.Balanced)
                {
                    // Hit and Undefined orders are handled as market orders. A best price from
                    // GetBestPriceForStrategyHitorMarketOrder becomes the limit. When no best
                    // price is found, Price.MaxValue is used for a buy and Price.MinValue for a
                    // sell, the most extreme limit on the order's side.
                    if (this.mOrder.PriceType == PriceType.Hit || this.mOrder.PriceType == PriceType.Undefined)
                    {
                        Price? priceLimit = GetBestPriceForStrategyHitorMarketOrder(mOrder.BuySell, true);
                        if (priceLimit != null)
                            strategy = new BalancedExecutionStrategy(mSpreaderMarket, mOrder.BuySell, priceLimit, this.mOrder.WorkingVolume,
                                    mExecutionFillCalc);
                        else
                            strategy = new BalancedExecutionStrategy(mSpreaderMarket, this.mOrder.BuySell, mOrder.BuySell == BuySell.Buy
                                ? Price.MaxValue : Price.MinValue,
                                this.mOrder.WorkingVolume, mExecutionFillCalc);
                    }
                    else if (this.mOrder.PriceType == PriceType.Limit)
                        strategy = new BalancedExecutionStrategy(mSpreaderMarket, this.mOrder, mExecutionFillCalc);
                        
                    // If we were balanced before, we need to execute again with just the balanced quantity
                    //   As it stands now...the mExecutionFillCalc will already have the correct volume to execute setup for
                    //     balanced execution only in this case. No need to recalculate anything...Just submit what's left!
                }
                else // !mExecutionFillCalc.Balanced
                {
                    // Unlike the balanced branch, a Hit or Undefined order with a best price found
                    // still gets a BalancedExecutionStrategy here. The UnbalancedExecutionStrategy
                    // with the extreme limit is used only when no best price exists.
                    if (this.mOrder.PriceType == PriceType.Hit || this.mOrder.PriceType == PriceType.Undefined)
                    {
                        Price? priceLimit = GetBestPriceForStrategyHitorMarketOrder(mOrder.BuySell, true);
                        if (priceLimit != null)
                            strategy = new BalancedExecutionStrategy(mSpreaderMarket, mOrder.BuySell, priceLimit, this.mOrder.WorkingVolume,
                                    mExecutionFillCalc);
                        else
                            strategy = new UnbalancedExecutionStrategy(mSpreaderMarket, this.mOrder.BuySell, mOrder.BuySell == BuySell.Buy
                                ? Price.MaxValue : Price.MinValue,
                                this.mOrder.WorkingVolume, mExecutionFillCalc);
                    }
                    else if (this.mOrder.PriceType == PriceType.Limit)
                    {
                        if (Tracing.TraceStrategyBalanceData)
                            SpreaderExecution.Label(mOrder.Market.MarketID + ": OrdId (" + mOrder.UniqueID +
                                ") Instantiating an UnBalanced Execution Strategy");
                        // A Limit order with unbalanced fills always uses the unbalanced strategy
                        // built from the order itself.
                        strategy = new UnbalancedExecutionStrategy(mSpreaderMarket, mOrder, mExecutionFillCalc);
                    }
                }

                if (strategy != null)
                {
                    // The strategy is kept on the order before the plan is made, so it stays set
                    // even if nothing ends up submitted.
                    moExecutionStrategy = strategy;
                    // planLog collects the plan and then "Submitted" or "Not Submitted"; it joins
                    // mExecReport only on the path where some leg has volume.
                    ExecutionPlanLog planLog = new ExecutionPlanLog(mSpreaderMarket);

                    string lsVolumes = ""; string lsCount = ""; string lsLegOrder = ""; string lsTOBs = "";

                    int i = 0;
                    // The no-volume branch below reads this array by leg position up to
                    // LegMarkets.Count, pairing entry i with leg i.
                    PriceQuotes[] oQuotesArray = strategy.GetExecutionPlan(planLog);
                    // This trace shows the raw plan, taken before the Hit/market adjustment below,
                    // so it can differ from what is submitted.
                    if (Tracing.TraceStrategyBalanceData)
                    {
                        foreach (PriceQuotes oQuotes in oQuotesArray)
                        {
                            lsVolumes += oQuotes.TotalVolume.ToString() + ",";
                            lsCount += oQuotes.Count.ToString() + ",";
                            foreach (PriceQuote oQuote in oQuotes)
                            {
                                lsLegOrder += oQuote.Side.ToString() + " " + oQuote.Volume.ToString() + "@" + oQuote.Price.Value.ToString() + ",";
                                // i advances once per quote across all legs, not once per
                                // PriceQuotes, so each quote is paired with the leg at the running
                                // quote count; with one quote per leg the pairing follows leg
                                // order. A buy quote shows the leg's best offer and a sell quote
                                // its best bid, both including implied prices.
                                if (i < mSpreaderMarket.LegMarkets.Count)
                                {
                                    LegMarket oLeg = mSpreaderMarket.LegMarkets[i++];
                                    MarketDepth lroMarketDepth = oLeg.Market.GetDepth();
                                    if (oQuote.Side == BuySell.Buy)
                                        lsTOBs += lroMarketDepth.BestOfferWithImplied.Volume + "@" + lroMarketDepth.BestOfferWithImplied.Price + " ";
                                    else
                                        lsTOBs += lroMarketDepth.BestBidWithImplied.Volume + "@" + lroMarketDepth.BestBidWithImplied.Price + " ";
                                }
                            }
                        }
                        // Trailing separators are trimmed, so "3,2," becomes "3,2".
                        lsVolumes = lsVolumes.TrimEnd(new char[] { ',' });
                        lsCount = lsCount.TrimEnd(new char[] { ',' });
                        lsLegOrder = lsLegOrder.TrimEnd(new char[] { ',' });
                        lsTOBs = lsTOBs.TrimEnd(new char[] { ' ' });
                        SpreaderExecution.Label(mOrder.Market.MarketID + ": OrdId (" + mOrder.UniqueID + ") Execution Plan: TotalVolumes [" + lsVolumes + "] Count [" + lsCount + "] LegOrders [" + lsLegOrder + "] TOB [" + lsTOBs + "]");
                    }

                    // Adjust first leg quantities for Market Orders
                    if (this.mOrder.PriceType == PriceType.Hit || this.mOrder.PriceType == PriceType.Undefined)
                        AdjustPriceQuotesForHitorMarketOrders(mOrder.BuySell, planLog, ref oQuotesArray, mExecutionFillCalc, true);

                    // Submission is attempted only if at least one leg plan has positive total
                    // volume; null entries are skipped. A plan of all zeros goes to the no-volume
                    // branch.
                    if (oQuotesArray.Any(quotes => quotes != null && quotes.TotalVolume > 0))
                    {
                        // Records current, working and filled volume at the moment of submission
                        // in the execution report, then traces and notifies the same figures.
                        mExecReport.Append("Current: {0}  Working: {1}  Filled: {2}", mOrder.CurrentVolume, mOrder.WorkingVolume,
                            mOrder.TotalFillVolume);

                        // Send current execution plan for strategy to trace logger
                        SpreaderExecution.Label(mOrder.Market.MarketID + " - Strategy Volume Balance. Current : " + mOrder.CurrentVolume.ToString() +
                              "  Working: " + mOrder.WorkingVolume.ToString() + "  Filled: " + mOrder.TotalFillVolume.ToString());
                        Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Strategy Volume Balance. Current : " +
                              mOrder.CurrentVolume.ToString() + "  Working: " + mOrder.WorkingVolume.ToString() +
                              "  Filled: " + mOrder.TotalFillVolume.ToString()), MessagePost.Asynchronous);
                        // GetUnbalancedQtys is joined as a comma list for the balance trace; for
                        // example, quantities 2 and 0 give "2,0".
                        string lsUnbalancedQtys = "";
                        foreach (var qty in mExecutionFillCalc.GetUnbalancedQtys())
                            lsUnbalancedQtys += qty.ToString() + ",";
                        lsUnbalancedQtys = lsUnbalancedQtys.TrimEnd(new char[] { ',' });
                        SpreaderExecution.Label(mOrder.Market.MarketID + " - " + (mExecutionFillCalc.Balanced ? "" : "Un") +
                        "Balanced Execution. OrdId [" + mOrder.UniqueID + "] Type (" + mOrder.PriceType.ToString() + ") UnBalVol (" + mExecutionFillCalc.UnbalancedQty.ToString() + ") BalVol (" + mExecutionFillCalc.BalancedQty.ToString() + ") UnbalancedFills (" + lsUnbalancedQtys + ")");

                        mExecReport.Append(planLog);
                        
                        // When SubmitOrders does not succeed, the reason it returns through the
                        // ref parameter is appended to the finish text below.
                        SubmitOrderResult resultSubmit = SubmitOrderResult.NoSubmit;
                        string sSubmitRejectionReason = null;
                        if ((resultSubmit = SubmitOrders(planLog, oQuotesArray, ref sSubmitRejectionReason, mSpreaderMarket.SpreadDefinition, false, strategy)) == SubmitOrderResult.Success)
                        {
                            // Success clears the backout flag and moves the order to
                            // WorkingSubmitted, which also makes later calls stop at the Working
                            // check at the top.
                            mBackoutPlanInProgress = false;
                            OnOrderStateChanged(SpreaderOrderState.WorkingSubmitted, "Orders submitted.");
                            planLog.Append("Submitted");
                            mExecReport.Append(new TextReportEntry("Strategy Order State changed to: WorkingSubmitted"));
                            // Send last execution submittal to trace logger
                            string lsOrders = "OrdId (" + mOrder.UniqueID + ") " +
                                    ((mOrder.BuySell == BuySell.Buy) ? "Buy" : "Sell") + " " +
                                    mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" +
                                    mOrder.WorkingPrice.ToString() + ") Mode (" + spreadMode.ToString() + ") Cash (" + mOrder.WorkingPrice.GetValueOrDefault().ToCash(mOrder.Market).ToString() +
                                    ") Legs (";
                            // Each leg with quotes adds its market ID, its first quote and its
                            // average price; legs with no quotes are left out.
                            foreach (PriceQuotes quotes in oQuotesArray)
                                if (quotes.Count > 0)
                                    lsOrders += quotes.Market.MarketID + ": " + quotes[0]?.ToString() + " (" + 
                                    Price.ToDisplay(quotes.Market, quotes.AveragePrice) + "=" + Price.ToDisplay(quotes.Market, quotes.AveragePrice) + ") ";
                            lsOrders = lsOrders.Trim() + ") ";
                            lsOrders += (mExecutionFillCalc.Balanced ? "" : "Un") + "Balanced Execution - Fills (";
                            // The Fills section lists, per leg, the first quote held by the fill
                            // calculator, again skipping empty legs.
                            foreach (PriceQuotes quotes in this.mExecutionFillCalc.LegQuotes)
                                if (quotes.Count > 0)
                                    lsOrders += quotes.Market.MarketID + ": " + quotes[0]?.ToString() + " ";
                            lsOrders = lsOrders.Trim() + ")";
                            TraceMarket((SpreaderMarket) mOrder.Market, mOrder.Market.MarketID + " - Working Orders Submitted - " + lsOrders);
                            Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Current Execution Attributes: " +  lsOrders), MessagePost.Asynchronous);
                        }
                        else
                        {
                            // A failed submission finishes the order in both cases below; only the
                            // finish text and the trigger event differ.
                            string lsOrders = "OrdId (" + mOrder.UniqueID + ") " +
                                ((mOrder.BuySell == BuySell.Buy) ? "Buy" : "Sell") + " " +
                                mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" +
                                mOrder.WorkingPrice.ToString() + ") Cash (" + mOrder.WorkingPrice.GetValueOrDefault().ToCash(mOrder.Market).ToString() +
                                ") ";
                            // The not-submitted trace and depth snapshot are written before the
                            // order is finished.
                            TraceMarket((SpreaderMarket) mOrder.Market, mOrder.Market.MarketID + " - Orders of Execution Plan Not Submitted - " + lsOrders);

                            planLog.Append("Not Submitted");
                            // For a spread defined as a pricing trigger, the failure is reported
                            // as the strategy price being reached with no execution.
                            // ProcessTriggerPricingEvent is then given an empty string and the
                            // plan's quotes.
                            if (mSpreaderMarket.SpreadDefinition.PricingTrigger)
                            {
                                FinishOrder(OrderChange.ChangeFailed, "Test Order Trigger. Strategy market price reached. No execution. " + resultSubmit.ToString() + ". " + sSubmitRejectionReason);
                                ProcessTriggerPricingEvent("", oQuotesArray);
                            }
                            else
                                FinishOrder(OrderChange.ChangeFailed, "Failed to Submit. Failed Order Validation. " + resultSubmit.ToString() + ". " + sSubmitRejectionReason);
                        }
                    }
                    else
                    {
                        // Traces each leg's top of book on the side that leg trades: the best
                        // offer for a buy leg and the best bid for a sell leg, implied prices
                        // included.
                        if (Tracing.TraceStrategyBalanceData)
                        {
                            string lsTOB = "";
                            for (i = 0; i < mSpreaderMarket.LegMarkets.Count; i++)
                            {
                                LegMarket oLeg = mSpreaderMarket.LegMarkets[i];
                                MarketDepth lroMarketDepth = oLeg.Market.GetDepth();
                                if (oLeg.LegDefinition.LegSide == BuySell.Buy)
                                    lsTOB += lroMarketDepth.BestOfferWithImplied.Volume + "@" + lroMarketDepth.BestOfferWithImplied.Price + " ";
                                else
                                    lsTOB += lroMarketDepth.BestBidWithImplied.Volume + "@" + lroMarketDepth.BestBidWithImplied.Price + " ";
                            }
                            SpreaderExecution.Label(mOrder.Market.MarketID + ": OrdId (" + mOrder.UniqueID + ") No Total Volume. Current TOB [" + lsTOB.Trim() + "]");
                        }

                        // We need to kick the order off of iterations (The command is still active since we are just expiring its child orders)
                        if (mbExpiredOrderIterations)
                        {
                            // The update keeps the order Working and records fills as the balanced
                            // quantity. With current volume 10 and BalancedQty 4, the order shows
                            // 6 working and 4 filled.
                            SpreaderOrderUpdate oOrderUpdate = new SpreaderOrderUpdate(mOrder);
                            // Uses the host's remote time when a host exists, otherwise the local
                            // high-resolution clock.
                            oOrderUpdate.SubmitTime = Spreader.SpreaderHost != null ? Spreader.SpreaderHost.Host().RemoteTime() : HighResolutionDateTime.Now;
                            oOrderUpdate.Change = OrderChange.None;
                            oOrderUpdate.ResponsePending = ResponsePending.None;
                            oOrderUpdate.Status = OrderStatus.Working;
                            oOrderUpdate.StatusDetail = "Under Iteration for leg expired orders...";
                            oOrderUpdate.WorkingVolume =  mOrder.CurrentVolume - mOrderFills.BalancedQty;
                            oOrderUpdate.TotalFillVolume = mOrderFills != null ? mOrderFills.BalancedQty : 0;

                            mOrder.UpdateOrder(oOrderUpdate);
                            // The flag is cleared after the update, so the iteration status is
                            // written only once per setting of the flag.
                            mbExpiredOrderIterations = false;
                            SpreaderExecution.Label(mOrder.Market.MarketID + " OrderID: (" + mOrder.UniqueID + ") Order Updated. Expired Order Iterations Iterations OFF.");
                        }

                        // Log for Hit / Market Leg Quotes Not Working.
                        if (mOrder.PriceType == PriceType.Hit || mOrder.PriceType == PriceType.Undefined)
                        {
                            // Hit and Undefined orders with no plan volume have each leg's quotes
                            // logged and are then finished with ChangeFailed; a Limit order with
                            // no volume is left Working.
                            for (i = 0; i < mSpreaderMarket.LegMarkets.Count; i++)
                            {
                                // Reads the plan by leg index, pairing entry i with Legs[i] and
                                // LegMarkets[i].
                                PriceQuotes quotes = oQuotesArray[i];
                                SpreaderExecution.Label(mOrder.UniqueID + " - PriceQuotes : " + mSpreaderMarket.Legs[i].Market.MarketID + " TotVol (" +
                                    quotes.TotalVolume.ToString() + ") Side (" + quotes.Side.ToString() + ")");
                                foreach (PriceQuote item in oQuotesArray[i])
                                    SpreaderExecution.Label(mOrder.UniqueID + " - Non-Executable Price Quote for Strategy " + mOrder.PriceType.ToString() +
                                        " Order: " + ((item.Side == BuySell.Buy) ? "Buy" : "Sell") + " " + item.Volume.ToString() + "@" +
                                        item.Price.Value.ToString() + " [" + mSpreaderMarket.LegMarkets[i].Market.Display.Description(true) + "]");
                            }
                            TraceMarket((SpreaderMarket) mOrder.Market, mOrder.Market.MarketID + " - Leg Orders of Execution Plan for Strategy " + mOrder.PriceType.ToString() + " Order Not Submitted.");
                            planLog.Append("Not Submitted");
                            // The finish text is the order's current Change value rendered as a
                            // string.
                            FinishOrder(OrderChange.ChangeFailed, mOrder.Change.ToString());
                        }
                    }
                }
            }
        }  // End of TrySubmitLegOrders


        /// <summary>
        /// Writes a snapshot of the spread market to the execution trace: its full bid and offer
        /// depth and last-trade figures as one MsgMarketDepthD, then a depth-only message per leg.
        /// Any exception is caught and dropped, so a failed trace does not stop the caller, which
        /// may be holding mSyncLock.
        /// </summary>
        private void TraceMarket(SpreaderMarket poSpreaderMarketDepth, string psLabel = null)
        {
            try
            {
                if (poSpreaderMarketDepth != null)
                {
                    // The spread message is built only when both depth and trade are present; leg
                    // messages are written regardless.
                    MarketDepth loMarketDepth = poSpreaderMarketDepth.GetDepth();
                    MarketTrade loMarketTrade = poSpreaderMarketDepth.GetTrade();

                    if (loMarketDepth != null && loMarketTrade != null)
                    {
                        MsgMarketDepthD loMsgMarketData = new MsgMarketDepthD();
                        MsgMarketDepthD.DepthData loDepth = loMsgMarketData.GetDepth();
                        MsgMarketDepthD.TradeData loTrade = loMsgMarketData.GetTrade();

                        // Each level is copied by index with its price, volume and order count; a
                        // level without a price gets the default Price value.
                        for (int i = 0; i < loMarketDepth.Bids.Count; i++)
                            loDepth.Bids.Add(new MsgMarketDepthD.DepthLine(loMarketDepth.Bids.GetByIndex(i).Price.GetValueOrDefault(), loMarketDepth.Bids.GetByIndex(i).Volume, loMarketDepth.Bids.GetByIndex(i).NumOfOrders));

                        for (int i = 0; i < loMarketDepth.Offers.Count; i++)
                            loDepth.Offers.Add(new MsgMarketDepthD.DepthLine(loMarketDepth.Offers.GetByIndex(i).Price.GetValueOrDefault(), loMarketDepth.Offers.GetByIndex(i).Volume, loMarketDepth.Offers.GetByIndex(i).NumOfOrders));

                        // Both the outright last-trade figures and the spread last-trade figures
                        // are carried over.
                        loTrade.LastTradePrice = loMarketTrade.LastTrade.Price;
                        loTrade.LastTradeVolume = loMarketTrade.LastTrade.Volume;
                        loTrade.LastTradeTotalVolume = loMarketTrade.LastTradeTotalVolume;
                        loTrade.TotalTradedVolume = loMarketTrade.TotalTradedVolume;
                        loTrade.LastTradeSpdPrice = loMarketTrade.LastTradeSpd.Price;
                        loTrade.LastTradeSpdVolume = loMarketTrade.LastTradeSpd.Volume;
                        loTrade.LastTradeSpdTotalVolume = loMarketTrade.LastTradeSpdTotalVolume;

                        // The message takes the spread's market ID, depth time, change buffer and
                        // change level from the current depth.
                        loMsgMarketData.MarketID = loMarketDepth.Market.MarketID;
                        loMsgMarketData.SetMode(loMsgMarketData.GetMode());
                        loMsgMarketData.Time = loMarketDepth.Time;
                        loMsgMarketData.SetChangeBuffer(loMarketDepth.ChangeBuffer);
                        loMsgMarketData.SetChangeLevel(loMarketDepth.ChangeLevel);

                        // The caller's label goes just before the spread snapshot in the trace.
                        if (psLabel != null)
                            SpreaderExecution.Label(psLabel);

                        SpreaderExecution.DepthOnly(loMsgMarketData);
                    }

                    // Leg messages carry depth only, with no trade data.
                    foreach (LegMarket loLegMarket in poSpreaderMarketDepth.LegMarkets)
                    {
                        MarketDepth loLegDepth = loLegMarket.Market.GetDepth();
                        MarketTrade loLegTrade = loLegMarket.Market.GetTrade();

                        MsgMarketDepthD oMsgOutput = new MsgMarketDepthD();
                        MsgMarketDepthD.DepthData oDepth = oMsgOutput.GetDepth();
                        MsgMarketDepthD.TradeData oTrade = oMsgOutput.GetTrade();

                        for (int i = 0; i < loLegDepth.Bids.Count; ++i)
                            oDepth.Bids.Add(new MsgMarketDepthD.DepthLine(loLegDepth.Bids.GetByIndex(i).Price.GetValueOrDefault(), loLegDepth.Bids.GetByIndex(i).Volume, loLegDepth.Bids.GetByIndex(i).NumOfOrders));

                        for (int i = 0; i < loLegDepth.Offers.Count; ++i)
                            oDepth.Offers.Add(new MsgMarketDepthD.DepthLine(loLegDepth.Offers.GetByIndex(i).Price.GetValueOrDefault(), loLegDepth.Offers.GetByIndex(i).Volume, loLegDepth.Offers.GetByIndex(i).NumOfOrders));

                        // Leg messages are named "spreadID:legID" so each can be matched to its
                        // spread.
                        oMsgOutput.MarketID = loMarketDepth.Market.MarketID + ":" + loLegMarket.Market.MarketID;

                        if (loMarketDepth == null && loMarketTrade == null && psLabel != null)
                            SpreaderExecution.Label(psLabel);

                        SpreaderExecution.DepthOnly(oMsgOutput);
                    }
                }
            }
            catch (System.Exception)
            {
            }
        }  // End of TraceMarket (ex MarketTrace method)

        #region Order validation

        /// <summary>
        /// Checks every leg in three passes and returns DelayedMarket, Fail or Success. The
        /// delayed-data pass returns early. The fill pass and the consecutive-result pass run over
        /// all legs and only set Fail, so every problem is reported before the result is returned.
        /// Legs are matched by index across LegMarkets, mOrderFills and mLegOrderResults.
        /// </summary>
        private SubmitOrderResult ValidateOrderSubmissions()
        {
            SubmitOrderResult validationResult = SubmitOrderResult.Success;

            int count = mSpreaderMarket.Legs.Count;
            for (int i = 0; i < count; ++i)
            {
                LegMarket oLegMarket = mSpreaderMarket.LegMarkets[i];
                    // Every leg on an exchange with delayed market data posts its own
                    // notification; the result becomes DelayedMarket once any leg matches.
                    if (oLegMarket.Market.Exchange.MarketDataType == MarketDataType.Delayed)
                {
                    validationResult = SubmitOrderResult.DelayedMarket;
                    Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Failed Validation. No order submittal allowed for delayed markets. Leg [" + i.ToString() + "] Market [" +
                    mSpreaderMarket.LegMarkets[i].Market.Display.Description(true) + "]"), MessagePost.Asynchronous);
                }
            }

            // Any delayed leg ends validation here, so the fill and rejection checks are skipped.
            if (validationResult == SubmitOrderResult.DelayedMarket)
                return validationResult;

            for (int i = 0; i < count; ++i)
            {
                // The expected fill side for a leg comes from Util.OpposingSide, applied to the
                // leg's own side and the order's side.
                BuySell side = Util.OpposingSide(mSpreaderMarket.LegMarkets[i].LegDefinition.LegSide, mOrder.BuySell);
                bool offsides = true;
                // One filled quote whose side differs from the expected side is enough to fail the
                // leg; quotes of other types are ignored.
                foreach (PriceQuote quote in mOrderFills[i])
                {
                    if (quote.Type == QuoteType.Filled && quote.Side != side)
                    {
                        offsides = false;
                        break;
                    }
                }

                if (!offsides)
                {
                    mExecReport.Append("Leg {0} has filled on the wrong side of the market.", i);
                    Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Failed Validation. Fill on wrong side of the market for Leg [" + i.ToString() + "] [" +
                    mSpreaderMarket.LegMarkets[i].Market.Display.Description(true) + "]"), MessagePost.Asynchronous);
                    validationResult = SubmitOrderResult.Fail;
                }

                // The fill cap per leg is TradeRatio times the order's current volume; for
                // example, ratio 2 and volume 5 allow 10 lots.
                int maxFillsAllowed = mSpreaderMarket.LegMarkets[i].LegDefinition.TradeRatio * mOrder.CurrentVolume;
                int actualFillsReceived = 0;

                // Sums only filled quotes; fills of 4, 3 and 5 total 12, above a cap of 10, so the
                // leg fails.
                foreach (PriceQuote quote in mOrderFills[i])
                {
                    if (quote.Type == QuoteType.Filled)
                        actualFillsReceived += quote.Volume;
                }

                if (actualFillsReceived > maxFillsAllowed)
                {
                    mExecReport.Append("Leg {0} has over-filled. Fill volume: {1}, max expected for this order: {2}", i,
                          actualFillsReceived, maxFillsAllowed);
                    Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Failed Validation. Overfilled for Leg [" + i.ToString() + "] [" +
                    mSpreaderMarket.LegMarkets[i].Market.Display.Description(true) + "]"), MessagePost.Asynchronous);
                    validationResult = SubmitOrderResult.Fail;
                }
            }

            for (int i = 0; i < count; ++i)
            {
                List<LegOrderResult> legResults = mLegOrderResults[i];
                int lastRejectionCount = 0;

                // Counts Rejected results from the newest entry backward and stops at the first
                // other result, so only the current unbroken run counts: [Rejected, Filled,
                // Rejected, Rejected] gives 2.
                for (int j = legResults.Count - 1; j >= 0; j--)
                {
                    if (legResults[j].OrderResult == LegOrderResult.Result.Rejected)
                        lastRejectionCount++;
                    else
                        break;
                }

                // More than 10 means that 11 or more rejections in a row fail the leg; exactly 10
                // still passes.
                if (lastRejectionCount > 10)
                {
                    mExecReport.Append("Leg {0} has been rejected {1} times in a row.", i, lastRejectionCount);
                    Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Failed Validation. Rejected over 10 times. Leg [" + i.ToString() + "] [" +
                    mSpreaderMarket.LegMarkets[i].Market.Display.Description(true) + "]"), MessagePost.Asynchronous);
                    validationResult = SubmitOrderResult.Fail;
                }

                int lastCancelCount = 0;
                // The same backward count is made for Cancelled. A trailing Rejected stops it at
                // 0, so the two runs are never both nonzero for one leg.
                for (int j = legResults.Count - 1; j >= 0; j--)
                {
                    if (legResults[j].OrderResult == LegOrderResult.Result.Cancelled)
                        lastCancelCount++;
                    else
                        break;
                }

                // 21 or more consecutive cancels fail the leg; exactly 20 still passes.
                if (lastCancelCount > 20)
                {
                    mExecReport.Append("Leg {0} has been cancelled {1} times in a row.", i, lastCancelCount);
                    Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Failed Validation. Cancelled over 20 times. Leg [" + i.ToString() + "] [" +
                    mSpreaderMarket.LegMarkets[i].Market.Display.Description(true) + "]"), MessagePost.Asynchronous);
                    validationResult = SubmitOrderResult.Fail;
                }
            }

            // Success is returned only when no pass found a problem.
            return validationResult;
        }
        #endregion
        #endregion
        #endregion
    }
    #endregion
}

// ==============================
// end SpreaderWorkingOrder 
// ==============================
