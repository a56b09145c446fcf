/*
 * Computes a spread's implied price from one quote per leg. Each quote is converted into the
 * spread definition's pricing unit (as a change from settlement under NetChange), weighted by its
 * leg multiplier, and folded into a running total in leg order, either by adding and subtracting
 * or by multiplying and dividing. The total can then be inverted and is converted back to a Price.
 * A failure in any fold or inversion step is traced, optionally reported through the spread
 * market's pricing event hook, and gives null. A second class keeps a first-in-first-out queue of
 * one leg's trades, with volumes rounded down to a whole multiple of the leg's trade ratio.
 */
using System;
using System.Collections.Generic;


namespace DALLEDEX.T4Spreader.Quoting
{
    /// <summary>
    /// Keeps only the three references passed to the constructor, so each call works out its result
    /// from the quotes it is given.
    /// </summary>
    internal sealed class GenericPriceCalc : IPriceCalc
    {
        public GenericPriceCalc(API.SpreaderMarket market, LegMarket[] legmarkets, Defintion.SpreadDefinition pSpreaderDefinition)
        {
            mMarket = market;
            mLegMarkets = legmarkets;
            moSpreadDefinition = pSpreaderDefinition;
        }


        /// <summary>
        /// Always returns an empty string, because this calculator builds no expression text.
        /// </summary>
        public string AlgebraicExpression { get { return ""; } }


        /// <summary>
        /// quotes[i], mLegMarkets[i] and moSpreadDefinition.Legs[i] are matched by index, so all
        /// three must be in the same leg order. A null result means the counts differ or a step
        /// failed. If ProcessPricingEvents is false, market events are not raised, but warnings are
        /// still traced.
        /// </summary>
        public Price? ComputeImpliedPrice(BuySell side, PriceQuote[] quotes, bool ProcessPricingEvents = true)
        {
            if (quotes.Length != mLegMarkets.Length)
            {
                Tracing.ErrorTrace("GenericPriceCalc.ComputeImpliedPrice(), Quote count: {0}, does not match leg count: {1}", quotes.Length, mLegMarkets.Length);
                return null;
            }

            // The same pricing unit is used to convert each leg quote and to convert the final
            // total back into a Price.
            QuotationPricing pricing = moSpreadDefinition.QuotationPricing;

            decimal StrategyImpliedPrice = 0;

            for (int i = 0; i < mLegMarkets.Length; i++)
            {
                decimal LegImpliedPrice = 0;

                DALLEDEX.APIPlus.Market mkt = mLegMarkets[i].Market;

                // A missing quote price or settlement is read as its default through
                // GetValueOrDefault and does not stop the calculation. If pricing matches none of
                // the four cases, LegImpliedPrice stays 0.
                if (moSpreadDefinition.QuotationMethod == QuotationMethod.NetChange)
                {
                    DALLEDEX.APIPlus.MarketSettlement settlement = mLegMarkets[i].Market.GetSettlement();

                    switch (pricing)
                    {
                        case QuotationPricing.Cash:
                            LegImpliedPrice = quotes[i].Price.GetValueOrDefault().ToCash(mkt) - settlement.DisplaySettlement.GetValueOrDefault().ToCash(mkt);
                            break;
                        case QuotationPricing.Decimal:
                            LegImpliedPrice = (decimal)(quotes[i].Price.GetValueOrDefault() - settlement.DisplaySettlement.GetValueOrDefault());
                            break;
                        case QuotationPricing.ClearingDecimal:
                            LegImpliedPrice = quotes[i].Price.GetValueOrDefault().ToClearingDecimal(mkt) - settlement.DisplaySettlement.GetValueOrDefault().ToClearingDecimal(mkt);
                            break;
                        case QuotationPricing.Yield:
                            LegImpliedPrice = quotes[i].Price.GetValueOrDefault().ToYield(mkt) - settlement.DisplaySettlement.GetValueOrDefault().ToYield(mkt);
                            break;
                    }
                }
                else
                {
                    switch (pricing)
                    {
                        case QuotationPricing.Cash:
                            LegImpliedPrice = quotes[i].Price.GetValueOrDefault().ToCash(mkt);
                            break;
                        case QuotationPricing.Decimal:
                            LegImpliedPrice = (decimal)quotes[i].Price.GetValueOrDefault();
                            break;
                        case QuotationPricing.ClearingDecimal:
                            LegImpliedPrice = quotes[i].Price.GetValueOrDefault().ToClearingDecimal(mkt);
                            break;
                        case QuotationPricing.Yield:
                            LegImpliedPrice = quotes[i].Price.GetValueOrDefault().ToYield(mkt);
                            break;
                    }
                }

                // Example: a net change of 2.5 with a leg multiplier of -2 gives -5.
                LegImpliedPrice *= mLegMarkets[i].LegDefinition.LegMultiplier;

                try
                {
                    // The scale factor applies only to the first leg, after its multiplier, so it
                    // scales the seed value of the fold.
                    if (i == 0 && moSpreadDefinition.QuotationPricingParameters.QuotationScaleFactor != 1.0)
                    {
                        LegImpliedPrice *= (decimal)moSpreadDefinition.QuotationPricingParameters.QuotationScaleFactor;
                    }

                    // The first leg always seeds the total whatever its operator, and later legs
                    // are applied left to right. Example: legs 100, 4 (Division) and 5
                    // (Multiplication) give 100, then 25, then 125. LegSide divides under Ratio
                    // and multiplies under Product.
                    if (moSpreadDefinition.QuotationMethod == QuotationMethod.Ratio || moSpreadDefinition.QuotationMethod == QuotationMethod.Product)
                    {
                        switch (moSpreadDefinition.Legs[i].LegOperator)
                        {
                            case PricingOperator.Division:
                                // Leg 0 is exempt from the zero check because it only seeds the
                                // total and is never a divisor.
                                if (i != 0 && LegImpliedPrice == 0)
                                    throw (new DivideByZeroException());
                                StrategyImpliedPrice = ((i == 0) ? LegImpliedPrice : StrategyImpliedPrice / LegImpliedPrice);
                                break;
                            case PricingOperator.Multiplication:
                                StrategyImpliedPrice = ((i == 0) ? LegImpliedPrice : StrategyImpliedPrice * LegImpliedPrice);
                                break;
                            case PricingOperator.LegSide:
                                if (moSpreadDefinition.QuotationMethod == QuotationMethod.Ratio)
                                {
                                    if (i != 0 && LegImpliedPrice == 0)
                                        throw (new DivideByZeroException());
                                    StrategyImpliedPrice = ((i == 0) ? LegImpliedPrice : StrategyImpliedPrice / LegImpliedPrice);
                                }
                                else
                                    StrategyImpliedPrice = ((i == 0) ? LegImpliedPrice : StrategyImpliedPrice * LegImpliedPrice);
                                break;
                        }
                    }
                    else
                    {
                        // LegSide adds the leg when its quote side equals the requested side and
                        // subtracts it otherwise. Example: side Buy, leg 0 Buy at 10 and leg 1
                        // Sell at 7 give 3. Division and Multiplication apply to the running sum,
                        // and on leg 0 they replace it.
                        switch (moSpreadDefinition.Legs[i].LegOperator)
                        {
                            case PricingOperator.LegSide:
                                StrategyImpliedPrice += (side == quotes[i].Side ? LegImpliedPrice : -LegImpliedPrice);
                                break;
                            case PricingOperator.Division:
                                if (i != 0 && LegImpliedPrice == 0)
                                    throw (new DivideByZeroException());
                                StrategyImpliedPrice = ((i == 0) ? LegImpliedPrice : StrategyImpliedPrice / LegImpliedPrice);
                                break;
                            case PricingOperator.Multiplication:
                                StrategyImpliedPrice = ((i == 0) ? LegImpliedPrice : StrategyImpliedPrice * LegImpliedPrice);
                                break;
                        }
                    }
                }
                catch (DivideByZeroException de)
                {
                    if (ProcessPricingEvents) 
                        mMarket.ProcessGenericPricingEvent(PricingEventArgs.EventType.DivideByZero, moSpreadDefinition.QuotationMethod, StrategyImpliedPrice, StrategyImpliedPrice, "Pricing Event: Leg Pricing Divide-by-Zero Exception");
                    Tracing.WarnTrace("GenericPriceCalc.ComputeImpliedPrice(), Leg Price Pricing Event. EventType [{0}] QuotationMethod [{1}] StrategyImpliedprice [{2}] Exception [{3}] Report [{4}]", PricingEventArgs.EventType.DivideByZero.ToString(), moSpreadDefinition.QuotationMethod.ToString(), StrategyImpliedPrice, de.Message, ProcessPricingEvents);
                    return null;
                }
                catch (System.Exception e)
                {
                    PricingEventArgs.EventType eEventType = PricingEventArgs.EventType.None;
                    if (ProcessPricingEvents)
                        mMarket.ProcessGenericPricingEvent(eEventType, moSpreadDefinition.QuotationMethod, StrategyImpliedPrice, LegImpliedPrice, "Generic Pricing Event: Exception");
                    Tracing.WarnTrace("GenericPriceCalc.ComputeImpliedPrice(), Leg Pricing Exception. EventType [{0}] QuotationMethod [{1}] StrategyImpliedprice [{2}] LegImpliedPrice [{3}] LegMarket [{4}] LegIndex [{5}] Exception [{6}] Report [{7}]", eEventType, moSpreadDefinition.QuotationMethod.ToString(), StrategyImpliedPrice, LegImpliedPrice, mLegMarkets[i].Market.Display.Description(true), i, e.Message, ProcessPricingEvents);
                    return null;
                }
            }

            // Inversion runs after all legs are folded. Example: a total of 4 becomes 0.25, and a
            // total of 0 gives null.
            if (moSpreadDefinition.QuotationPricingParameters.ImpliedPriceInversion)
            {
                try
                {
                    if (StrategyImpliedPrice == 0)
                        throw (new DivideByZeroException());
                    StrategyImpliedPrice = 1 / StrategyImpliedPrice;
                }
                catch (DivideByZeroException de)
                {
                    if (ProcessPricingEvents) 
                        mMarket.ProcessGenericPricingEvent(PricingEventArgs.EventType.DivideByZero, moSpreadDefinition.QuotationMethod, StrategyImpliedPrice, StrategyImpliedPrice, "Pricing Event: Strategy Price Inversion Divide-by-Zero Exception");
                    Tracing.WarnTrace("GenericPriceCalc.ComputeImpliedPrice(), Strategy Price Inversion Exception. EventType [{0}] QuotationMethod [{1}] StrategyImpliedprice [{2}] Exception [{3}] Report [{4}]", PricingEventArgs.EventType.DivideByZero.ToString(), moSpreadDefinition.QuotationMethod.ToString(), StrategyImpliedPrice, de.Message, ProcessPricingEvents);
                    return null;
                }
                catch (System.Exception e)
                {
                    PricingEventArgs.EventType eEventType = PricingEventArgs.EventType.None;
                    if (ProcessPricingEvents)
                        mMarket.ProcessGenericPricingEvent(eEventType, moSpreadDefinition.QuotationMethod, StrategyImpliedPrice, StrategyImpliedPrice, "Generic Pricing Event: Strategy Price Inversion Exception");
                    Tracing.WarnTrace("GenericPriceCalc.ComputeImpliedPrice(), Strategy Price Inversion Exception. EventType [{0}] QuotationMethod [{1}] StrategyImpliedprice [{2}] Exception [{3}] Report [{4}]", eEventType, moSpreadDefinition.QuotationMethod.ToString(), StrategyImpliedPrice, e.Message, ProcessPricingEvents);
                    return null;
                }
            }

            // Cash and ClearingDecimal are converted back using the spread market mMarket, not a
            // leg market. Decimal and Yield wrap the raw total. Any other pricing value leaves
            // Result null.
            Price? Result = null;

            switch (pricing)
            {
                case QuotationPricing.Cash:
                    Result = Price.FromCash(mMarket, StrategyImpliedPrice);
                    break;
                case QuotationPricing.ClearingDecimal:
                    Result = Price.FromClearingDecimal(mMarket, StrategyImpliedPrice);
                    break;
                case QuotationPricing.Decimal:
                case QuotationPricing.Yield:
                    Result = new Price(StrategyImpliedPrice);
                    break;
            }

            return Result;
        }


        private API.SpreaderMarket mMarket;
        private LegMarket[] mLegMarkets;
        private Defintion.SpreadDefinition moSpreadDefinition;



    }

    /// <summary>
    /// Holds one leg's trades in arrival order. The Initialized flag is only stored here, and
    /// nothing in this class reads it.
    /// </summary>
    public class LegTradeCollection
    {
        public LegTradeCollection(LegMarket legmarket)
        {
            mLegMarket = legmarket;
        }

        public LegMarket LegMarket
        {
            get { return (mLegMarket); }
        }

        public bool Initialized
        {
            get { return (mInitialized); }
            set { mInitialized = value; }
        }

        public void AddTrade(API.TradeHistoryItem trade)
        {
            // Volume is rounded down to a whole multiple of TradeRatio. Example: volume 7 with
            // ratio 3 gives floor(2.33) = 2, so 6 is stored. A volume below the ratio becomes 0
            // but is still queued. The copy is built with 0 as its last argument.
            int resultVol = (int)System.Math.Floor((double)trade.Volume / (double)mLegMarket.LegDefinition.TradeRatio);
            mTrades.Enqueue(new API.TradeHistoryItem(trade.Market, trade.TradeDate, trade.Time, trade.Price, resultVol * mLegMarket.LegDefinition.TradeRatio, trade.Historic, 0));
        }

        /// <summary>
        /// Returns the live queue, so items a caller enqueues directly skip the rounding done by
        /// AddTrade.
        /// </summary>
        public Queue<API.TradeHistoryItem> TradeQueue
        {
            get { return (mTrades); }
        }

        public int TradeCount
        {
            get { return (mTrades.Count); }
        }

        /// <summary>
        /// Looks at the oldest trade without removing it, and returns null when the queue is empty.
        /// </summary>
        public API.TradeHistoryItem TopTrade
        {
            get
            {
                if (mTrades.Count > 0)
                {
                    return (mTrades.Peek());
                }
                else
                    return (null);
            }
        }

        /// <summary>
        /// Removes and returns the oldest trade. It returns null on an empty queue instead of
        /// letting Dequeue throw InvalidOperationException.
        /// </summary>
        public API.TradeHistoryItem PopTrade()
        {
            if (mTrades.Count > 0)
            {
                return (mTrades.Dequeue());
            }
            else
                return (null);
        }

        private LegMarket mLegMarket;
        private Queue<API.TradeHistoryItem> mTrades = new Queue<API.TradeHistoryItem>();
        private bool mInitialized = false;
    }
}
