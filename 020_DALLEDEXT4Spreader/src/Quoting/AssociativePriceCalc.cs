/*
 * Computes a spread's implied price from one quote per leg. Each quote becomes a decimal in the
 * unit chosen by the definition's QuotationPricing, optionally as a change from the leg's
 * settlement, times the leg multiplier, with a scale factor on the first leg. Those values are
 * then folded in the order of the definition's StrategyOperations using each leg's operator, while
 * bracketed groups save the running total on a stack of frames and merge their result back when
 * they close. A failure at any step returns null, traces a message and, when asked, raises a
 * pricing event through the spreader market; otherwise the total is converted back to a Price. The
 * frame stack is an instance field reset at the start of each call, so calls on one instance must
 * not overlap.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.Defintion;


namespace DALLEDEX.T4Spreader.Quoting
{
    /// <summary>
    /// Standard implied price calc using algebraic expression to build the spread from basic math operators
    /// </summary>
    sealed class AssociativePriceCalc : IPriceCalc
    {
        /// <summary>
        /// Calculate implied price from a set of leg quotations, taking operators, legvalues and spreaddefinition into account.
        /// A Pricing event of various vaieties may occur within the evaluation of the expression in which case a reaction
        /// will be taken dependent upon the sent algorithm / standard definition. In the case of no event return null as the strategy
        /// </summary>
        public System.Nullable<Price> ComputeImpliedPrice(BuySell side, PriceQuote[] quotes, bool ProcessPricingEvents = true)
        {
            // Quotes pair with legs by array index, so the two counts must match; a mismatch only
            // traces an error and returns null, without any pricing event.
            if (quotes.Length != mLegMarkets.Length)
            {
                Tracing.ErrorTrace("AssociativePriceCalc.ComputeImpliedPrice(), Quote count: {0}, does not match leg count: {1}",
                    quotes.Length, mLegMarkets.Length);
                return null;
            }

            // Convert leg quotes to decimal values based on the quotation pricing type.
            decimal[] value = new decimal[mLegMarkets.Length];
            // First pass: one decimal per leg. A quote or settlement with no value falls back to
            // default(Price) through GetValueOrDefault rather than stopping the computation.
            for (int i = 0; i < mLegMarkets.Length; ++i)
            {
                Market market = mLegMarkets[i].Market;

                // NetChange prices each leg as its change from the display settlement. Example
                // with Decimal pricing: quote 101.5, settlement 100 and multiplier 2 give (101.5 -
                // 100) * 2 = 3.
                if(moSpreadDefinition.QuotationMethod == QuotationMethod.NetChange)
                {
                    MarketSettlement settlement = mLegMarkets[i].Market.GetSettlement();

                    // A QuotationPricing value not matched here leaves value[i] at its initial 0.
                    switch (moSpreadDefinition.QuotationPricing)
                    {
                        case QuotationPricing.Cash:
                            // Cash, ClearingDecimal and Yield convert quote and settlement
                            // separately through the leg's own market before subtracting.
                            value[i] = (quotes[i].Price.GetValueOrDefault().ToCash(market) - settlement.DisplaySettlement.GetValueOrDefault().ToCash(market)) * mLegMarkets[i].LegDefinition.LegMultiplier;
                            break;
                        case QuotationPricing.Decimal:
                            // Unlike the other cases, the arithmetic runs on the Price values and
                            // only the result is cast to decimal.
                            value[i] = (decimal)((quotes[i].Price.GetValueOrDefault() - settlement.DisplaySettlement.GetValueOrDefault()) * mLegMarkets[i].LegDefinition.LegMultiplier);
                            break;
                        case QuotationPricing.ClearingDecimal:
                            value[i] = (quotes[i].Price.GetValueOrDefault().ToClearingDecimal(market) - settlement.DisplaySettlement.GetValueOrDefault().ToClearingDecimal(market)) * mLegMarkets[i].LegDefinition.LegMultiplier;
                            break;
                        case QuotationPricing.Yield:
                            value[i] = (quotes[i].Price.GetValueOrDefault().ToYield(market) - settlement.DisplaySettlement.GetValueOrDefault().ToYield(market)) * mLegMarkets[i].LegDefinition.LegMultiplier;
                            break;
                    }
                }
                else
                {
                    
                    // Other quotation methods take the converted quote times the leg multiplier
                    // with no settlement involved; an unmatched QuotationPricing again leaves 0.
                    switch (moSpreadDefinition.QuotationPricing)
                    {
                        case QuotationPricing.Cash:
                            value[i] = quotes[i].Price.GetValueOrDefault().ToCash(market) * mLegMarkets[i].LegDefinition.LegMultiplier;
                            break;
                        case QuotationPricing.Decimal:
                            value[i] = (decimal)(quotes[i].Price.GetValueOrDefault() * mLegMarkets[i].LegDefinition.LegMultiplier);
                            break;
                        case QuotationPricing.ClearingDecimal:
                            value[i] = (quotes[i].Price.GetValueOrDefault().ToClearingDecimal(market)) * mLegMarkets[i].LegDefinition.LegMultiplier;
                            break;
                        case QuotationPricing.Yield:
                            value[i] = (quotes[i].Price.GetValueOrDefault().ToYield(market) * mLegMarkets[i].LegDefinition.LegMultiplier);
                            break;
                    }
                }

                // Apply quotation scale factor to leg[0], as defined in config
                if (i == 0 && moSpreadDefinition.QuotationPricingParameters.QuotationScaleFactor != 1.0)
                {
                    // Applied after the multiplier and only to the first leg: for example leg 0
                    // value 0.25 with factor 100 becomes 25. A factor of exactly 1.0 skips the
                    // multiplication.
                    value[i] *= (decimal)moSpreadDefinition.QuotationPricingParameters.QuotationScaleFactor;
                }
            }
            // Build implied price from data

            decimal StrategyImpliedPrice = 0;
            // Returns taken part-way through an earlier call can leave frames pushed but never
            // popped; clearing here keeps them out of this result.
            mStrategyImpliedPriceFrame.Clear();
            // Leg Price
            foreach (var operation in moSpreadDefinition.StrategyOperations)
            {
                // Second pass: operations run in StrategyOperations order, each reading its leg's
                // converted value through LegIndex.
                decimal LegImpliedPrice = value[operation.LegIndex];
                // PushFrame is true for leg 0 and for any leg that opens a bracket. For Division
                // and Multiplication it replaces the running total instead of combining with it,
                // so A followed by /B gives A / B rather than 0 / B. LegSide under the additive
                // methods ignores it, since adding to 0 already starts the sum.
                bool PushFrame = (operation.LegIndex == 0);

                // A frame is pushed if its denoted as; [,],
                if (operation.SpreadLegDefinition.LegBracket == AssociativeOperator.Open && operation.LegIndex != mLegMarkets.Length - 1)
                {
                    // An opening bracket saves the running total with this leg's operator and
                    // side, used when the bracket closes. An Open on the last leg is not pushed,
                    // so that leg is combined as if unbracketed.
                    mStrategyImpliedPriceFrame.Push(new StrategyImpliedPriceFrame(
                                                    StrategyImpliedPrice,
                                                    operation.SpreadLegDefinition.LegOperator,
                                                    operation.SpreadLegDefinition.LegSide));
                    // The bracket evaluates from zero, and this leg becomes its first operand
                    // through PushFrame.
                    StrategyImpliedPrice = 0;
                    PushFrame = true;
                }

                // Catch leg operator exceptions
                try
                {
                    PricingEventArgs.EventType ExceptionType = PricingEventArgs.EventType.None;

                    // Ratio and Product share one operator table in which LegSide is division
                    // under Ratio and multiplication under Product. Every other method treats
                    // LegSide as a signed addition.
                    switch (moSpreadDefinition.QuotationMethod)
                    {
                        case QuotationMethod.Ratio:
                        case QuotationMethod.Product:
                            switch (operation.SpreadLegDefinition.LegOperator)
                            {
                                // Example: leg 0 value 10 sets the total to 10, then leg 1 value 4
                                // with Division gives 10 / 4 = 2.5.
                                case PricingOperator.Division:
                                    if (PushFrame)
                                        StrategyImpliedPrice = LegImpliedPrice;
                                    else
                                    {
                                        // A zero divisor goes to the DivideByZeroException handler
                                        // below, which raises a DivideByZero pricing event and
                                        // returns null.
                                        if (LegImpliedPrice == Decimal.Zero)
                                            throw new DivideByZeroException();

                                        StrategyImpliedPrice /= LegImpliedPrice;
                                    }
                                    break;
                                case PricingOperator.Multiplication:
                                    // Example: leg 0 value 2, then leg 1 value 3 with
                                    // Multiplication gives 2 * 3 = 6.
                                    StrategyImpliedPrice = (PushFrame ? LegImpliedPrice : StrategyImpliedPrice * LegImpliedPrice);
                                    break;
                                case PricingOperator.LegSide:// A buy or sell operation is treated as division for ratio, multiplication for product
                                    // Example under Ratio: legs 6 and 3 with LegSide give 6, then
                                    // 6 / 3 = 2.
                                    if (moSpreadDefinition.QuotationMethod == QuotationMethod.Ratio)
                                    { // Not for product method
                                        if (PushFrame) // Leg- op
                                            StrategyImpliedPrice = LegImpliedPrice;
                                        else
                                        {
                                            if (LegImpliedPrice == Decimal.Zero)
                                            {
                                                throw new DivideByZeroException();
                                            }
                                            StrategyImpliedPrice /= LegImpliedPrice;
                                        }
                                    }
                                    else
                                        StrategyImpliedPrice = (PushFrame ? LegImpliedPrice : StrategyImpliedPrice * LegImpliedPrice);
                                    break;
                            }
                            break;

                        default:
                            switch (operation.SpreadLegDefinition.LegOperator)
                            {
                                case PricingOperator.LegSide:// LegSide sign opertion does not apply to ratio, product
                                    // The sign comes from the quote's own side compared with the
                                    // requested side, not from the leg definition. Example for
                                    // side Buy: a Buy quote of 100 and a Sell quote of 98 give 0 +
                                    // 100 - 98 = 2.
                                    StrategyImpliedPrice += (side == quotes[operation.LegIndex].Side ? LegImpliedPrice : -LegImpliedPrice);
                                    break;
                                case PricingOperator.Division:
                                    if (PushFrame)
                                        StrategyImpliedPrice = LegImpliedPrice;
                                    else
                                    {
                                        if (LegImpliedPrice == Decimal.Zero)
                                            throw new DivideByZeroException();

                                        StrategyImpliedPrice /= LegImpliedPrice;
                                    }
                                    break;
                                case PricingOperator.Multiplication:
                                    StrategyImpliedPrice = (PushFrame ? LegImpliedPrice : StrategyImpliedPrice * LegImpliedPrice);
                                    break;
                            }
                            break;
                    }

                    if (ExceptionType != PricingEventArgs.EventType.None)
                    {
                        string title = "Leg [" + operation.LegIndex.ToString() + "] ";

                        switch (moSpreadDefinition.Legs[operation.LegIndex].LegOperator)
                        {
                            case PricingOperator.Division:
                                title += "Ratio Implied";
                                break;
                            case PricingOperator.Multiplication:
                                title += "Product Implied";
                                break;
                            default:
                                title += "Implied";
                                break;
                        }
                        if(ProcessPricingEvents)
                            if (ProcessPricingEvents)
                                mMarket.ProcessGenericPricingEvent(ExceptionType, moSpreadDefinition.QuotationMethod, StrategyImpliedPrice, LegImpliedPrice, title + " [" + StrategyImpliedPrice.ToString() + "]");

                        return null;
                    }
                }
                catch (DivideByZeroException Dbz)
                {
                    // The event reports the running total as both strategy and leg price.
                    // Returning null abandons the remaining operations and leaves any pushed
                    // frames for the next call to clear. The warning trace is written whether or
                    // not events are processed.
                    if(ProcessPricingEvents)
                        if (ProcessPricingEvents)
                            mMarket.ProcessGenericPricingEvent(PricingEventArgs.EventType.DivideByZero, moSpreadDefinition.QuotationMethod, StrategyImpliedPrice, StrategyImpliedPrice, "Pricing Event: Leg Pricing Divide-by-Zero Exception");

                    Tracing.WarnTrace("AssociativePriceCalc.ComputeImpliedPrice(), Leg Price Pricing Event. EventType [{0}] QuotationMethod [{1}] StrategyImpliedprice [{2}] Exception [{3}] Report [{4}]",
                                            PricingEventArgs.EventType.DivideByZero.ToString(), moSpreadDefinition.QuotationMethod.ToString(),
                                            StrategyImpliedPrice, Dbz.Message, ProcessPricingEvents);
                    return null;
                }
                catch (Exception Exc)
                {
                    // Any other failure raises an event of type None with a generic message and
                    // returns null.
                    if(ProcessPricingEvents)
                    {
                        mMarket.ProcessGenericPricingEvent(PricingEventArgs.EventType.None, moSpreadDefinition.QuotationMethod, StrategyImpliedPrice, LegImpliedPrice,
                                                    "Generic Pricing Event: Exception");
                    }

                    // The trace names the failing leg by its market description and index.
                    Tracing.WarnTrace("AssociativePriceCalc.ComputeImpliedPrice(), Leg Pricing Exception. EventType [{0}] QuotationMethod [{1}] StrategyImpliedprice [{2}] LegImpliedPrice [{3}] LegMarket [{4}] LegIndex [{5}] Exception [{6}] Report [{7}]",
                                            PricingEventArgs.EventType.None, moSpreadDefinition.QuotationMethod.ToString(),
                                            StrategyImpliedPrice, LegImpliedPrice, mLegMarkets[operation.LegIndex].Market.Display.Description(true), operation.LegIndex, Exc.Message, ProcessPricingEvents);
                    return null;
                }

                // If we're at the end of the explicit operator ']'
                if (operation.SpreadLegDefinition.LegBracket == AssociativeOperator.Close && operation.LegIndex != 0)
                {
                    // A Close on leg 0 is ignored, and a Close with no saved frame leaves the
                    // bracket result as the running total.
                    if (mStrategyImpliedPriceFrame.Count > 0)
                    {
                        // After the pop, StrategyImpliedPrice holds the bracket result R and
                        // frame.ImpliedPrice the outer total T. The frame's operator applies
                        // whatever the QuotationMethod is.
                        StrategyImpliedPriceFrame frame = mStrategyImpliedPriceFrame.Pop();

                        // Translate frame sided and operators back into the StrategyImpliedPrice to cover the following expression sets: [-1,-2] [*3,*2] [/X,/Y]
                        try
                        {
                            // The bracket result becomes the right operand. With the saved total T
                            // and the bracket result R, side Buy gives T + R, side Sell gives T -
                            // R, division gives T / R, and multiplication gives T * R.
                            switch (frame.PricingOperator)
                            {
                                // Example: T = 10 and a bracket result of 2 give 10 - 2 = 8 for a
                                // Sell side and 10 + 2 = 12 for a Buy side.
                                case PricingOperator.LegSide:
                                    if (frame.Side == BuySell.Buy)
                                        // +[Leg1,-Leg2]
                                        StrategyImpliedPrice += frame.ImpliedPrice;
                                    else
                                        StrategyImpliedPrice = frame.ImpliedPrice - StrategyImpliedPrice;
                                    break;
                                case PricingOperator.Division:
                                    // A bracket result of zero cannot be a divisor, so T / 0 is
                                    // reported as a DivideByZero event.
                                    if (StrategyImpliedPrice == Decimal.Zero)
                                        throw new DivideByZeroException();

                                    StrategyImpliedPrice = frame.ImpliedPrice / StrategyImpliedPrice;
                                    break;
                                case PricingOperator.Multiplication:
                                    StrategyImpliedPrice *= frame.ImpliedPrice;
                                    break;
                            }
                        }
                        catch (DivideByZeroException Dbz)
                        {
                            // Frame failures also return null, leaving any outer frames on the
                            // stack for the next call's Clear.
                            if(ProcessPricingEvents)
                                mMarket.ProcessGenericPricingEvent(PricingEventArgs.EventType.DivideByZero, moSpreadDefinition.QuotationMethod, StrategyImpliedPrice,
                                                        StrategyImpliedPrice, "Pricing Event for Frame: Pricing Divide-by-Zero Exception");

                            // The frame was already popped, so Count + 1 is the depth, counted
                            // from 1, of the bracket that failed.
                            Tracing.WarnTrace("AssociativePriceCalc.ComputeImpliedPrice(), Price Pricing Event for Frame [{0}] EventType [{1}] QuotationMethod [{2}] StrategyImpliedprice [{3}] FrameStrategyImpliedprice [{4}] Exception [{5}] Report [{6}]",
                                            mStrategyImpliedPriceFrame.Count + 1, PricingEventArgs.EventType.DivideByZero.ToString(), moSpreadDefinition.QuotationMethod.ToString(),
                                            StrategyImpliedPrice, frame.ImpliedPrice, Dbz.Message, ProcessPricingEvents);

                            return null;
                        }
                        catch (Exception Exc)
                        {
                            PricingEventArgs.EventType ExceptionType = PricingEventArgs.EventType.None;
                            if(ProcessPricingEvents)
                                mMarket.ProcessGenericPricingEvent(ExceptionType, moSpreadDefinition.QuotationMethod, StrategyImpliedPrice,
                                                                    StrategyImpliedPrice, "Generic Pricing Event For Frame: Strategy Price Exception");

                            Tracing.WarnTrace("AssociativePriceCalc.ComputeImpliedPrice(), Strategy Price Exception for Frame [{0}] EventType [{1}] QuotationMethod [{2}] StrategyImpliedprice [{3}] FrameStrategyImpliedprice [{4}] Exception [{5}] Report [{6}]",
                                                mStrategyImpliedPriceFrame.Count + 1, ExceptionType, moSpreadDefinition.QuotationMethod.ToString(),
                                                StrategyImpliedPrice, frame.ImpliedPrice, Exc.Message, ProcessPricingEvents);
                            return null;
                        }
                    }
                }
            }
            // Strategy Iplied Price Inversion ImpliedPrice = 1 / ImpliedPrice.
            if (moSpreadDefinition.QuotationPricingParameters.ImpliedPriceInversion)
            {
                // Inversion runs after every operation and bracket, on the final total: for
                // example 0.8 becomes 1 / 0.8 = 1.25. A zero total is reported as a DivideByZero
                // event and gives null.
                try
                {
                    if (StrategyImpliedPrice == Decimal.Zero)
                        throw new DivideByZeroException();

                    StrategyImpliedPrice = Decimal.One / StrategyImpliedPrice;
                }
                catch (DivideByZeroException Dbz)
                {
                    if(ProcessPricingEvents)
                        mMarket.ProcessGenericPricingEvent(PricingEventArgs.EventType.DivideByZero, moSpreadDefinition.QuotationMethod, StrategyImpliedPrice,
                                                    StrategyImpliedPrice, "Pricing Event: Strategy Price Inversion Divide-by-Zero Exception");

                    Tracing.WarnTrace("AssociativePriceCalc.ComputeImpliedPrice(), Strategy Price Inversion Exception. EventType [{0}] QuotationMethod [{1}] StrategyImpliedprice [{2}] Exception [{3}] Report [{4}]",
                        PricingEventArgs.EventType.DivideByZero.ToString(), moSpreadDefinition.QuotationMethod.ToString(),
                        StrategyImpliedPrice, Dbz.Message, ProcessPricingEvents);
                    return null;
                }
                catch (Exception Exc)
                {
                    PricingEventArgs.EventType ExceptionType = PricingEventArgs.EventType.None;
                    if(ProcessPricingEvents)
                        mMarket.ProcessGenericPricingEvent(ExceptionType, moSpreadDefinition.QuotationMethod, StrategyImpliedPrice,
                                                    StrategyImpliedPrice, "Generic Pricing Event: Strategy Price Inversion Exception");

                    Tracing.WarnTrace("AssociativePriceCalc.ComputeImpliedPrice(), Strategy Price Inversion Exception. EventType [{0}] QuotationMethod [{1}] StrategyImpliedprice [{2}] Exception [{3}] Report [{4}]",
                        ExceptionType, moSpreadDefinition.QuotationMethod.ToString(),
                        StrategyImpliedPrice, Exc.Message, ProcessPricingEvents);
                    return null;
                }
            }

            // Return resulting expression encapsualted in classic format
            Price? impliedPrice = null;

            // Cash and ClearingDecimal convert back through the spreader market's Price
            // conversions, while Decimal and Yield wrap the number directly. An unmatched
            // QuotationPricing leaves impliedPrice null.
            switch (moSpreadDefinition.QuotationPricing)
            {
                case QuotationPricing.Cash:
                    // The conversion context is the spreader market, not any leg market.
                    impliedPrice = Price.FromCash(mMarket, StrategyImpliedPrice);
                    break;
                case QuotationPricing.ClearingDecimal:
                    impliedPrice = Price.FromClearingDecimal(mMarket, StrategyImpliedPrice);
                    break;
                case QuotationPricing.Decimal:
                case QuotationPricing.Yield:                    
                    impliedPrice = new Price(StrategyImpliedPrice);
                    break;
            }
            return impliedPrice;
        }
    
        /// <summary>
        /// Stored implied price in frame format to cover bracketed operator
        /// </summary>
        private class StrategyImpliedPriceFrame
        {
            /// <summary>
            /// ImpliedPrice is the running total saved when the bracket opened; PricingOperator and
            /// Side come from the opening leg's definition and decide how the bracket result is
            /// merged back.
            /// </summary>
            public decimal ImpliedPrice { get; set; }
            public PricingOperator PricingOperator { get; set; }
            public BuySell Side { get; set; }

            public StrategyImpliedPriceFrame(decimal pdecImpliedPrice, PricingOperator penPricingOperator, BuySell penSide)
            {
                ImpliedPrice = pdecImpliedPrice;
                this.PricingOperator = penPricingOperator;
                this.Side = penSide;
            }
        }
        /// <summary>
        /// The spreader's wrapper market object
        /// </summary>
        private DALLEDEX.T4Spreader.API.SpreaderMarket mMarket;

        /// <summary>
        /// Cached leg markets
        /// </summary>
        private LegMarket[] mLegMarkets;

        /// <summary>
        /// Spread definition
        /// </summary>
        private SpreadDefinition moSpreadDefinition;

        /// <summary>
        /// This expression is used for computation
        /// </summary>
        private Stack<StrategyImpliedPriceFrame> mStrategyImpliedPriceFrame = new Stack<StrategyImpliedPriceFrame>();

        /// <summary>
        /// Liner expression pricing does not support explicit equation structuring, currently '(' and ')' unsupported
        /// </summary>
        /// 
        /// It is the definitions resposibility to ensure a valid cost expression
        /// 
        public AssociativePriceCalc(API.SpreaderMarket market, LegMarket[] legmarkets, SpreadDefinition poSpreaderDefinition) 
        {
            mMarket = market;
            mLegMarkets = legmarkets;
            moSpreadDefinition = poSpreaderDefinition;
            // ComputeImpliedPrice walks this definition's StrategyOperations and reads
            // QuotationMethod, QuotationPricing and QuotationPricingParameters from it; the build
            // call runs here, once, before any computation.
            moSpreadDefinition.BuildSpreadDefinitionOperations();
        }

        /// <summary>
        /// Readonly reference to the spreads algebraic expression
        /// </summary>
        public string AlgebraicExpression
        {
            // Returns the definition's StrategyFormula text as stored.
            get { return moSpreadDefinition.StrategyFormula; }
        }
    }
}
