/*
 * Runs the checks on a working spread order: the strategy price against the spread's high and low
 * limits, each leg's volume against the account's clip and position limits, and each leg's planned
 * quote prices against that leg market's limits. When a check fails, it labels the execution log
 * and posts an asynchronous notification to the host. When the caller asks, it also pushes a
 * rejection or cancellation update onto the order, finishes it and clears the pending action. It
 * also keeps the backout quote arrays current as leg orders drop, fill, reject, cancel or bust,
 * and can pull another working leg order after a rejection. Last, it reports open positions in the
 * account that touch the strategy or its legs, all through the order, spread market and
 * pending-action state shared across the partial class.
 */
using System.Collections.Generic;
using DALLEDEX.APIPlus;
using DALLEDEX.Messages;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Execution;
using DALLEDEX.T4Spreader.Execution.Report;
using DALLEDEX.T4Spreader.Position;

namespace DALLEDEX.T4Spreader.Execution
{
    internal partial class SpreaderWorkingOrder
    {
        #region Validation

        /// <summary>
        /// Compares the requested limit price in Order.Update.NewLimitPrice with the spread
        /// market's high and low price limits. The high limit is checked first and the method
        /// returns at the first breach, so a price breaking both limits reports only
        /// ExceededHighPriceLimit. bUpdateRevision and bFinishOrder act independently on a breach:
        /// neither, either or both may run. With no breach the preset Success is returned.
        /// </summary>
        private SubmitOrderResult ValidateSpreadPriceLimits(bool bUpdateRevision = false, bool bFinishOrder = false)
        {
            // Preset result; the catch block also returns it, so an exception while reading limits
            // or building messages ends the check as Success.
            SubmitOrderResult retVal = SubmitOrderResult.Success;

            try
            {
                SpreaderMarketPriceLimits oPriceLimits = mSpreaderMarket.GetSpreadPriceLimits();

                // Stays null when no limits object comes back, which makes the label below read
                // "No Limits"; otherwise it gathers a description of both sides and is later
                // overwritten with the breach text.
                string strPriceLimitErr = null;
                if (oPriceLimits != null)
                {
                    // A missing spread-level limit still lists the per-leg limits, so the log
                    // always shows what the legs allow on each side.
                    if (oPriceLimits.HighPrice != null)
                    {
                        strPriceLimitErr = " High (" + oPriceLimits.HighPrice.ToString() + ") Display (" +
                                           Price.ToDisplay(mSpreaderMarket, oPriceLimits.HighPrice) +
                                           ") Leg Highs {" + oPriceLimits.LegHighPriceLimits() + "}";
                    }
                    else
                    {
                        strPriceLimitErr = " No Spread Price High Limit. Leg Price Highs (" +
                                           oPriceLimits.LegHighPriceLimits() + ").";
                    }

                    // Appended to the high-side text so one label carries both sides of the
                    // limits.
                    if (oPriceLimits.LowPrice != null)
                    {
                        strPriceLimitErr = strPriceLimitErr + " Low (" + oPriceLimits.LowPrice.ToString() + ") Display (" +
                                           Price.ToDisplay(mSpreaderMarket, oPriceLimits.LowPrice) +
                                           ") Leg Lows {" + oPriceLimits.LegLowPriceLimits() + "}";
                    }
                    else
                    {
                        strPriceLimitErr = strPriceLimitErr + " No Spread Price Low Limit. Leg Price Lows (" +
                                           oPriceLimits.LegLowPriceLimits() + ").";
                    }
                }

                SpreaderExecution.Label(mOrder.Market.MarketID + " - Price Limits for OrdId (" + mOrder.UniqueID + ") " +
                                        (strPriceLimitErr != null ? strPriceLimitErr : "No Limits"));

                // The comparison is strict, so a price equal to the limit passes: with a high
                // limit of 105, a requested 106 is rejected and 105 is accepted.
                if (oPriceLimits.HighPrice != null &&
                    (Order.Update.NewLimitPrice > oPriceLimits.HighPrice.Value))
                {
                    strPriceLimitErr = "Strategy Price High Limit exceeded: " +
                                       Price.ToDisplay(mSpreaderMarket, oPriceLimits.HighPrice) + " (" +
                                       oPriceLimits.HighPrice.Value + ")";

                    SpreaderExecution.Label(mOrder.Market.MarketID + " - OrderId (" + mOrder.UniqueID + ") " +
                                            strPriceLimitErr);

                    // LowPrice is concatenated as an object here; C# string concatenation renders
                    // a null value as an empty string, so a missing low limit yields text like
                    // "(,105)".
                    Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID +
                                                                             " - Strategy Price Limits (" +
                                                                             oPriceLimits.LowPrice + "," +
                                                                             oPriceLimits.HighPrice.Value +
                                                                             "). Strategy Price: " +
                                                                             Order.Update.NewLimitPrice, "", false, ""),
#pragma warning disable 612
                        MessagePost.Asynchronous);
#pragma warning restore 612

                    // Soft reject of a revision: the order keeps its current volume as working
                    // volume, fills come from the balanced fill quantity or 0 when there is no
                    // fill tracker, and the pending action is cleared so the revision is no longer
                    // treated as in flight.
                    if (bUpdateRevision)
                    {
                        // The timestamp uses the host's remote clock when a host is attached and
                        // the local high-resolution clock otherwise.
                        SpreaderOrderUpdate oUpdate = new SpreaderOrderUpdate(mOrder)
                        {
                            SubmitTime = (Spreader.SpreaderHost == null) ? HighResolutionDateTime.Now
                                : Spreader.SpreaderHost.Host().RemoteTime(),
                            Change = OrderChange.OrderRejectSoft,
                            ResponsePending = ResponsePending.None,
                            Status = OrderStatus.OrderRejected,
                            StatusDetail = "Revision Rejected. Strategy Price High Limit [" +
                                           oPriceLimits.HighPrice.Value + "] Exceeded.",
                            WorkingVolume = Order.CurrentVolume,
                            TotalFillVolume = (mOrderFills != null) ? mOrderFills.BalancedQty : 0
                        };

                        mOrder.UpdateOrder(oUpdate);
                        mPendingAction = PendingOrderAction.None;
                    }

                    // Closes the remaining quantity with the breach text as the reason; this may
                    // follow the revision reject above in the same call.
                    if (bFinishOrder)
                    {
                        FinishOrder(OrderChange.ClosedRemainder, strPriceLimitErr);
                        mPendingAction = PendingOrderAction.None;
                    }

                    // Returning here means the low limit is not examined for this price.
                    return SubmitOrderResult.ExceededHighPriceLimit;
                }

                // Mirror of the high branch: only a price strictly below the low limit fails, so a
                // price equal to the low limit passes.
                if (oPriceLimits.LowPrice != null &&
                    (Order.Update.NewLimitPrice < oPriceLimits.LowPrice.Value))
                {
                    strPriceLimitErr = "Strategy Price Low Limit exceeded: " +
                                       Price.ToDisplay(mSpreaderMarket, oPriceLimits.LowPrice) + " (" +
                                       oPriceLimits.LowPrice.Value + ")";

                    SpreaderExecution.Label(mOrder.Market.MarketID + " - OrderId (" + mOrder.UniqueID + ") " +
                                            strPriceLimitErr);

                    Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID +
                                                                             " - Strategy Price Limits (" +
                                                                             oPriceLimits.LowPrice.Value + "," +
                                                                             oPriceLimits.HighPrice +
                                                                             "). Strategy Price: " +
                                                                             Order.Update.NewLimitPrice, "", false, ""),
#pragma warning disable 612
                        MessagePost.Asynchronous);
#pragma warning restore 612

                    // Same soft-reject revision update as the high branch, with the low limit
                    // named in the status detail.
                    if (bUpdateRevision)
                    {
                        SpreaderOrderUpdate oUpdate = new SpreaderOrderUpdate(mOrder)
                        {
                            SubmitTime = (Spreader.SpreaderHost == null) ? HighResolutionDateTime.Now
                                : Spreader.SpreaderHost.Host().RemoteTime(),
                            Change = OrderChange.OrderRejectSoft,
                            ResponsePending = ResponsePending.None,
                            Status = OrderStatus.OrderRejected,
                            StatusDetail = "Revision Rejected. Strategy Price Low Limit [" +
                                           oPriceLimits.LowPrice.Value + "] Exceeded.",
                            WorkingVolume = Order.CurrentVolume,
                            TotalFillVolume = (mOrderFills != null) ? mOrderFills.BalancedQty : 0
                        };

                        mOrder.UpdateOrder(oUpdate);
                        mPendingAction = PendingOrderAction.None;
                    }

                    if (bFinishOrder)
                    {
                        FinishOrder(OrderChange.ClosedRemainder, strPriceLimitErr);
                        mPendingAction = PendingOrderAction.None;
                    }

                    return SubmitOrderResult.ExceededLowPriceLimit;
                }
            }
            catch (System.Exception)
            {
                return retVal;
            }

            return retVal;
        }

        /// <summary>
        /// Checks each leg's signed volume for this order against the account's maximum clip size
        /// and maximum position, stopping at the first failing leg. With the default bForceSuccess
        /// it returns Success before any check. On failure with bFinishOrderUponFailure it labels,
        /// notifies, pushes a cancelled update carrying the requested values and finishes the
        /// order; the pending action is cleared on any failure.
        /// </summary>
        private SubmitOrderResult ValidateOrderForMaxLegSizes(bool bFinishOrderUponFailure = true,
            bool bForceSuccess = true)
        {
            SubmitOrderResult retVal = SubmitOrderResult.Success;

            // UI Submit using API now includes this check. Preset to success
            if (bForceSuccess)
                return retVal;

            // Without a spread market no leg is checked and Success is returned.
            if (mSpreaderMarket != null)
            {
                // Zero means no limit; both stay zero when the order's account is absent from the
                // host's account data, which skips every check.
                int iMaxLegClipSize = 0;
                int iMaxPositionSize = 0;

                if (mSpreaderMarket.Host.AccountData.Accounts.Contains(mOrder.Account.AccountID))
                {
                    Account oAccount = mSpreaderMarket.Host.AccountData.Accounts[mOrder.Account.AccountID];
                    iMaxLegClipSize = oAccount.MaxClipSize;
                    iMaxPositionSize = oAccount.MaxPosition;
                }

                if (iMaxLegClipSize != 0 || iMaxPositionSize != 0)
                {
                    // Check Volume accross all legs to ensure that this order fits within max. Allow for working orders over the same legs on the same account
                    string strErr = "";
                    // Index i addresses both this spread's LegMarkets and each other order's
                    // LegMarkets; the same-market filter below makes those leg lists the same
                    // strategy, so the indices line up.
                    for (int i = 0; i < mSpreaderMarket.Legs.Count; i++)
                    {
                        int otherWorkingPositiveVolume = 0;
                        int otherWorkingNegativeVolume = 0;
                        // Signed leg volume: order volume times the leg's trade ratio, negated for
                        // sell legs. For example, 5 spreads on a sell leg with ratio 2 give -10.
                        int thisOrderVolume =
                            mOrder.NewVolume * mSpreaderMarket.LegMarkets[i].LegDefinition.TradeRatio *
                            ((mSpreaderMarket.LegMarkets[i].LegDefinition.LegSide == BuySell.Buy) ? 1 : -1);

                        // Collect total working volume of strategy market
                        foreach (var item in Spreader.SpreaderHost.WorkingOrders())
                        {
                            // Counts other working orders on the same strategy market and account,
                            // excluding this order by unique ID, and splits their leg volume into
                            // buy and sell totals by this spread's leg side.
                            if (item.Value.Order.UniqueID != mOrder.UniqueID &&
                                item.Value.mSpreaderMarket.MarketID == mOrder.Market.MarketID &&
                                item.Value.Order.Account.AccountID == mOrder.Account.AccountID)
                            {
                                if (mSpreaderMarket.LegMarkets[i].LegDefinition.LegSide == BuySell.Buy)
                                {
                                    otherWorkingPositiveVolume += item.Value.Order.NewVolume *
                                                                  item.Value.mSpreaderMarket.LegMarkets[i]
                                                                      .LegDefinition.TradeRatio;
                                }
                                else
                                {
                                    otherWorkingNegativeVolume += item.Value.Order.NewVolume *
                                                                  item.Value.mSpreaderMarket.LegMarkets[i]
                                                                      .LegDefinition.TradeRatio;
                                }
                            }
                        }

                        // Traced only when other working volume exists; the logged net figure is
                        // the buy total minus the sell total.
                        if (otherWorkingPositiveVolume != 0 || otherWorkingNegativeVolume != 0)
                        {
                            TraceMarket((SpreaderMarket) mOrder.Market, mOrder.Market.MarketID + " Working Volume of [" +
                                                       (otherWorkingPositiveVolume - otherWorkingNegativeVolume)
                                                           .ToString() + "] (+" + otherWorkingPositiveVolume.ToString() +
                                                       ",-" + otherWorkingNegativeVolume.ToString() +
                                                       ") for constituent Market [" +
                                                       mSpreaderMarket.LegMarkets[i].Market.MarketID +
                                                       "] - Additional Volume Requested [" +
                                                       thisOrderVolume.ToString() + "]");
                        }

                        // check against max leg clip size
                        if (iMaxLegClipSize > 0 &&
                            (System.Math.Abs(thisOrderVolume) > iMaxLegClipSize))
                        {
                            // The clip test uses the absolute leg volume, so -10 on a sell leg
                            // fails a clip of 8. The position test runs only when the clip test
                            // passes for this leg.
                            retVal = SubmitOrderResult.ExceededLegMaxClipSize;

                            // int.MaxValue means no strategy clip could be derived, and the
                            // message then leaves it out.
                            int spreadMaxClipSize = GetSpreadMaximumClipSize();

                            strErr = "MaxClipSize of [" + iMaxLegClipSize.ToString() +
                                     "] has been exceeded for leg " +
                                     mSpreaderMarket.LegMarkets[i].Market.Display.Description(true) + "." +
                                     ((spreadMaxClipSize != int.MaxValue)
                                         ? " Strategy MaxClipSize [" + spreadMaxClipSize.ToString() + "]."
                                         : "");
                        }
                        else if (iMaxPositionSize > 0)
                        {
                            // Positions come back keyed by market ID for the account; a leg with
                            // no entry counts as flat.
                            Dictionary<string, int> aPositions = Spreader.GetOpenPositions(mOrder.Account.AccountID,
                                false, true, false);
                            int existingPosition = 0;
                            if (aPositions.ContainsKey(mSpreaderMarket.LegMarkets[i].Market.MarketID))
                            {
                                existingPosition = aPositions[mSpreaderMarket.LegMarkets[i].Market.MarketID];
                            }

                            // check against max position including existing
                            if (System.Math.Abs(thisOrderVolume + existingPosition) >
                                iMaxPositionSize)
                            {
                                // The signed order volume is added to the existing position, so an
                                // opposing order can reduce exposure: existing +4 with -10 gives
                                // |-6| = 6, which fails a max position of 5 and passes 6.
                                retVal = SubmitOrderResult.ExceededMaxPositionSize;

                                strErr = "MaxPositionSize of [" + iMaxPositionSize.ToString() +
                                         "] is exceeded for leg " +
                                         mSpreaderMarket.LegMarkets[i].Market.Display.Description(true) + ". Current open positions [" +
                                         existingPosition.ToString() + "] Requested Volume [" +
                                         thisOrderVolume.ToString() + "]";
                            }
                        }

                        // The break below ends the loop at the first failing leg, so later legs
                        // are not checked and strErr describes only that leg.
                        if (retVal != SubmitOrderResult.Success)
                        {
                            if (bFinishOrderUponFailure)
                            {
                                string strTrigger = "";

                                // The trigger marker only alters the log label text.
                                if (mSpreaderMarket.SpreadDefinition.PricingTrigger)
                                {
                                    strTrigger = "(Trigger)";
                                }

                                SpreaderExecution.Label(mOrder.Market.MarketID +
                                                        " - Custom Strategies ORDER " + strTrigger + " - " + "OrdId (" +
                                                        mOrder.UniqueID + ") Strategy (" +
                                                        mSpreaderMarket.SpreadDefinition.Description + ")");
                                SpreaderExecution.Label(mOrder.Market.MarketID + " - OrderId (" + mOrder.UniqueID +
                                                        ") " + strErr + ". Order Failed.");

                                Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Strategy Order Failed. " + strErr,
                                    "", false, ""),
#pragma warning disable 612
                                    MessagePost.Asynchronous);
#pragma warning restore 612

                                // The update reports the requested limit, stop, volume and max
                                // show as current values, with zero fills and a cancelled status.
                                SpreaderOrderUpdate oUpdate = new SpreaderOrderUpdate(mOrder)
                                {
                                    SubmitTime = (Spreader.SpreaderHost == null)
                                        ? HighResolutionDateTime.Now
                                        : Spreader.SpreaderHost.Host().RemoteTime(),
                                    Change = bFinishOrderUponFailure
                                        ? OrderChange.ClosedRemainder
                                        : Order.Update.Change,
                                    ResponsePending = ResponsePending.None,
                                    Status = bFinishOrderUponFailure
                                        ? OrderStatus.OrderCancelled
                                        : Order.Update.Status,
                                    StatusDetail = "",
                                    WorkingVolume = Order.Update.NewVolume,
                                    TotalFillVolume = 0,
                                    CurrentLimitPrice = Order.Update.NewLimitPrice,
                                    CurrentStopPrice = Order.Update.NewStopPrice,
                                    CurrentVolume = Order.Update.NewVolume,
                                    CurrentMaxShow = Order.Update.NewMaxShow
                                };

                                mOrder.UpdateOrder(oUpdate);
                                // The cancelled update is pushed first, then FinishOrder closes
                                // the remainder with the same error text.
                                FinishOrder(OrderChange.ClosedRemainder, strErr);
                            }

                            // Cleared on every failure, including when the order is left open
                            // because bFinishOrderUponFailure is false.
                            mPendingAction = PendingOrderAction.None;
                            break;
                        }
                    }
                }
            }

            return retVal;
        }

        /// <summary>
        /// Derives the whole-spread clip size from the account's per-leg clip limit. int.MaxValue
        /// is returned when the account is not found, its clip size is zero or less, no leg has a
        /// positive trade ratio, or an exception occurs; callers treat that value as no strategy
        /// clip.
        /// </summary>
        private int GetSpreadMaximumClipSize()
        {
            int retVal = int.MaxValue;

            try
            {
                // Max Clip Size
                int iMaxLegClipSize = 0;

                if (mSpreaderMarket.Host.AccountData.Accounts.Contains(mOrder.Account.AccountID))
                {
                    Account oAccount = mSpreaderMarket.Host.AccountData.Accounts[mOrder.Account.AccountID];
                    iMaxLegClipSize = oAccount.MaxClipSize;
                }

                if (iMaxLegClipSize > 0)
                {
                    for (int i = 0; i < mSpreaderMarket.Legs.Count; i++)
                    {
                        // Legs with a ratio of zero or less are skipped, which also keeps the
                        // division below from dividing by zero.
                        if (mSpreaderMarket.LegMarkets[i].LegDefinition.TradeRatio > 0)
                        {
                            // The strategy clip size is the smallest whole number of spreads that
                            // keeps every leg within the leg clip. For example, a clip of 10 with
                            // ratios 1 and 3 gives min(10, 3) = 3; the integer division
                            // truncates.
                            retVal = System.Math.Min(retVal,
                                iMaxLegClipSize /
                                mSpreaderMarket.LegMarkets[i].LegDefinition.TradeRatio);
                        }
                    }
                }
            }
            catch (System.Exception)
            {
                return retVal;
            }

            return retVal;
        }

        /// <summary>
        /// Checks every planned quote price in the execution plan against its leg market's limits,
        /// only for price-quoted spreads; other quotation methods return Success. execplan[i] is
        /// paired with LegMarkets[i], so both must follow the same leg order. Every quote is
        /// checked and each breach is labelled and logged; the last breach found sets the result
        /// and the failed-market text.
        /// </summary>
        private SubmitOrderResult ValidateOrderPriceLimits(ExecutionPlanLog log, PriceQuotes[] execplan,
            ref string psFailedMarket, bool pbEdit = true)
        {
            SubmitOrderResult retVal = SubmitOrderResult.Success;

            if (mSpreaderMarket.SpreadDefinition.QuotationMethod == QuotationMethod.Price)
            {
                for (int i = 0; i < execplan.Length; i++)
                {
                    // Legs with no planned volume are not price-checked; with pbEdit they only get
                    // a log label.
                    if (execplan[i].TotalVolume > 0)
                    {
                        Market oLegMarket = mSpreaderMarket.LegMarkets[i].Market;
                        MarketPriceLimits oPriceLimits = oLegMarket.GetPriceLimits();

                        // A leg market with neither limit skips the quote scan.
                        if (oPriceLimits.HighPrice != null || oPriceLimits.LowPrice != null)
                        {
                            foreach (PriceQuote item in execplan[i])
                            {
                                // Strict comparison: a quote price equal to the high limit passes.
                                if ((oPriceLimits.HighPrice != null) &&
                                    (item.Price.Value > oPriceLimits.HighPrice.Value))
                                {
                                    SpreaderExecution.Label(mOrder.Market.MarketID + ":" + oLegMarket.MarketID +
                                                            " - Validation Failure: Submit Price of " +
                                                            item.Price.Value.ToString() +
                                                            " exceeds high limit of " +
                                                            oPriceLimits.HighPrice.Value.ToString());

                                    retVal = SubmitOrderResult.ExceededHighLegLimit;

                                    log.Append(i,
                                        "Submit price {0} exceeds high limit price of {1} for market {2}",
                                        item.Price.Value, oPriceLimits.HighPrice.Value,
                                        oLegMarket.Display.Description(true));

                                    // A caller passing null gets no description back; any non-null
                                    // value is overwritten with the leg description and the
                                    // breaching comparison, e.g. "(106 > 105)".
                                    if (psFailedMarket != null)
                                        psFailedMarket = oLegMarket.Display.Description(true) + " (" +
                                                         item.Price.Value.ToString() + " > " +
                                                         oPriceLimits.HighPrice.Value.ToString() + ")";
                                }

                                // Checked after the high test on the same quote, so a later low
                                // breach overwrites an earlier high result code.
                                if ((oPriceLimits.LowPrice != null) && (item.Price.Value < oPriceLimits.LowPrice.Value))
                                {
                                    SpreaderExecution.Label(mOrder.Market.MarketID + ":" + oLegMarket.MarketID +
                                                            " - Validation Failure: Submit Price of " +
                                                            item.Price.Value.ToString() +
                                                            " below low limit of " +
                                                            oPriceLimits.LowPrice.Value.ToString());

                                    retVal = SubmitOrderResult.ExceededLowLegLimit;

                                    log.Append(i,
                                        "Submit price {0} exceeds low limit price of {1} for market {2}",
                                        item.Price.Value,
                                        oPriceLimits.LowPrice.Value, oLegMarket.Display.Description(true));

                                    if (psFailedMarket != null)
                                        psFailedMarket = oLegMarket.Display.Description(true) + " (" +
                                                         item.Price.Value.ToString() + " < " +
                                                         oPriceLimits.LowPrice.Value.ToString() + ")";
                                }
                            }
                        }
                    }
                    else
                    {
                        if (pbEdit)
                            SpreaderExecution.Label(mOrder.Market.MarketID + ":" +
                                                    mSpreaderMarket.LegMarkets[i].Market.MarketID +
                                                    " - Zero volume for this leg on execution plan.");
                    }
                }
            }

            return retVal;
        }

        /// <summary>
        /// Updates the backout quotes from a leg order event while a backout runs and reports
        /// whether the backout is done. Tagged drops, tagged rejects and cancellations zero the
        /// matching quotes and count toward completion. Fills, busts, untagged drops and rejects,
        /// and other changes on a matching market return false at once. It returns true only if no
        /// leg has volume left afterwards or the zeroing count reaches the number of legs.
        /// </summary>
        private bool AdjustBackoutBalance(Order poOrder, Trade poTrade = null)
        {
            bool retVal = false;

            if (mBackoutPlanInProgress && poOrder != null)
            {
                if (moExecutionStrategyBackoutQuotes != null)
                {
                    // Counts zeroed quotes plus legs already at zero; a leg with several matching
                    // quotes can add more than one, since zeroed quotes are counted one by one.
                    int valuesAtZero = 0;

                    for (int i = 0; i < moExecutionStrategyBackoutQuotes.Length; i++)
                    {
                        if (moExecutionStrategyBackoutQuotes[i].TotalVolume != 0)
                        {
                            foreach (PriceQuote priceQuote in moExecutionStrategyBackoutQuotes[i])
                            {
                                if (poOrder.Market.MarketID == priceQuote.Market.MarketID)
                                {
                                    // A tagged drop zeroes the quote, counts it, and then falls
                                    // through the checks below without further effect; an untagged
                                    // drop stops processing.
                                    if (poOrder.Change == OrderChange.Drop)
                                    {
                                        if (poOrder.Tag != null && poOrder.Tag != "")
                                        {
                                            // Required to receive acknowledgement from the market
                                            valuesAtZero++;
                                            priceQuote.SetVolume(0);
                                        }
                                        else
                                        {
                                            return false;
                                        }
                                    }
                                    else if (poOrder.Change == OrderChange.OrderFilled)
                                    {
                                        if (poOrder.Tag != null && poOrder.Tag != "" && poTrade != null)
                                        {
                                            // A tagged fill with a trade reduces the quote by the
                                            // traded volume, floored at zero: 5 remaining and a
                                            // fill of 2 leaves 3. Other fills change nothing.
                                            priceQuote.SetVolume(System.Math.Max((priceQuote.Volume - poTrade.Volume), 0));
                                        }

                                        // A fill never completes the backout here, even when the
                                        // quote reaches zero.
                                        return false;
                                    }
                                    else if ((poOrder.Change == OrderChange.TradeBusted) && poTrade != null)
                                    {
                                        // Only negative busts adjust the plan; adding the negative
                                        // volume shrinks the quote, floored at zero. For example,
                                        // 5 remaining and a bust of -2 leaves 3, which is then
                                        // rebalanced through BalanceBackoutPerBustedFill.
                                        if (poTrade.Volume < 0)
                                        {
                                            if (poOrder.Tag != null && poOrder.Tag != "")
                                            {
                                                priceQuote.SetVolume(System.Math.Max((priceQuote.Volume + poTrade.Volume), 0));

                                                if (priceQuote.Volume > 0)
                                                {
                                                    BalanceBackoutPerBustedFill(poOrder, priceQuote, true);
                                                }
                                            }
                                            else
                                            {
                                                priceQuote.SetVolume(System.Math.Max((priceQuote.Volume + poTrade.Volume), 0));

                                                if (priceQuote.Volume > 0)
                                                {
                                                    BalanceBackoutPerBustedFill(poOrder, priceQuote, true);
                                                }
                                            }
                                        }

                                        return false;
                                    }

                                    // A drop that counts falls through to here. It is skipped by
                                    // the branches below, so it reaches the completion check.
                                    if (poOrder.Change == OrderChange.OrderReject)
                                    {
                                        if (poOrder.Tag != null && poOrder.Tag != "")
                                        {
                                            // Required to receive acknowledgement from the market
                                            valuesAtZero++;
                                            priceQuote.SetVolume(0);
                                        }
                                        else
                                        {
                                            return false;
                                        }
                                    }
                                    else if (poOrder.Status == OrderStatus.OrderCancelled && poOrder.Change != OrderChange.Drop)
                                    {
                                        valuesAtZero++;
                                        priceQuote.SetVolume(0);
                                    }
                                    else if (poOrder.Change != OrderChange.Drop)
                                    {
                                        // Any other change on a matching market ends processing
                                        // without completion, while a counted drop passes through
                                        // untouched.
                                        return false;
                                    }
                                }
                            }
                        }
                        else
                        {
                            // For a leg already at zero, a bust rebuilds the first matching quote:
                            // a tagged order resets it to the busted amount, so a bust of -3 sets
                            // it to 3, otherwise the bust is added to the current volume. Any
                            // other event treats the leg as complete.
                            if ((poOrder.Change == OrderChange.TradeBusted) && poTrade != null)
                            {
                                foreach (var item in moExecutionStrategyBackoutQuotes[i])
                                {
                                    if (poOrder.Market.MarketID == item.Market.MarketID)
                                    {
                                        if (poTrade.Volume < 0)
                                        {
                                            if (poOrder.Tag != null && poOrder.Tag != "")
                                            {
                                                // reset to original for attempt to rebuild
                                                item.SetVolume(-(poTrade.Volume));
                                            }
                                            else
                                            {
                                                item.SetVolume(item.Volume + poTrade.Volume);
                                            }
                                        }

                                        break;
                                    }
                                }
                            }
                            else
                            {
                                // Assume Complete
                                valuesAtZero++;
                            }
                        }
                    }

                    // Recounts legs with volume after all the updates above, so zeroing done in
                    // this call is reflected.
                    int totalNonZeroValues = 0;

                    // Check for completion
                    for (int i = 0; i < moExecutionStrategyBackoutQuotes.Length; i++)
                    {
                        if (moExecutionStrategyBackoutQuotes[i].TotalVolume != 0)
                        {
                            totalNonZeroValues++;
                        }
                    }

                    // Example: two legs, leg 0 already at zero counts 1 and a tagged drop zeroing
                    // leg 1's matching quote counts 1, so 2 >= 2 completes the plan.
                    if (totalNonZeroValues == 0 || valuesAtZero >= moExecutionStrategyBackoutQuotes.Length)
                    {
                        retVal = true;

                        // The label reads Trade completed for a drop and Reject for anything else,
                        // cancellations included.
                        SpreaderExecution.Label(mOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID +
                                                 ") LegOrdId (" +
                                                 poOrder.UniqueID + ") - Backout plan exclusion on " +
                                                 ((poOrder.Change == OrderChange.Drop)
                                                     ? "Trade completed"
                                                     : "Reject"));
                    }
                }
            }

            return retVal;
        }

        /// <summary>
        /// Handles an untagged leg order on a market that still has backout volume by pulling one
        /// other working leg order on that market. It stops at the first such order, sends a single
        /// pull message, labels and notifies, and returns true. It returns false when no backout
        /// runs, the order is tagged, or no other working order matches.
        /// </summary>
        private bool CheckLegRejectionForWorkingReversals(Order poOrder)
        {
            bool retVal = false;

            if (mBackoutPlanInProgress && poOrder != null && (poOrder.Tag == null || poOrder.Tag == ""))
            {
                if (moExecutionStrategyBackoutQuotes != null)
                {
                    for (int i = 0; i < moExecutionStrategyBackoutQuotes.Length; i++)
                    {
                        if (moExecutionStrategyBackoutQuotes[i].TotalVolume != 0)
                        {
                            foreach (PriceQuote priceQuote in moExecutionStrategyBackoutQuotes[i])
                            {
                                if (poOrder.Market.MarketID == priceQuote.Market.MarketID)
                                {
                                    // check working strategy backout orders and attempt to cancel.
                                    for (int workingStrategyIndex = 0; workingStrategyIndex < mLegWorkingOrders.Length; workingStrategyIndex++)
                                    {
                                        if (mLegWorkingOrders[workingStrategyIndex].Count > 0)
                                        {
                                            foreach (KeyValuePair<string, Order> legOrder in mLegWorkingOrders[workingStrategyIndex])
                                            {
                                                // The triggering order is excluded by unique ID, so
                                                // only a different working order on the same market
                                                // is pulled.
                                                if (legOrder.Value.Market.MarketID == poOrder.Market.MarketID &&
                                                     legOrder.Value.UniqueID != poOrder.UniqueID)
                                                {
                                                    // Account, market and exchange come from the
                                                    // triggering order; the target is named by the
                                                    // working order's unique ID in the first entry
                                                    // created by Add().
                                                    MsgOrderPull2 msgPull = new MsgOrderPull2();

                                                    msgPull.AccountID = poOrder.Account.AccountID;
                                                    msgPull.MarketID = poOrder.Market.MarketID;
                                                    msgPull.ExchangeID = poOrder.Market.Exchange.ExchangeID;
                                                    msgPull.Time = (Spreader.SpreaderHost == null)
                                                        ? HighResolutionDateTime.Now
                                                        : Spreader.SpreaderHost.Host().RemoteTime();
                                                    msgPull.AppType = ApplicationType.OrderManager;

#pragma warning disable 612,618
                                                    msgPull.ATSRegulatoryID = System.Convert.ToInt32(ATSRegulatoryIDType.ATSRegulatoryIDTypeCME).ToString();
#pragma warning restore 612,618

                                                    msgPull.Add();
                                                    msgPull[0].UniqueID = legOrder.Value.UniqueID;

                                                    // Returning true right after sending means the pull
                                                    // was requested, not that the cancel was confirmed.
                                                    Spreader.SpreaderHost.Host().SendMessage(msgPull);

                                                    SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrderId (" + this.mOrder.UniqueID + ") LegOrderId (" + legOrder.Value.UniqueID + " ) - Attempted cancel of working backout order.");

                                                    Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(this.mOrder.UniqueID + " - Attempted cancel of working reverse strategy order. LegOrdID ["+ legOrder.Value.UniqueID + "]", "", false, ""),
#pragma warning disable 612
                                                        MessagePost.Asynchronous);
#pragma warning restore 612
                                                    return true;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }

            return retVal;
        }

        /// <summary>
        /// Reports whether the account holds an open position in any leg market or in the strategy
        /// market, posting a notice for each when pbNotifyAccountActivity is set. For a
        /// strategy-market position it also checks that every leg holds a matching position and
        /// marks the notice Unbalanced otherwise. The balance result changes only the notice text,
        /// not the return value, and any exception returns false.
        /// </summary>
        private bool CheckRelatedOpenPositions(string psAccount, bool pbNotifyAccountActivity = true)
        {
            bool retVal = false;

            try
            {
                Dictionary<string, int> aPositions = Spreader.GetOpenPositions(psAccount, false, true, false);

                // An empty position set leaves the result false.
                if (aPositions.Count > 0)
                {
                    // check position legs of strategy
                    foreach (LegMarket item in mSpreaderMarket.LegMarkets)
                    {
                        // Each leg with a position sets the result, and the loop continues so
                        // every such leg gets its own notice.
                        if (aPositions.ContainsKey(item.Market.MarketID))
                        {
                            if (pbNotifyAccountActivity)
                            {
                                Spreader.SpreaderHost.PostMessage(
                                    SpreaderNotification.LabelWithNotification(
                                        mOrder.UniqueID + " - Related Open Position (Leg): MarketID [" +
                                        item.Market.MarketID + "] Description [" +
                                        item.Market.Display.Description(true) + "] (" +
                                        aPositions[item.Market.MarketID].ToString() +
                                        ") AccountID (" + psAccount + ")", "", false),
#pragma warning disable 612
                                    MessagePost.Asynchronous);
#pragma warning restore 612
                            }

                            retVal = true;
                        }
                    }

                    // check reverse market for strategy
                    if (aPositions.ContainsKey(mOrder.Market.MarketID))
                    {
                        // The strategy position sets the expected leg positions: each leg should
                        // carry its side's sign times the strategy sign, be at least ratio times
                        // the strategy size, and be exactly that multiple.
                        bool bMisPostedPosition = false;
                        int positionDesired = aPositions[mOrder.Market.MarketID];
                        // A zero position counts as positive here, as it does for legSign below.
                        int strategySign = (positionDesired < 0) ? -1 : 1;

                        for (int i = 0; i < mSpreaderMarket.LegMarkets.Count; i++)
                        {
                            LegMarket item = mSpreaderMarket.LegMarkets[i];
                            if (aPositions.ContainsKey(item.Market.MarketID))
                            {
                                int legPosition = aPositions[item.Market.MarketID];

                                int legSign = (legPosition < 0) ? -1 : 1;
                                int legDirection = ((item.LegDefinition.LegSide == BuySell.Buy) ? 1 : -1);
                                int legDesired = item.LegDefinition.TradeRatio * positionDesired;

                                // Worked example: strategy -2 with a sell leg of ratio 3. The
                                // expected sign is -1 × -1 = +1, and legDesired is 3 × -2 = -6,
                                // whose sign follows the strategy, so only its size matters below.
                                // A leg position of +6 passes all three tests.
                                if (legSign != legDirection * strategySign)
                                {
                                    bMisPostedPosition = true;
                                    break;
                                }

                                if (System.Math.Abs(legPosition) < System.Math.Abs(legDesired))
                                {
                                    bMisPostedPosition = true;
                                    break;
                                }

                                // With legDesired -6, a leg of +9 fails since 9 % -6 = 3; +12
                                // passes the modulo, but 12 / 3 = 4 differs from 2, so the extra
                                // is taken as another strategy's position.
                                if ((legPosition % legDesired != 0) ||
                                    ((System.Math.Abs(positionDesired) !=
                                      System.Math.Abs(legPosition / item.LegDefinition.TradeRatio))))
                                {
                                    // another strategy
                                    bMisPostedPosition = true;
                                    break;
                                }
                            }
                            else
                            {
                                // A leg with no position at all marks the strategy position
                                // unbalanced.
                                bMisPostedPosition = true;
                                break;
                            }
                        }

                        if (pbNotifyAccountActivity)
                        {
                            Spreader.SpreaderHost.PostMessage(
                                SpreaderNotification.LabelWithNotification(
                                    mOrder.UniqueID + " - Strategy Open Position" +
                                    ((bMisPostedPosition) ? " (Unbalanced):" : ":") + " MarketID [" +
                                    mOrder.Market.MarketID + "] Description [" +
                                    mSpreaderMarket.SpreadDefinition.Description + "] (" +
                                    positionDesired.ToString() +
                                    ") AccountID (" + psAccount + ")", "", false),
#pragma warning disable 612
                                MessagePost.Asynchronous);
#pragma warning restore 612
                        }

                        // A strategy-market position alone makes the result true, balanced or not.
                        retVal = true;
                    }
                }
            }
            catch (System.Exception)
            {
                return false;
            }

            return retVal;
        }

        #endregion
    }
}
