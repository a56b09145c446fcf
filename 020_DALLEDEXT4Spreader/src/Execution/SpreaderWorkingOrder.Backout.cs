/*
 * Builds and submits a reverse (backout) plan for a spread working order after one of its leg
 * orders is rejected or cancelled. OnReverseStrategyThread walks the current per-leg execution
 * plan. For each leg it reverses the side, reprices by slop ticks or at the live best bid/offer,
 * and sets the volume from fills, working orders or the latest leg order result. It then checks an
 * iteration cap and a leg-order count, and either passes the plan to SubmitBackoutOrders, pulls
 * working legs, or fails the order. SubmitBackoutOrders submits through SubmitOrders, marks the
 * backout as in progress, notifies the host and raises the back-out event.
 */
using System;
using System.Linq;
using System.Threading;
using System.Collections.Generic;

using DALLEDEX.Messages;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Position;

using DALLEDEX.T4Spreader.Execution.Report;

namespace DALLEDEX.T4Spreader.Execution
{
    /// <summary>
    /// Top-level execution working order description of the state of an execution.
    /// </summary>
    internal partial class SpreaderWorkingOrder
    {
        /// <summary>
        /// Builds the reverse (backout) plan from the current execution plan after a leg rejection or cancellation
        /// and submits it when it holds leg order volume.
        /// </summary>
        /// <param name="poCurrentExecPlan"></param>
        /// <param name="poOrder"></param>
        /// <returns></returns>
        private bool OnReverseStrategyThread(PriceQuotes[] poCurrentExecPlan, DALLEDEX.APIPlus.Order poOrder, bool pbAtBestAvailableBidOffer = false, bool pbSubmitAction = true)
        {
            // Stays false on every path except a successful SubmitBackoutOrders call, so the
            // caller gets true only when backout orders were actually sent; a null plan skips
            // straight to the exit log and returns false.
            bool lbSubmittingOrders = false;
            if (poCurrentExecPlan != null)
            {
                // Pauses the calling thread for 300 ms before the plan is read; every later read
                // of fills, working orders, leg results and market depth happens after this pause.
                Thread.Sleep(300);
                /// <summary>copy execution plan which will be the default reverse execution plan</summary>
                ExecutionPlanLog loExecutionPlan = new ExecutionPlanLog(this.mSpreaderMarket);
                // One slot per leg, in the same order as the current plan; the index liLegMarket
                // ties each slot to the matching entries of LegMarkets, mExecutionFillCalc,
                // mLegOrderResults and mLegWorkingOrders.
                PriceQuotes[] loReverseExecPlan = new PriceQuotes[poCurrentExecPlan.Length];

                // Advanced once per PriceQuotes at the bottom of the loop; after the loop it
                // equals the plan length, and a value of zero is how an empty plan is detected
                // further down.
                int liLegMarket = 0;
                
                foreach (PriceQuotes loPriceQuotes in poCurrentExecPlan)
                {
                    for (int liListIndex = 0; liListIndex < loPriceQuotes.Count; liListIndex++)
                    {
                        // The log indexes this.mOrder.Market.Legs by the same leg index, so the
                        // plan must not have more entries than the order has legs.
                        SpreaderExecution.Label(this.mOrder.Market.MarketID + " - REVERSE STRATEGY (Backout). Current Execution plan: Price [" + loPriceQuotes[liListIndex].Price.Value.ToString() + "] Vol [" + loPriceQuotes[liListIndex].Volume.ToString() + "] Side [" + loPriceQuotes[liListIndex].Side.ToString() + "] TotVol [" + loPriceQuotes.TotalVolume.ToString() + "] LegMarket [" + this.mOrder.Market.Legs[liLegMarket].Market.Display.Description(true) + "]");
                    }
                    // The slot starts out as the leg's current quotes, and every later change for
                    // this leg (ReverseSide, SetPrice, SetVolume, Add) goes through this slot.
                    loReverseExecPlan[liLegMarket] = loPriceQuotes;

                    // adding re-balancing algorithm via reverse strategy
                    if (loPriceQuotes.TotalVolume > 0)
                    {
                        // For legs with planned volume, only legs on a market other than the
                        // triggering order's market are reversed and repriced; the triggering
                        // order's own leg is pulled by setting its volume to zero.
                        if (loPriceQuotes.Market.MarketID != poOrder.Market.MarketID)
                        {
                            // Only the first quote of the leg is reversed and repriced; any
                            // further quotes keep their original side and price.
                            loReverseExecPlan[liLegMarket][0].ReverseSide();
                            // Slop ticks take precedence: when SlopTicksBackOut is positive,
                            // pbAtBestAvailableBidOffer is not consulted for this leg, and with
                            // neither set the reversed quote keeps its planned price.
                            if (this.mSpreaderMarket.LegMarkets[liLegMarket].LegDefinition.SlopTicksBackOut > 0)
                            {
                                if (liLegMarket < this.mSpreaderMarket.LegMarkets.Count)
                                {
                                    // Repricing happens only when the leg market at this index has
                                    // the same MarketID as the quote's market; otherwise the
                                    // reversed quote keeps its planned price.
                                    if (this.mSpreaderMarket.LegMarkets[liLegMarket].Market.MarketID == loPriceQuotes.Market.MarketID)
                                    {
                                        // A reversed Buy is moved up and a reversed Sell down, so
                                        // the backout order is priced through the market by the
                                        // slop amount.
                                        int liReverseStrategyTicks = (loReverseExecPlan[liLegMarket][0].Side == BuySell.Buy) ? 1 : -1; // Sweep one leg and let legs reject into the other direction, backout will reverse plan
                                        // Example: reversed side Buy, average price 100,
                                        // SlopTicksBackOut 2 gives AddIncrements(market, +2) on
                                        // 100; for a Sell the same slop gives -2. A null
                                        // AveragePrice falls back to the default Price value.
                                        loReverseExecPlan[liLegMarket][0].SetPrice(loPriceQuotes.AveragePrice.GetValueOrDefault().AddIncrements(this.mSpreaderMarket, liReverseStrategyTicks * this.mSpreaderMarket.LegMarkets[liLegMarket].LegDefinition.SlopTicksBackOut));
                                    }
                                }
                            }
                            /// then back out to at best bid/offer
                            else if (pbAtBestAvailableBidOffer)
                            {
                                if (liLegMarket < this.mSpreaderMarket.LegMarkets.Count)
                                {
                                    LegMarket loLegMarket = this.mSpreaderMarket.LegMarkets[liLegMarket];
                                    if (loLegMarket.Market.MarketID == loPriceQuotes.Market.MarketID)
                                    {
                                        // Depth is read live for this leg: a Buy takes the best
                                        // offer and a Sell the best bid, but only if that side is
                                        // not empty and shows at least one lot; otherwise the
                                        // planned price stays.
                                        DALLEDEX.APIPlus.MarketDepth loMarketDepth = loLegMarket.Market.GetDepth();
                                        if (loReverseExecPlan[liLegMarket][0].Side == BuySell.Buy && !(loMarketDepth.BestOffer.IsEmpty) && loMarketDepth.BestOffer.Volume >= 1)
                                        {
                                            loReverseExecPlan[liLegMarket][0].SetPrice(loMarketDepth.BestOffer.Price.GetValueOrDefault());
                                        }
                                        else if (loReverseExecPlan[liLegMarket][0].Side == BuySell.Sell && !(loMarketDepth.BestBid.IsEmpty) && loMarketDepth.BestBid.Volume >= 1)
                                        {
                                            loReverseExecPlan[liLegMarket][0].SetPrice(loMarketDepth.BestBid.Price.GetValueOrDefault());
                                        }
                                    }
                                }
                            }
                        }
                        else
                        {
                            /// pull this order
                            loReverseExecPlan[liLegMarket][0].SetVolume(0);
                            // The logged TotalVolume comes from the fill calculator for this leg,
                            // not from the plan volume that was just zeroed.
                            SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Custom Strategies Order Zero Volume Set: OrdId (" + this.mOrder.UniqueID + ") Index=" + liLegMarket.ToString() + " TotalVolume=" + mExecutionFillCalc[liLegMarket].TotalVolume.ToString());
                        }
                    }
                    else
                    {
                        /// must be re-balancing...
                        int[] laiUnbalancedQtys = this.mExecutionFillCalc.GetUnbalancedQtys();

                        // Legs without planned volume are handled only when the unbalanced
                        // quantity at this index is exactly zero; a non-zero entry, or an array
                        // too short to hold this index, leaves the slot as it came from the
                        // current plan.
                        if (laiUnbalancedQtys.Length > liLegMarket && laiUnbalancedQtys[liLegMarket] == 0)
                        {
                            /// looking to complete an un-balance
                            if ((loReverseExecPlan[liLegMarket].Count > 0))
                            {
                                // These are the same reverse-and-reprice steps used for legs with
                                // planned volume, applied here only because the slot still holds
                                // quotes.
                                loReverseExecPlan[liLegMarket][0].ReverseSide();
                                if (this.mSpreaderMarket.LegMarkets[liLegMarket].LegDefinition.SlopTicksBackOut > 0)
                                {
                                    if (liLegMarket < this.mSpreaderMarket.LegMarkets.Count)
                                    {
                                        if (this.mSpreaderMarket.LegMarkets[liLegMarket].Market.MarketID == loPriceQuotes.Market.MarketID)
                                        {
                                            int liReverseStrategyTicks = (loReverseExecPlan[liLegMarket][0].Side == BuySell.Buy) ? 1 : -1; // Sweep one leg and let legs reject into the other direction, backout will reverse plan
                                            loReverseExecPlan[liLegMarket][0].SetPrice(loPriceQuotes.AveragePrice.GetValueOrDefault().AddIncrements(this.mSpreaderMarket, liReverseStrategyTicks * this.mSpreaderMarket.LegMarkets[liLegMarket].LegDefinition.SlopTicksBackOut));
                                        }
                                    }
                                }
                                /// or back out to at best bid/offer
                                else if (pbAtBestAvailableBidOffer)
                                {
                                    if (liLegMarket < this.mSpreaderMarket.LegMarkets.Count)
                                    {
                                        LegMarket loLegMarket = this.mSpreaderMarket.LegMarkets[liLegMarket];
                                        if (loLegMarket.Market.MarketID == loPriceQuotes.Market.MarketID)
                                        {
                                            DALLEDEX.APIPlus.MarketDepth loMarketDepth = loLegMarket.Market.GetDepth();
                                            if (loReverseExecPlan[liLegMarket][0].Side == BuySell.Buy && !(loMarketDepth.BestOffer.IsEmpty) && loMarketDepth.BestOffer.Volume >= 1)
                                            {
                                                loReverseExecPlan[liLegMarket][0].SetPrice(loMarketDepth.BestOffer.Price.GetValueOrDefault());
                                            }
                                            else if (loReverseExecPlan[liLegMarket][0].Side == BuySell.Sell && !(loMarketDepth.BestBid.IsEmpty) && loMarketDepth.BestBid.Volume >= 1)
                                            {
                                                loReverseExecPlan[liLegMarket][0].SetPrice(loMarketDepth.BestBid.Price.GetValueOrDefault());
                                            }
                                        }
                                    }
                                }

                                // With no fills on this leg, the backout volume is taken from an
                                // open working order on the leg instead of from fills.
                                if (this.mExecutionFillCalc[liLegMarket].TotalVolume == 0)
                                {
                                    // -1 means no qualifying working order was found; any real
                                    // CurrentVolume, including 0, replaces it.
                                    int tmpTotalCloseVol = -1;
                                    // Every working order of this leg on a market other than the
                                    // triggering order's is visited, and each overwrites the
                                    // previous value, so the last one enumerated decides the
                                    // volume.
                                    foreach (KeyValuePair<string, DALLEDEX.APIPlus.Order> item in mLegWorkingOrders[liLegMarket])
                                    {
                                        /// get just the close side
                                        if (item.Value.Market.MarketID != poOrder.Market.MarketID)
                                        {
                                            tmpTotalCloseVol = item.Value.CurrentVolume;
                                        }
                                    }
                                    if (tmpTotalCloseVol != -1)
                                    {
                                        bool lbOrderLimitsBackout = false;
                                        // The bounds checks let a missing or empty result list
                                        // fall through to setting the volume; only when the leg's
                                        // latest result is Rejected or Cancelled is the quote
                                        // zeroed instead.
                                        if (this.mLegOrderResults.Length > liLegMarket && this.mLegOrderResults[liLegMarket].Count > 0)
                                        {
                                            // Only the last entry in the leg's result list is
                                            // considered; earlier results are ignored.
                                            LegOrderResult.Result eLegOrderResult = this.mLegOrderResults[liLegMarket][this.mLegOrderResults[liLegMarket].Count - 1].OrderResult;
                                            if (eLegOrderResult == LegOrderResult.Result.Rejected || eLegOrderResult == LegOrderResult.Result.Cancelled)
                                            {
                                                loReverseExecPlan[liLegMarket][0].SetVolume(0);
                                                lbOrderLimitsBackout = true;
                                                SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Custom Strategies Order Backout Volume Not Set (per previous rejection/cancellation) : OrdId (" + this.mOrder.UniqueID + ") Index=" + liLegMarket.ToString() + " TotalVolume" + mExecutionFillCalc[liLegMarket].TotalVolume.ToString());
                                            }
                                        }
                                        if (!lbOrderLimitsBackout)
                                        { 
                                            // Example: the close-side working order has
                                            // CurrentVolume 3 and the latest result is neither
                                            // Rejected nor Cancelled, so the reversed quote gets
                                            // volume 3.
                                            loReverseExecPlan[liLegMarket][0].SetVolume(tmpTotalCloseVol);
                                            SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Custom Strategies Order Backout Volume Set: OrdId (" + this.mOrder.UniqueID + ") Index=" + liLegMarket.ToString() + " TotalVolume" + mExecutionFillCalc[liLegMarket].TotalVolume.ToString());
                                        }
                                    }
                                    else
                                    {
                                        // Reached when no working order on another market exists
                                        // for this leg; the reversed quote keeps whatever volume
                                        // it already had.
                                        SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Custom Strategies Order Backout Volume Not Set: OrdId (" + this.mOrder.UniqueID + ") Index=" + liLegMarket.ToString() + " TotalVolume" + mExecutionFillCalc[liLegMarket].TotalVolume.ToString());
                                    }
                                }
                                else
                                {
                                    // The leg has fills, so the backout volume is the filled
                                    // total, unless the leg's latest order result is Rejected or
                                    // Cancelled, in which case it is zero.
                                    bool lbOrderLimitsBackout = false;
                                    if (this.mLegOrderResults.Length > liLegMarket && this.mLegOrderResults[liLegMarket].Count > 0)
                                    {
                                        LegOrderResult.Result eLegOrderResult = this.mLegOrderResults[liLegMarket][this.mLegOrderResults[liLegMarket].Count - 1].OrderResult;
                                        if (eLegOrderResult == LegOrderResult.Result.Rejected || eLegOrderResult == LegOrderResult.Result.Cancelled)
                                        {
                                            loReverseExecPlan[liLegMarket][0].SetVolume(0);
                                            lbOrderLimitsBackout = true;
                                            SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Custom Strategies Order Backout Total Volume Not Set (per previous rejection/cancellation) : OrdId (" + this.mOrder.UniqueID + ") Index=" + liLegMarket.ToString() + " TotalVolume" + mExecutionFillCalc[liLegMarket].TotalVolume.ToString());
                                        }
                                    }
                                    if (!lbOrderLimitsBackout)
                                    { 
                                        // Example: fills total 5 lots and the latest result is
                                        // Filled or absent, so the reversed quote is set to volume
                                        // 5.
                                        loReverseExecPlan[liLegMarket][0].SetVolume(this.mExecutionFillCalc[liLegMarket].TotalVolume);
                                        SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Custom Strategies Order Backout Total Volume Set: OrdId (" + this.mOrder.UniqueID + ") Index=" + liLegMarket.ToString() + " TotalVolume" + mExecutionFillCalc[liLegMarket].TotalVolume.ToString());
                                    }
                                }
                            }
                            else
                            {
                                // The slot is empty, so a single reversing quote is built from
                                // this leg's fills; with no fills nothing is added and the slot
                                // stays empty.
                                PriceQuotes loInputQuotes = this.mExecutionFillCalc[liLegMarket];
                                if (loInputQuotes.Count > 0)
                                {
                                    // The side is taken from the first fill only and flipped; the
                                    // volume of every fill is summed regardless of each fill's own
                                    // side.
                                    BuySell loSide = (loInputQuotes[0].Side == BuySell.Buy) ? BuySell.Sell : BuySell.Buy;
                                    // The starting values are chosen so that the first fill's
                                    // price always replaces them: Max against MinValue for a Buy,
                                    // Min against MaxValue for a Sell.
                                    Price loPrice = (loSide == BuySell.Buy) ? Price.MinValue : Price.MaxValue;
                                    int liTotalVolume = 0;
                                    // Example: fills Buy 3@100 and Buy 2@101 give side Sell,
                                    // volume 5 and price min(100, 101) = 100; for fills on the
                                    // sell side, the buyback price is the highest fill price.
                                    foreach (PriceQuote quote in loInputQuotes)
                                    {
                                        liTotalVolume += quote.Volume;
                                        if (loSide == BuySell.Buy)
                                        {
                                            loPrice = Price.Max(quote.Price.GetValueOrDefault(), loPrice);
                                        }
                                        else
                                        {
                                            loPrice = Price.Min(quote.Price.GetValueOrDefault(), loPrice);
                                        }
                                    }
                                    // As above, slop ticks take precedence over the best bid/offer
                                    // option for this new quote.
                                    if (this.mSpreaderMarket.LegMarkets[liLegMarket].LegDefinition.SlopTicksBackOut > 0)
                                    {
                                        if (liLegMarket < this.mSpreaderMarket.LegMarkets.Count)
                                        {
                                            if (this.mSpreaderMarket.LegMarkets[liLegMarket].Market.MarketID == loPriceQuotes.Market.MarketID)
                                            {
                                                int liReverseStrategyTicks = (loSide == BuySell.Buy) ? 1 : -1; // Sweep one leg and let legs reject into the other direction, backout will reverse plan
                                                // Here the offset is added as a raw Price built from
                                                // ticks times slop rather than through
                                                // AddIncrements; a Sell with slop 2 lowers loPrice
                                                // by 2.0 in price units.
                                                loPrice += (Price)Convert.ToDouble(liReverseStrategyTicks * this.mSpreaderMarket.LegMarkets[liLegMarket].LegDefinition.SlopTicksBackOut);
                                            }
                                        }
                                    }
                                    /// usually we will just be getting the future if any at the best
                                    else if (pbAtBestAvailableBidOffer)
                                    {
                                        if (liLegMarket < this.mSpreaderMarket.LegMarkets.Count)
                                        {
                                            LegMarket loLegMarket = this.mSpreaderMarket.LegMarkets[liLegMarket];
                                            if (loLegMarket.Market.MarketID == loPriceQuotes.Market.MarketID)
                                            {
                                                DALLEDEX.APIPlus.MarketDepth loMarketDepth = loLegMarket.Market.GetDepth();
                                                // Same best bid/offer rule as above, applied to the
                                                // computed side; with an empty or zero-volume side
                                                // the fill-derived price stays.
                                                if (loSide == BuySell.Buy && !(loMarketDepth.BestOffer.IsEmpty) && loMarketDepth.BestOffer.Volume >= 1)
                                                {
                                                    loPrice = loMarketDepth.BestOffer.Price.Value;
                                                }
                                                else if (loSide == BuySell.Sell && !(loMarketDepth.BestBid.IsEmpty) && loMarketDepth.BestBid.Volume >= 1)
                                                {
                                                    loPrice = loMarketDepth.BestBid.Price.Value;
                                                }
                                            }
                                        }
                                    }
                                    // The slot was empty, so this new quote, built with a null
                                    // first argument and QuoteType.None, becomes its only entry.
                                    loReverseExecPlan[liLegMarket].Add(new PriceQuote(null, loPrice, liTotalVolume, loSide, QuoteType.None));
                                    // This log shows the side, summed volume and final price
                                    // actually placed in the new quote.
                                    SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Custom Strategies Order Backout: Leg Order for fully filled Leg: OrdId (" + this.mOrder.UniqueID + ") " + loSide.ToString() + " " + liTotalVolume.ToString() + " @ " + loPrice.ToString());
                                }
                            }
                        }
                    }
                    // Incremented on every pass, including legs that were skipped, so indexes stay
                    // aligned with the plan.
                    liLegMarket++;
                }
                // Nothing is logged, counted or submitted when the plan is empty or pbSubmitAction
                // is false; the method then returns false, with the reverse plan built but not
                // used. The single & evaluates both operands and gives the same result as &&.
                if ((liLegMarket > 0 & pbSubmitAction))
                {
                    // logging current execution plan
                    foreach (PriceQuotes loPriceQuotes in poCurrentExecPlan)
                    { 
                        // The current plan is logged before the backout plan so that both appear
                        // together in the log for comparison.
                        SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Current Execution Plan: OrdId (" + this.mOrder.UniqueID + ") " + "Count=" + loPriceQuotes.Count.ToString() + " Ticks(" + loPriceQuotes.AveragePrice.ToString() + ") " + "Side(" + ((loPriceQuotes.Side == BuySell.Buy) ? "Buy" : "Sell") + ") TotVol(" + loPriceQuotes.TotalVolume.ToString() + ")");
                        foreach (PriceQuote loPriceQuote in loPriceQuotes)
                        {
                            SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Current Execution Plan: Ticks(" + loPriceQuote.Price.ToString() + ") " + "Volume(" + loPriceQuote.Volume.ToString() + ") " + "Side(" + ((loPriceQuote.Side == BuySell.Buy) ? "Buy" : "Sell") + ") Type(" + loPriceQuote.Type.ToString() + ")");
                        }
                    }
                    // logging back out execution plan
                    foreach (PriceQuotes loPriceQuotes in loReverseExecPlan)
                    {
                        SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Backout Execution Plan: OrdId (" + this.mOrder.UniqueID + ") " + "Count=" + loPriceQuotes.Count.ToString() + " Ticks(" + loPriceQuotes.AveragePrice.ToString() + ") " + "Side(" + ((loPriceQuotes.Side == BuySell.Buy) ? "Buy" : "Sell") + ") TotVol(" + loPriceQuotes.TotalVolume.ToString() + ")");
                        foreach (PriceQuote loPriceQuote in loPriceQuotes)
                        {
                            SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Backout Execution Plan: Ticks(" + loPriceQuote.Price.ToString() + ") " + "Volume(" + loPriceQuote.Volume.ToString() + ") " + "Side(" + ((loPriceQuote.Side == BuySell.Buy) ? "Buy" : "Sell") + ") Type(" + loPriceQuote.Type.ToString() + ")");
                            // Any non-zero volume counts, negative values included.
                            if (loPriceQuote.Volume != 0)
                            {
                                // miCurrentReverseLegOrders is a field that this method only
                                // increments and never resets, so its value adds up over repeated
                                // calls on the same working order.
                                miCurrentReverseLegOrders++;
                            }
                        }
                    }
                    
                    /// put out a limit to number of iterations
                    if (miCurrentReverseLegOrders > 0)
                    {
                        // Each pass that reaches this point uses up one iteration; once the
                        // counter reaches mciMaximumNumberOfReverseStrategyIterations, the order
                        // is failed instead of backed out.
                        if (miCurrentNumberOfReverseStrategyIterations < mciMaximumNumberOfReverseStrategyIterations)
                        {
                            miCurrentNumberOfReverseStrategyIterations++;
                            SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Current number of reverse plan (backout) iterations [" + miCurrentNumberOfReverseStrategyIterations.ToString() + "]. Maximum [" + mciMaximumNumberOfReverseStrategyIterations.ToString() + "] for OrderID [" + this.mOrder.UniqueID + "]");
                            // Counts the non-zero quotes in the current plan, which is the limit
                            // the accumulated reverse leg order count must stay within.
                            int liExecQty = 0;
                            foreach (PriceQuotes loPriceQuotes in poCurrentExecPlan)
                            {
                                foreach (PriceQuote loPriceQuote in loPriceQuotes)
                                {
                                    if (loPriceQuote.Volume != 0)
                                    {
                                        liExecQty++;
                                    }
                                }
                            }

                            // Example: the current plan has 2 non-zero quotes; a first backout
                            // counting 1 passes (1 <= 2), but a later call adding 2 more brings
                            // the field to 3, which is more than 2, so the order is failed.
                            if (miCurrentReverseLegOrders <=  liExecQty)
                            {
                                SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Submitting reverse (backout) plan for OrderID [" + this.mOrder.UniqueID + "]");
                                // This second pass over the reverse plan zeroes any positive quote
                                // whose leg cannot be backed out, before anything is sent.
                                int liCurrentPQLegMarket = 0;
                                foreach (PriceQuotes loPriceQuotes in loReverseExecPlan)
                                {
                                    for (int i = 0; i < loPriceQuotes.Count; i++)
                                    {
                                        SpreaderExecution.Label(this.mOrder.Market.MarketID + " - REVERSE STRATEGY (Backout). Original Reverse Execution plan: Price [" + loPriceQuotes[i].Price.Value.ToString() + "] Vol [" + loPriceQuotes[i].Volume.ToString() + "] Side [" + loPriceQuotes[i].Side.ToString() + "] TotVol [" + loPriceQuotes.TotalVolume.ToString() + "] LegMarket [" + this.mOrder.Market.Legs[liCurrentPQLegMarket].Market.Display.Description(true) + "]");
                                        if (loPriceQuotes[i].Volume > 0)
                                        {
                                            SpreaderExecution.Label(this.mOrder.Market.MarketID + " - REVERSE STRATEGY (Backout). Order Results Count [" + this.mLegOrderResults[liCurrentPQLegMarket].Count.ToString() + "] LegMarket [" + this.mOrder.Market.Legs[liCurrentPQLegMarket].Market.Display.Description(true) + "]");
                                            // A positive quote is kept only if the leg has
                                            // recorded results and the latest one is neither
                                            // Rejected nor Cancelled; a leg with no results is
                                            // logged as still working and is zeroed.
                                            if (this.mLegOrderResults[liCurrentPQLegMarket].Count > 0)
                                            {
                                                LegOrderResult.Result eLegOrderResult = this.mLegOrderResults[liCurrentPQLegMarket][this.mLegOrderResults[liCurrentPQLegMarket].Count - 1].OrderResult;
                                                SpreaderExecution.Label(this.mOrder.Market.MarketID + " - REVERSE STRATEGY (Backout). Last Order Result [" + eLegOrderResult.ToString() + "] LegMarket [" + this.mOrder.Market.Legs[liCurrentPQLegMarket].Market.Display.Description(true) + "]");
                                                if (eLegOrderResult == LegOrderResult.Result.Rejected || eLegOrderResult == LegOrderResult.Result.Cancelled)
                                                {
                                                    loPriceQuotes[i].SetVolume(0);
                                                    SpreaderExecution.Label(this.mOrder.Market.MarketID + " - REVERSE STRATEGY (Backout). Adjusted Order in Reverse Execution plan: Price [" + loPriceQuotes[i].Price.Value.ToString() + "] Vol [" + loPriceQuotes[i].Volume.ToString() + "] Side [" + loPriceQuotes[i].Side.ToString() + "] TotVol [" + loPriceQuotes.TotalVolume.ToString() + "] LegMarket [" + this.mOrder.Market.Legs[liCurrentPQLegMarket].Market.Display.Description(true) + "]");
                                                }
                                            }
                                            else
                                            {
                                                loPriceQuotes[i].SetVolume(0);
                                                SpreaderExecution.Label(this.mOrder.Market.MarketID + " - REVERSE STRATEGY (Backout). Original order still working the market. Adjusted Order in Reverse Execution plan: Price [" + loPriceQuotes[i].Price.Value.ToString() + "] Vol [" + loPriceQuotes[i].Volume.ToString() + "] Side [" + loPriceQuotes[i].Side.ToString() + "] TotVol [" + loPriceQuotes.TotalVolume.ToString() + "] LegMarket [" + this.mOrder.Market.Legs[liCurrentPQLegMarket].Market.Display.Description(true) + "]");
                                            }
                                        }
                                    }
                                    liCurrentPQLegMarket++;
                                }

                                // Re-checks after the zeroing whether anything remains to send;
                                // the scan stops at the first positive volume.
                                bool lbThereIsOrderVolume = false;
                                foreach (PriceQuotes loPriceQuotes in loReverseExecPlan)
                                {
                                    for (int i = 0; i < loPriceQuotes.Count; i++)
                                    {
                                        if (loPriceQuotes[i].Volume > 0)
                                        {
                                            lbThereIsOrderVolume = true;
                                            break;
                                        }
                                    }
                                    if (lbThereIsOrderVolume)
                                    {
                                        break;
                                    }
                                }

                                if (lbThereIsOrderVolume)
                                { 
                                    // The return value of SubmitBackoutOrders becomes this
                                    // method's result.
                                    lbSubmittingOrders = SubmitBackoutOrders(loReverseExecPlan, poOrder);
                                }
                                else
                                {
                                    SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Reverse Strategy (Backout) is empty. No plan submitted for order [" + this.mOrder.UniqueID + "]");

                                    /// now check if legs are working and pull them...
                                    if (this.AreLegsWorking())
                                    {
                                        // Working legs are pulled instead of failing the order;
                                        // the result stays false because no backout orders were
                                        // submitted.
                                        this.PullLegOrdersEx(false);
                                        lbSubmittingOrders = false;
                                    }
                                    else
                                    {
                                        // With no working legs and nothing to back out, the state
                                        // is set to Failed and then FinishOrder is called, in the
                                        // same order as the other failure branches below.
                                        this.mOrderState = SpreaderOrderState.Failed;
                                        this.FinishOrder(OrderChange.Failed, "Leg Rejection. (" + poOrder.Market.Display.Description(true) + "). All legs rejected in current strategy. No reverse strategy submitted.");
                                        lbSubmittingOrders = false;
                                    }
                                }
                            }
                            else
                            {
                                // Accumulated reverse leg orders outnumber the non-zero quotes of
                                // the current plan, so the order is failed rather than backed out
                                // again.
                                SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Number of reverse (backout) leg orders exceeds strategy execution plan for OrderID [" + this.mOrder.UniqueID + "]. Reverse Plan disabled.");
                                this.mOrderState = SpreaderOrderState.Failed;
                                this.FinishOrder(OrderChange.Failed, "Leg Rejection. (" + poOrder.Market.Display.Description(true) + "). Reverse strategy leg orders exceeded.");
                                lbSubmittingOrders = false;
                            }
                        }
                        else
                        {
                            // The iteration limit has been reached; the order is failed without
                            // looking at the current plan's size.
                            SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Maximum number of iterations of Reverse (Backout) Plan exceeded for strategy OrderID [" + this.mOrder.UniqueID + "]. Reverse Plan disabled.");
                            this.mOrderState = SpreaderOrderState.Failed;
                            this.FinishOrder(OrderChange.Failed, "Leg Rejection. (" + poOrder.Market.Display.Description(true) + "). Reverse strategy maximum iterations exceeded.");
                            lbSubmittingOrders = false;
                        }
                    }
                    else
                    {
                        // The reverse plan has no non-zero quotes, even counting earlier calls, so
                        // the order is failed.
                        SpreaderExecution.Label(this.mOrder.Market.MarketID + " - No leg orders in Reverse (Backout) Execution Plan for strategy OrderID [" + this.mOrder.UniqueID + "]. Reverse Plan disabled.");
                        this.mOrderState = SpreaderOrderState.Failed;
                        this.FinishOrder(OrderChange.Failed, "Leg Rejection. (" + poOrder.Market.Display.Description(true) + "). No leg orders in reverse strategy.");
                        lbSubmittingOrders = false;
                    }
                }
            }
            
            // Runs on every path, including a null plan, and reads poOrder's UniqueID and Market,
            // so poOrder must not be null.
            SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Exit Reverse Strategy (Backout) thread for strategy order [" + this.mOrder.UniqueID + "] per leg order [" + poOrder.UniqueID + "] leg-market [" + poOrder.Market.Display.Description(true) + "]");
            return lbSubmittingOrders;
        }

        /// <summary>
        /// validate and submit orders per the backout plan...
        /// </summary>
        /// <param name="poReverseExecPlan"></param>
        /// <returns></returns>
        private bool SubmitBackoutOrders(PriceQuotes[] poReverseExecPlan, DALLEDEX.APIPlus.Order poOrder)
        {
            // Becomes true only when SubmitOrders reports Success.
            bool lbSubmittingOrders = false;
            SubmitOrderResult eSubmitResult = SubmitOrderResult.NoSubmit;
            ExecutionPlanLog loExecutionPlan = new ExecutionPlanLog(this.mSpreaderMarket);
            string lpszExecutionMessage = null;
            // The validation message is filled through ref and used only in the failure branch;
            // every result other than Success is treated as a failure.
            if ((eSubmitResult = SubmitOrders(loExecutionPlan, poReverseExecPlan, ref lpszExecutionMessage, this.mSpreaderMarket.SpreadDefinition, true, null)) == SubmitOrderResult.Success)
            {
                // The in-progress flag is set only after the submit succeeds, never on failure.
                mBackoutPlanInProgress = true;
                /// create a list of the submitted odds and legs that are in the backout...
                string lpszOddsLegs = " Legs (";

                // A leg is listed only when its first quote has positive volume, so legs zeroed
                // during planning are left out of the summary.
                foreach (PriceQuotes poPriceQuotes in poReverseExecPlan)
                {
                    if (poPriceQuotes.Count > 0 && poPriceQuotes[0].Volume > 0)
                    {
                        // Each listed leg adds "<quote text>: <Side> (<Volume> <Price>) "; the
                        // null-conditional call turns a null ToString result into empty text.
                        lpszOddsLegs = lpszOddsLegs + poPriceQuotes[0] ?.ToString() + ": " + poPriceQuotes[0].Side.ToString() + " (" + poPriceQuotes[0].Volume.ToString() + " " + poPriceQuotes[0].Price.ToString() + ") ";
                    }
                }
                // Trim removes the trailing space before the closing parenthesis; with no listed
                // legs the text becomes "Legs () ".
                lpszOddsLegs = lpszOddsLegs.Trim()+") ";
                // The log says Rejection only when poOrder's status is Rejected; any other status
                // is logged as Cancellation.
                SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Custom Strategies Order Backout Per Leg " + ((poOrder.Status == OrderStatus.Rejected) ? "Rejection" : "Cancellation") + " - OrdId (" + mOrder.UniqueID + ") " + lpszOddsLegs);

                lbSubmittingOrders = true;
                // The host notification is posted asynchronously and carries the same leg summary
                // as the log.
                Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Reverse Strategy (backout) in progress. Attributes [" + lpszOddsLegs + "]"), MessagePost.Asynchronous);
                // DialogDisplay chooses the overload: without a dialog the event is raised with an
                // extra argument of 1; both report a LegRejection backout as Started.
                if (this.mSpreaderMarket.SpreadDefinition.BackoutStrategy.DialogDisplay)
                {
                    Spreader.RaiseBackOutEvent(BackOutStrategyArgs.BackoutType.LegRejection, BackOutStrategyArgs.BackoutExecutionState.Started, this.mSpreaderMarket.SpreadDefinition.SyntheticID, mOrder);
                }
                else
                {
                    Spreader.RaiseBackOutEvent(BackOutStrategyArgs.BackoutType.LegRejection, BackOutStrategyArgs.BackoutExecutionState.Started, this.mSpreaderMarket.SpreadDefinition.SyntheticID, mOrder, 1);
                }
            }
            else
            {
                // On a failed submit the backout flag is not set and the result stays false.
                TraceMarket((SpreaderMarket) this.mOrder.Market, this.mOrder.Market.MarketID + " - Failed submitting orders of backout plan.");
                Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Failed to submit reverse strategy (backout) to account for leg " + ((poOrder.Status == OrderStatus.Rejected) ? "rejection" : "cancellation") + ". LegOrdId [" + poOrder.UniqueID + "]"), MessagePost.Asynchronous);
                // The order is finished with OrderChange.RecievedOrder rather than Failed, and
                // mOrderState is not changed here; the reason includes the submit result name and
                // the validation message.
                this.FinishOrder(OrderChange.RecievedOrder, "Failed to Submit Reverse Strategy Plan. Failed Order Validation." + eSubmitResult.ToString() + ": " + lpszExecutionMessage);
            }
            return lbSubmittingOrders;
        }

        /// <summary>
        /// Only logs the busted fill for the strategy order and the leg order and returns false;
        /// poPriceQuote and both flags are not read.
        /// </summary>
        private bool BalanceBackoutPerBustedFill(DALLEDEX.APIPlus.Order poOrder, PriceQuote poPriceQuote, bool pbSubmitAction = true, bool pbAtBestOppositeBidOffer = false)
        {
            bool lbSubmittingOrders = false;
            SpreaderExecution.Label(this.mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") Unbalanced Backout Plan per busted fill.");
            return lbSubmittingOrders;
        }
    }
}
