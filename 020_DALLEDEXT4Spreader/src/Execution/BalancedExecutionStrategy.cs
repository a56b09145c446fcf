/*
 * Builds an execution plan for a spread order by splitting it into per-leg price quotes that can
 * be taken from current market depth at once. GetExecutionPlan computes implied spread depth and
 * checks that the best opposite spread quote crosses the order price. It then asks that depth for
 * one underlying quote per leg and sizes every leg from the smallest ratio-scaled leg volume,
 * capped by the order quantity. Leg prices can be shifted by slop ticks. Legs marked to wait for
 * full volume must show the whole order quantity, or the plan for every leg is emptied.
 */
using System;
using DALLEDEX.APIPlus;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Quoting;
using DALLEDEX.T4Spreader.Execution.Report;
using DALLEDEX.T4Spreader.Position;

namespace DALLEDEX.T4Spreader.Execution
{
    /// <summary>
    /// Market, side, price, quantity, order ID and fill calculator come from ExecutionStrategy;
    /// both constructors only forward their arguments to the base.
    /// </summary>
    class BalancedExecutionStrategy : ExecutionStrategy
    {
        public BalancedExecutionStrategy(SpreaderMarket market, BuySell orderside, Price? orderPrice, int orderqty, FillCalc fills) : base(market, orderside, orderPrice, orderqty, fills) { }
        public BalancedExecutionStrategy(SpreaderMarket market, SpreaderOrder order, FillCalc fills) : base(market, order, fills) { }
        /// <summary>
        /// Returns one PriceQuotes per spread leg, in leg order. When the order does not cross the
        /// spread depth, or leg quotes cannot be resolved, each entry stays the empty Unknown-side
        /// set made at the start, so the array length always equals the leg count.
        /// </summary>
        public override PriceQuotes[] GetExecutionPlan(ExecutionPlanLog log = null)
        {
            // A fresh log is made when the caller passes none, so the plan steps are still
            // recorded, though the caller cannot read them afterwards.
            if (log == null) log = new ExecutionPlanLog(Market);
            log.Append("Balanced Strategy");
            int legCount = Market.SpreadDefinition.Legs.Count;
            PriceQuotes[] quotes = new PriceQuotes[legCount];
            // Default entries with side Unknown are what the caller receives on every path that
            // builds no plan.
            for (int q = 0; q < legCount; q++) quotes[q] = new PriceQuotes(Market, BuySell.Unknown);

            // BestOffer, BestBid, the offer and bid quote lists and GetUnderlyingQuotes below all
            // read from this one implied-depth calculation.
            DepthCalc2 depth = new DepthCalc2(Market);
            depth.CalcImpliedDepth(10, Market.SpreadDefinition);
            

            // A buy is only planned when the implied best offer exists, is priced at or below the
            // order price and shows at least one lot. OrderPrice must hold a value here because
            // its Value is read.
            if (OrderSide == BuySell.Buy && !depth.BestOffer.IsEmpty && depth.BestOffer.Price.Value <= OrderPrice.Value && depth.BestOffer.Volume >= 1)
            {
                // Buying the spread means lifting offers, so the legs are resolved against
                // sell-side depth at the order price, not at the best offer.
                PriceQuote[] underlyingQuotes = depth.GetUnderlyingQuotes(OrderPrice, BuySell.Sell);

                // One quote per leg is required. A result of any other length means the price
                // could not be split across the legs, and no plan is made.
                if (underlyingQuotes.Length == legCount)
                {
                    int legTradableVol = 0;

                   
                    for (int leg = 0; leg < legCount; leg++)
                    {
                        var quote = underlyingQuotes[leg];
                        int tradeRatio = Market.SpreadDefinition.Legs[leg].TradeRatio;
                        double snipeMult = Market.SpreadDefinition.Legs[leg].SnipeVolumeMultiplier;

                            // Multipliers below 1 are raised to 1, so a leg is never sized above
                            // its ratio-scaled depth.
                            if (snipeMult < 1)
                            {
                                snipeMult = 1;
                            }

                        // Each leg's capacity in spread units is its depth volume divided by trade
                        // ratio times multiplier, rounded down, and the spread volume is the
                        // smallest across legs. Example: leg volumes 25 and 40, ratios 1 and 2,
                        // and multipliers 1 and 1.5 give 25 and floor(40/3)=13, so 13 spreads.
                        int legvol = (int)Math.Floor(quote.Volume / (tradeRatio*snipeMult));
                        legTradableVol = (leg == 0) ? legvol : Math.Min(legTradableVol, legvol);
                    }

                    // With 13 spreads available and OrderQty 10, 10 spreads are planned.
                    legTradableVol = Math.Min(legTradableVol, OrderQty);
                    bool foundNoVolumePQ = false;
                    // Messages for added quotes are buffered here and written only once every leg
                    // has passed, so a discarded plan leaves no "added" traces.
                    List<string> TempTraceInfoCollection = new List<string>();

                    if (legTradableVol > 0)
                    {
                        for (int leg = 0; leg < legCount;leg++)
                        {
                            // For a buy, the legs trade on the sides given in their definitions.
                            // Each leg's set is replaced with one of that side, even if no quote
                            // is later added to it.
                            BuySell legSide = Market.LegMarkets[leg].LegDefinition.LegSide;
                            quotes[leg] = new PriceQuotes(Market, legSide);
                            Market legMarket = Market.LegMarkets[leg].Market;
                            // Per-leg lots are spread units times ratio: 10 spreads with ratio 2
                            // need 20 lots.
                            int targetVol = legTradableVol * Market.SpreadDefinition.Legs[leg].TradeRatio;
                            if (Market.SpreadDefinition.Legs[leg].WaitForFullVolume)
                            {
                                // Legs that wait for full volume target the whole order quantity
                                // times ratio, not the depth-limited amount. With OrderQty 10 and
                                // ratio 2 the target is 20 lots, even if only 5 spreads were
                                // available.
                                targetVol = (int)((double)OrderQty * (double)Market.SpreadDefinition.Legs[leg].TradeRatio);
                            }
                            if (targetVol > 0)
                            {
                                PriceQuote legQ = underlyingQuotes[leg];
                                if (Market.LegMarkets[leg].LegDefinition.SlopTicks != 0)
                                {
                                    // The leg price moves by SlopTicks increments, with the
                                    // direction given by the numeric value of the leg side. The
                                    // adjusted quote keeps the depth volume.
                                    PriceQuote newQ = new PriceQuote(legQ.Market, legQ.Price.GetValueOrDefault().AddIncrements(legQ.Market, (int)legSide * Market.LegMarkets[leg].LegDefinition.SlopTicks), legQ.Volume, legQ.Side);
                                    log.Append(leg, String.Format("Leg price slop adjusted from {0} to {1} ticks.", legQ, newQ));
                                    legQ = newQ;
                                }
                                // Waiting legs are checked against the slop-adjusted depth volume.
                                // Other legs are added directly, since their target already fits
                                // within the depth-limited volume.
                                if (Market.SpreadDefinition.Legs[leg].WaitForFullVolume)
                                {
                                    if (Tracing.TraceStrategyBalanceData)
                                    {
                                        Tracing.InfoTrace("BalancedExecutionStrategy::GetExecutionPlan - Market [" + this.Market.MarketID + "] LegMarket [" + this.Market.LegMarkets[leg].Market.MarketID + "] Leg Target Volume [" + targetVol.ToString() + "] DepthVol [" + legQ.Volume.ToString() + "] Side [" + legSide.ToString() + "] WaitForFullVolume [" + Market.SpreadDefinition.Legs[leg].WaitForFullVolume.ToString() + "]");
                                    }
                                    // The quote is placed for the full target, not the depth
                                    // volume, and only when the depth shows at least that many
                                    // lots.
                                    if (targetVol > 0 && !(legQ.Volume < targetVol))
                                    {
                                        quotes[leg].Add(new PriceQuote(legQ.Market, legQ.Price, targetVol, legSide));
                                        TempTraceInfoCollection.Add("BalancedExecutionStrategy::GetExecutionPlan - Market [" + this.Market.MarketID + "] LegMarket [" + this.Market.LegMarkets[leg].Market.MarketID + "] PriceQuote Added After WaitForFull Volume - DisplayPrice [" + Price.ToDisplay(legQ.Market, legQ.Price) + "] PriceTicks [" + legQ.Price.Value.ToString() + "] TargetVol [" + targetVol.ToString() + "] DepthVol [" + legQ.Volume.ToString() + "] Side [" + legSide.ToString() + "] WaitForFullVolume [" + Market.SpreadDefinition.Legs[leg].WaitForFullVolume.ToString() + "]");
                                    }
                                    else
                                    {
                                        // One short leg marks the whole plan as unusable. The loop
                                        // still continues, so the remaining legs are traced.
                                        foundNoVolumePQ = true; 
                                        if (Tracing.TraceStrategyBalanceData)
                                        { 
                                            Tracing.InfoTrace("BalancedExecutionStrategy::GetExecutionPlan - Market [" + this.Market.MarketID + "] LegMarket [" + this.Market.LegMarkets[leg].Market.MarketID + "] PriceQuote Not Enough Volume - DisplayPrice [" + Price.ToDisplay(legQ.Market, legQ.Price) + "] PriceTicks [" + legQ.Price.Value.ToString() + "] TargetVol [" + targetVol.ToString() + "] DepthVol [" + legQ.Volume.ToString() + "] Side [" + legSide.ToString() + "] WaitForFullVolume [" + Market.SpreadDefinition.Legs[leg].WaitForFullVolume.ToString() + "]");
                                        }
                                    }
                                }
                                else
                                {
                                    quotes[leg].Add(new PriceQuote(legQ.Market, legQ.Price, targetVol, legSide));
                                    TempTraceInfoCollection.Add("BalancedExecutionStrategy::GetExecutionPlan - Market [" + this.Market.MarketID + "] LegMarket [" + this.Market.LegMarkets[leg].Market.MarketID + "] PriceQuote Added - DisplayPrice [" + Price.ToDisplay(legQ.Market, legQ.Price) + "] PriceTicks [" + legQ.Price.Value.ToString() + "] TargetVol [" + targetVol.ToString() + "] DepthVol [" + legQ.Volume.ToString() + "] Side [" + legSide.ToString() + "] WaitForFullVolume [" + Market.SpreadDefinition.Legs[leg].WaitForFullVolume.ToString() + "]");
                                }
                            }
                        }
                        // All-or-nothing: if any waiting leg lacked volume, every leg's quotes are
                        // emptied, keeping the legs balanced. The sets keep their leg sides but
                        // hold no quotes.
                        if (foundNoVolumePQ)
                        {
                            for (int clearleg = 0; clearleg < legCount; clearleg++)
                            {
                                quotes[clearleg].Clear();
                            }
                        }
                        else
                        {
                            foreach (string s in TempTraceInfoCollection)
                            {
                                Tracing.InfoTrace(s);
                            }
                        }
                        // In the buy branch the log receives the plan only when tradable volume
                        // was positive; otherwise the caller sees only the returned sets.
                        log.ExecutionPlan = quotes;
                    }
                }
                else
                {
                    // Reached when leg resolution fails. The top offer price is written as an
                    // empty string when the offer list is empty.
                    Tracing.WarnTrace("BalancedExecutionStrategy.GetExecutionPlan(), [{0}], Unable to determine leg sell quotes prices for the offer quote of {1} ticks. Best Offer: {2}. Top Offer: {3}",
                        OrderID, OrderPrice.Value, depth.BestOffer.Price.Value, depth.OfferQuotes.Count > 0 ? depth.OfferQuotes[0].ImpliedPrice.ToString() : ""); ;
                }
            }
            else if (OrderSide == BuySell.Sell && !depth.BestBid.IsEmpty && depth.BestBid.Price.Value >= OrderPrice.Value && depth.BestBid.Volume >= 1)
            {
                // Selling the spread means hitting bids, so legs are resolved against buy-side
                // depth at the order price.
                PriceQuote[] underlyingQuotes = depth.GetUnderlyingQuotes(OrderPrice, BuySell.Buy);

                if (underlyingQuotes.Length == legCount)
                {
                    int legTradableVol = 0;
                    for (int leg = 0; leg < legCount; leg++)
                    {
                        var quote = underlyingQuotes[leg];
                        int tradeRatio = Market.SpreadDefinition.Legs[leg].TradeRatio;
                        double snipeMult = Market.SpreadDefinition.Legs[leg].SnipeVolumeMultiplier;

                            if (snipeMult < 1)
                            {
                                snipeMult = 1;
                            }

                        // The same sizing rule as the buy branch, applied to the bid-side leg
                        // quotes.
                        int legvol = (int)Math.Floor(quote.Volume / (tradeRatio*snipeMult));
                        legTradableVol = (leg == 0) ? legvol : Math.Min(legTradableVol, legvol);
                    }

                    legTradableVol = Math.Min(legTradableVol, OrderQty);
                    bool foundNoVolumePQ = false;
                    List<string> TempTraceInfoCollection = new List<string>();

                    if (legTradableVol > 0)
                    {
                        for (int leg = 0; leg < legCount; leg++)
                        {
                            // For a sell, each leg trades on the side opposite to its definition,
                            // because selling the spread reverses every leg.
                            BuySell legSide = Util.OpposingSide(Market.LegMarkets[leg].LegDefinition.LegSide);
                            quotes[leg] = new PriceQuotes(Market, legSide);
                            Market legMarket = Market.LegMarkets[leg].Market;
                            int targetVol = legTradableVol * Market.SpreadDefinition.Legs[leg].TradeRatio;
                            if (Market.SpreadDefinition.Legs[leg].WaitForFullVolume)
                            {
                                targetVol = (int)((double)OrderQty * (double)Market.SpreadDefinition.Legs[leg].TradeRatio);
                            }
                            if (targetVol > 0)
                            {
                                PriceQuote legQ = underlyingQuotes[leg];
                                if (Market.LegMarkets[leg].LegDefinition.SlopTicks != 0)
                                {
                                    // The slop offset here is scaled by the numeric value of the
                                    // opposed side, not the defined side used in the buy branch.
                                    PriceQuote newQ = new PriceQuote(legQ.Market, legQ.Price.GetValueOrDefault().AddIncrements(legQ.Market, (int)legSide * Market.LegMarkets[leg].LegDefinition.SlopTicks), legQ.Volume, legQ.Side);
                                    log.Append(leg, String.Format("Leg price slop adjusted from {0} to {1} ticks.", legQ, newQ));
                                    legQ = newQ;
                                }

                                if (Market.SpreadDefinition.Legs[leg].WaitForFullVolume)
                                {
                                    if (Tracing.TraceStrategyBalanceData)
                                    {
                                        Tracing.InfoTrace("BalancedExecutionStrategy::GetExecutionPlan - Market [" + this.Market.MarketID + "] LegMarket [" + this.Market.LegMarkets[leg].Market.MarketID + "] Leg Target Volume [" + targetVol.ToString() + "] DepthVol [" + legQ.Volume.ToString() + "] Side [" + legSide.ToString() + "] WaitForFullVolume [" + Market.SpreadDefinition.Legs[leg].WaitForFullVolume.ToString() + "]");
                                    }
                                    if (targetVol > 0 && !(legQ.Volume < targetVol))
                                    {
                                        quotes[leg].Add(new PriceQuote(legQ.Market, legQ.Price, targetVol, legSide));
                                        TempTraceInfoCollection.Add("BalancedExecutionStrategy::GetExecutionPlan - Market [" + this.Market.MarketID + "] LegMarket [" + this.Market.LegMarkets[leg].Market.MarketID + "] PriceQuote Added After WaitForFull Volume - DisplayPrice [" + Price.ToDisplay(legQ.Market, legQ.Price) + "] PriceTicks [" + legQ.Price.ToString() + "]  TargetVol [" + targetVol.ToString() + "] DepthVol [" + legQ.Volume.ToString() + "] Side [" + legSide.ToString() + "] WaitForFullVolume [" + Market.SpreadDefinition.Legs[leg].WaitForFullVolume.ToString() + "]");
                                    }
                                    else
                                    {
                                        foundNoVolumePQ = true;
                                        if (Tracing.TraceStrategyBalanceData)
                                        {
                                            Tracing.InfoTrace("BalancedExecutionStrategy::GetExecutionPlan - Market [" + this.Market.MarketID + "] LegMarket [" + this.Market.LegMarkets[leg].Market.MarketID + "] PriceQuote Not Enough Volume - DisplayPrice [" + Price.ToDisplay(legQ.Market, legQ.Price) + "] PriceTicks [" + legQ.Price.ToString() + "]  TargetVol [" + targetVol.ToString() + "] DepthVol [" + legQ.Volume.ToString() + "] Side [" + legSide.ToString() + "] WaitForFullVolume [" + Market.SpreadDefinition.Legs[leg].WaitForFullVolume.ToString() + "]");
                                        }
                                    }
                                }
                                else
                                {
                                    quotes[leg].Add(new PriceQuote(legQ.Market, legQ.Price, targetVol, legSide));
                                    TempTraceInfoCollection.Add("BalancedExecutionStrategy::GetExecutionPlan - Market [" + this.Market.MarketID + "] LegMarket [" + this.Market.LegMarkets[leg].Market.MarketID + "] PriceQuote Added - DisplayPrice [" + Price.ToDisplay(legQ.Market, legQ.Price) + "] PriceTicks [" + legQ.Price.ToString() + "]  TargetVol [" + targetVol.ToString() + "] DepthVol [" + legQ.Volume.ToString() + "] Side [" + legSide.ToString() + "] WaitForFullVolume [" + Market.SpreadDefinition.Legs[leg].WaitForFullVolume.ToString() + "]");
                                }
                            }
                        }
                    }
                    else
                    {
                        // In this branch zero tradable volume is traced as an error. The check and
                        // log update below still run, with all legs left as their initial empty
                        // sets.
                        Tracing.ErrorTrace("BalancedExecutionStrategy.GetExecutionPlan(), [{0}], Unable to determine leg sell quotes prices for the offer quote of {1} ticks. Best Bid: {2}. Top Bid: {3}. AvailableToOrder<=0", OrderID, OrderPrice.Value, depth.BestBid.Price.Value, depth.BidQuotes.Count > 0 ? depth.BidQuotes[0].ImpliedPrice.ToString() : "");
                    }
                    // Unlike the buy branch, this check and the log update sit outside the
                    // positive-volume block, so the log receives the plan even when nothing was
                    // tradable.
                    if (foundNoVolumePQ)
                    {
                        for (int clearleg = 0; clearleg < legCount; clearleg++)
                        {
                            quotes[clearleg].Clear();
                        }
                    }
                    else
                    {
                        foreach (string s in TempTraceInfoCollection)
                        {
                            Tracing.InfoTrace(s);
                        }
                    }
                    log.ExecutionPlan = quotes;
                }
                else
                {
                    // The top bid price is written as an empty string when the bid list is empty.
                    Tracing.WarnTrace("BalancedExecutionStrategy.GetExecutionPlan(), [{0}], Unable to determine leg buy quotes prices for the bid quote of {1} ticks. Best Bid: {2}. Top Bid: {3}", OrderID, OrderPrice.Value, depth.BestBid.Price.Value, depth.BidQuotes.Count > 0 ? depth.BidQuotes[0].ImpliedPrice.ToString() : "");
                }
            }
            // When the side is neither Buy nor Sell, or the spread depth does not cross the order
            // price, this returns the Unknown-side sets made at the start, and no plan is written
            // to the log here.
            return quotes;
        }
    }
}
