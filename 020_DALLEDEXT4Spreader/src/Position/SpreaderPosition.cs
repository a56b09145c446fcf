using System;
using AvgPriceCalculationType = DALLEDEX.APIPlus.Settings.AvgPriceCalculationType;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

using DALLEDEX.APIPlus;
using DALLEDEX.Messages;

using DALLEDEX.T4Spreader.Defintion;
using DALLEDEX.T4Spreader.Execution;
using DALLEDEX.T4Spreader.API;

namespace DALLEDEX.T4Spreader.Position
{
    using System = global::System;

    public class SpreaderPosition : APIPlus.Position
    {
        SpreaderMarket mMarket;
        MsgAccountPosition2 mMsg;
        List<APIPlus.Position> mLegPositions = new List<APIPlus.Position>();
        bool mBalanced = true;
        int miImpliedSpreadPositions = 0;
        decimal mdecSpreadUPL = 0;
        Price? moAverageOpenPrice = null;
        AvgPriceCalculationType menAveragePriceCalculationMethod = default(AvgPriceCalculationType);
        Dictionary<string, List<SpreadTrade>> mdPreviousTrades = null;
        Dictionary<string, List<SpreadTrade>> mdLegInOutTrades = null;
        int miCurrentActualTotalTradedVolume = 0;


        public SpreaderPosition(Host host, Account account, SpreaderMarket market)
            : base(host, account, market, true)
        {
            mMarket = market;
            mMsg = new MsgAccountPosition2();

            // Method to be invoked when market is disabled
            mMarket.MarketDisabled += delegate(object s, EventArgs e) { DisablePosition(); };

            // Method to be invoked when leg market has been updated e.g. onExpiryDayChange
            mMarket.MarketDetailsUpdate += delegate(object s, EventArgs e) { UpdatePositionPerMarketDetailsUpdate(); };

            // Force recalculate of average open price
            moAverageOpenPrice = null;
        }

        // Used to calculate the notional sold/bought positions eg 2:2 position
        public int ImpliedSpreadPositions { get { return this.miImpliedSpreadPositions; } }
        public decimal SpreadUPL { get { return this.mdecSpreadUPL; } }

        public override bool IsImplied { get { return true; } }
        public override bool ImpliedBalanced { get { return mBalanced; } }
        public override Price? AverageOpenPrice { get { return moAverageOpenPrice; } }
        public override bool IsImpliedUPLCash { get { return true; } }
        public override decimal ImpliedUPLCash
        {
            get
            {
                decimal lc;
                lc = 0;
                // Leg UPL is summed only while the spread holds a position. A flat spread always
                // reports zero.
                if (Math.Abs(ImpliedSpreadPositions) > 0)
                {
                    for (int i = 0; i < mLegPositions.Count; i++)
                    {
                        // Total the volume traded by the legs. A buy will be a positive value and a sell a negative value.
                        int totalTradedVolumes = mLegPositions[i].Buys - mLegPositions[i].Sells;

                        // Determine the direction of the trade.
                        int direction = (ImpliedSpreadPositions < 0 ? -1 : 1) * (mMarket.LegMarkets[i].LegDefinition.LegSide == BuySell.Sell ? -1 : 1);
                        int positions = (Math.Abs(ImpliedSpreadPositions) * mMarket.LegMarkets[i].LegDefinition.TradeRatio) * direction;

                        // Check that we have the right amount of volume traded.
                        if (positions != 0 && totalTradedVolumes != positions)
                        {
                            if (positions > 0)
                            {
                                // Check that we have enough positions
                                if (totalTradedVolumes < positions)
                                {
                                    lc = 0;
                                    break;
                                }
                            }
                            else
                            {
                                // Positions are negative
                                if (totalTradedVolumes > positions)
                                {
                                    lc = 0;
                                    break;
                                }
                            }
                            
                        }

                        // UPL is only relevant when volume traded is not zero.
                        decimal legUpl;
                        legUpl = 0;

                        // Get Ask/Bid side to use with positions dependent on direction of volume traded.
                        if (totalTradedVolumes != 0)
                        {
                            Price? moTopOfMarket = null; // Ask side.
                            Market loLegMarket = mMarket.LegMarkets[i].Market;
                            MarketDepth depthData = loLegMarket.GetDepth();

                            // A net short leg is valued at the offer and a net long leg at the
                            // bid. Either one falls back to the last trade price when its side is
                            // empty.
                            if (totalTradedVolumes < 0) 
                            {
                                if (!depthData.BestOfferWithMatchingImplied.IsEmpty)
                                {
                                    moTopOfMarket = depthData.BestOfferWithMatchingImplied.Price;
                                }
                                else
                                {
                                    moTopOfMarket = loLegMarket.GetTrade().LastTrade.Price;
                                }
                            }
                            else
                            {
                                // Check whether we have a bid that can be used in UPL calculation.
                                if (!depthData.BestBidWithMatchingImplied.IsEmpty)
                                {
                                    moTopOfMarket = depthData.BestBidWithMatchingImplied.Price;
                                }
                                else
                                {
                                    moTopOfMarket = loLegMarket.GetTrade().LastTrade.Price;
                                }
                            }

                            // Calculate UPL if we have valid quotes.
                            if (moTopOfMarket != null)
                            {
                                Price? lQuotePrice = moTopOfMarket - mLegPositions[i].AverageOpenPrice;

                                legUpl = totalTradedVolumes * lQuotePrice.GetValueOrDefault().ToCash(loLegMarket);

                                // Adjust UPL to the ideal spread ticks
                                if (totalTradedVolumes != positions)
                                {
                                    // Leg UPL is scaled to the spread's share of the leg. Example:
                                    // a leg UPL of 100 on 8 lots, with 6 needed, gives 75.
                                    legUpl = Convert.ToDecimal(positions) * (legUpl / Convert.ToDecimal(totalTradedVolumes));
                                }
                            }
                        }
                        lc += legUpl;
                    }

                }
                // The getter also caches the result in SpreadUPL, so SpreadUPL holds the value
                // from the latest read.
                mdecSpreadUPL = lc;
                return mdecSpreadUPL;
            }
        }

        private decimal AggregateRPLCash()
        {
            decimal cashRPL;
            cashRPL = 0;

            // Aggregate leg RPL
            for (int i = 0; i < mLegPositions.Count; i++)
            {
                cashRPL += mLegPositions[i].RPL;
            }

            return cashRPL;

        }
        private decimal AggregateUPLCash()
        {
            decimal cashUPL;
            cashUPL = 0;

            // Aggregate leg UPL
            for (int i = 0; i < mLegPositions.Count; i++)
            {
                cashUPL += mLegPositions[i].UPL;
            }

            return cashUPL;

        }

        public override int Buys { get { return mMsg.Buys; } }
        public override int DayBuys { get { return mMsg.DayBuys; } }
        public override int OvernightPosition { get { return mMsg.OvernightPosition; } }
        public override decimal FeesAndCommissions { get { return (decimal)mMsg.FeesAndCommissions; } }
        public override decimal MP { get { return (decimal)mMsg.MP; } }
        public override decimal Margin { get { return (decimal)mMsg.Margin; } }
        public override decimal AutoLiqAlertingMargin { get { return (decimal)mMsg.T500AlertingMargin; } }
        public override decimal PrevMargin { get { return (decimal)mMsg.PrevMargin; } }
        public override decimal OvernightUPL { get { return (decimal)mMsg.OvernightUPL; } }
        public override decimal Premium { get { return (decimal)mMsg.Premium; } }
        public override decimal RPL { get { return (decimal)mMsg.RPL; } }
        public override int Sells { get { return mMsg.Sells; } }
        public override int DaySells { get { return mMsg.DaySells; } }
        public override Price? TotalBuyFillPrice { get { return mMsg.get_TotalBuyFillPrice(base.Market); } }
        public override Price? TotalOpenPrice { get { return mMsg.get_TotalOpenPrice(base.Market); } }
        public override int TotalOpenVolume { get { return mMsg.TotalOpenVolume; } }
        public override Price? TotalOvernightPrice { get { return mMsg.TotalOvernightPrice; } }
        public override Price? TotalSellFillPrice { get { return mMsg.get_TotalSellFillPrice(base.Market); } }
        public override Price? DayTotalBuyFillPrice { get { return mMsg.get_DayTotalBuyFillPrice(base.Market); } }
        public override Price? DayTotalSellFillPrice { get { return mMsg.get_DayTotalSellFillPrice(base.Market); } }
        public override DateTime TradeDate { get { return mMsg.TradeDate; } }
        public override ContractRiskStatus RiskStatus { get { return mMsg.RiskStatus; } }
        public override int WorkingBuys { get { return mMsg.WorkingBuys; } }
        public override int WorkingSells { get { return mMsg.WorkingSells; } }

        public int Net
        {
            get
            {
                // Compare legs and find the minimum number of lots.
                // Check leg sides and determine if the spread is a Buy or a Sell.
                int miNet = int.MaxValue;
                int miMinIndex = -1;

                // Get the minimum number of lots for each leg.
                for (int i = 0; i < mLegPositions.Count; i++)
                {
                    // A leg position whose market differs from its leg market is left out of the
                    // minimum.
                    if (mLegPositions[i].Market == mMarket.LegMarkets[i].Market)
                    {
                        int legNet = Math.Abs(mLegPositions[i].Net) / mMarket.LegMarkets[i].LegDefinition.TradeRatio;
                        if (legNet < miNet)
                        {
                            miNet = legNet;
                            miMinIndex = i;
                        }
                    }
                }

                // Check the direction of the minimum leg.
                if (miNet != 0 && mLegPositions.Count > 0 && miMinIndex != -1)
                {
                    int spreadSide = mMarket.LegMarkets[miMinIndex].LegDefinition.LegSide == BuySell.Buy ? 1 : -1;
                    int parentLegSide = Math.Sign(mLegPositions[miMinIndex].Buys - mLegPositions[miMinIndex].Sells);

                    // The sign comes from the limiting leg: positive when that leg's holding
                    // agrees with its defined side, negative when it is opposed.
                    if (parentLegSide != spreadSide)
                    {
                        miNet *= -1;
                    }
                }
                
                //Check the direction of the legs
                int miTest = 0;
                for (int i = 0; i < mLegPositions.Count; i++)
                {
                    int spreadSide = mMarket.LegMarkets[i].LegDefinition.LegSide == BuySell.Buy ? 1 : -1;
                    int parentLegSide = mLegPositions[i].Net < 0 ? -1 : 1;

                    if (spreadSide != parentLegSide)
                        miTest += 1;
                }

                // If the legs disagree about direction, some agreeing and some opposed, the spread
                // is treated as flat.
                if (miTest != 0 && miTest != mLegPositions.Count)
                {
                    miNet = 0;
                }

                // With no legs, or no leg matching its market, the minimum stays at int.MaxValue
                // and is reported as 0.
                return miNet != int.MaxValue ? miNet : 0;
            }
        }

        /// <summary>
        /// Gets the markets of the implicit market legs used in a spread market when legs are automatically opened according to contract expiries.
        /// </summary>
        /// <param name="poSpreadDefinition">The spread definition for the spread market.</param>
        /// <returns>Returns the leg markets keyed by the leg index.</returns>
        internal Dictionary<int, List<Market>> GetImplicitMarketIDs(SpreadDefinition poSpreadDefinition)
        {
            Dictionary<int, List<Market>> llLegMarkets = new Dictionary<int, List<Market>>();

            if (poSpreadDefinition != null)
            {
                try
                {
                    for (int i = 0; i < poSpreadDefinition.Legs.Count; i++)
                    {
                        List<Market> legMarkets = new List<Market>();
                        llLegMarkets[i] = legMarkets;
                        // The exchange and contract lookups may return null. Legs that resolve
                        // nothing keep an empty list under their index.
                        Exchange loSpreaderLeg = Spreader.Host.MarketData.Exchanges[poSpreadDefinition.Legs[i].ExchangeID];
                        if (loSpreaderLeg != null)
                        {
                            // From the leg exchange, get the contract expiries.
                            Contract loExchangeContract = loSpreaderLeg.Contracts[poSpreadDefinition.Legs[i].ContractID];
                            if (loExchangeContract != null && loExchangeContract.Markets.Count > 0)
                            {
                                foreach (Market loExchangeMarket in loExchangeContract.Markets)
                                {
                                    // Only outright markets are kept. Exchange strategy markets
                                    // cannot serve as legs.
                                    if (loExchangeMarket.StrategyType == StrategyType.None)
                                    {
                                        legMarkets.Add(loExchangeMarket);
                                    }
                                }
                            }
                        }

                        llLegMarkets[i] = legMarkets;
                    }

                }

                catch (Exception)
                {
                    return llLegMarkets;
                }
            }

            return llLegMarkets;
        }

        /// <summary>
        /// Gets the leg market Ids from a spread strategy defintion
        /// </summary>
        /// <param name="poSpreadDefinition">The spread definition for the spread market.</param>
        /// <returns>Returns the leg Market IDs grouped together as per the market generation type.</returns>
        internal List<List<string>> GetLegMarketIdsFromStrategyDefinition(SpreadDefinition poSpreadDefinition)
        {
            List<List<string>> laLegMarketIDs = new List<List<string>>();

            try
            {
                List<string> llegMarketIDs = new List<string>();

                // Check First Leg's MarketId if it contains a market Id 
                if (poSpreadDefinition.Legs[0].MarketID == "" || poSpreadDefinition.Legs[0].MarketID == null)
                {
                    Dictionary<int,List<Market>> llImplicitMarketIDs = GetImplicitMarketIDs(poSpreadDefinition);

                    // Generate markets based on the For All Expiries selection.
                    if (poSpreadDefinition.MarketGeneration == MarketGeneration.None
                        || (poSpreadDefinition.MarketGeneration == MarketGeneration.NearestAdjacentExpiries 
                        && poSpreadDefinition.Legs.Count > 2))
                    {
                        // For the market generation, find the similar expiry dates available across the legs
                        // These will form the legs for individual strategies

                        // First get all the expiries from leg 1
                        HashSet<int> hsExpiryDates = new HashSet<int>();
                        foreach (Market legMarket in llImplicitMarketIDs[0])
                        {
                            hsExpiryDates.Add(legMarket.ExpiryDate);
                        }

                        // Intersect with the other leg expiries to get similar expiries across all legs
                        for (int i = 1; i < poSpreadDefinition.Legs.Count; i++)
                        {
                            HashSet<int> hsLegExpiryDates = new HashSet<int>();
                            foreach (Market legMarket in llImplicitMarketIDs[i])
                            {
                                hsLegExpiryDates.Add(legMarket.ExpiryDate);
                            }

                            // Only expiries shared by every leg remain. Example: leg expiries
                            // {1,2,3} and {2,3,4} give strategies for expiries 2 and 3.
                            hsExpiryDates.IntersectWith(hsLegExpiryDates);
                        }

                        if (hsExpiryDates.Count > 0)
                        {
                            // For each expiry, find the respective market from that expiry and create the leg market
                            foreach (int iExpiry in hsExpiryDates)
                            {
                                List<string> legMarketIDs = new List<string>();

                                for (int i = 0; i < poSpreadDefinition.Legs.Count; i++)
                                {
                                    foreach (Market legMarket in llImplicitMarketIDs[i])
                                    {
                                        if (legMarket.ExpiryDate == iExpiry)
                                        {
                                            legMarketIDs.Add(legMarket.MarketID);
                                            break;
                                        }
                                    }
                                }

                                // A group is kept only if every leg found a market for the expiry.
                                if (legMarketIDs.Count == poSpreadDefinition.Legs.Count)
                                {
                                    laLegMarketIDs.Add(legMarketIDs);
                                }
                            }
                        }
                    }

                    // Generate markets for sequential expiries
                    if (poSpreadDefinition.MarketGeneration == MarketGeneration.SequentialExpiries)
                    {
                        int numLegMarketsGenerated = int.MaxValue;
                        foreach (KeyValuePair<int, List<Market>> legMarkets in llImplicitMarketIDs)
                        {
                            // Sequential generation pairs markets by position in each leg's list,
                            // so the count is capped at the shortest list. Example: 4, 6 and 5
                            // markets give 4 groups.
                            numLegMarketsGenerated = Math.Min(numLegMarketsGenerated, legMarkets.Value.Count);
                        }

                        for (int i = 0; i < numLegMarketsGenerated; i++)
                        {
                            List<string> legMarketIDs = new List<string>();

                            foreach (KeyValuePair<int, List<Market>> legMarkets in llImplicitMarketIDs)
                            {
                                legMarketIDs.Add(legMarkets.Value[i].MarketID);
                            }

                            if (legMarketIDs.Count == poSpreadDefinition.Legs.Count)
                            {
                                laLegMarketIDs.Add(legMarketIDs);
                            }
                        }

                    }

                    // This if/else also runs after the intersection branch. For any generation
                    // other than two-leg nearest adjacent, a blank-id group is appended as well.
                    if (poSpreadDefinition.MarketGeneration == MarketGeneration.NearestAdjacentExpiries
                        && poSpreadDefinition.Legs.Count <= 2)
                    {
                        // Generate markets for nearest adjacent contract months on first leg
                        // Generate markets for the Same contract month on second leg
                        // Get a queue of the available contracts.
                        Queue<Market> leg1Queue = new Queue<Market>(llImplicitMarketIDs[0].ToArray());
                        Queue<Market> leg2Queue = new Queue<Market>(llImplicitMarketIDs[1].ToArray());

                        // Build the contract combinations.
                        int liLeg1Count = leg1Queue.Count;
                        int liLeg2Count = leg2Queue.Count;
                        for (int i = 0; i < liLeg1Count; i++)
                        {
                            for (int j = 0; j < liLeg2Count; j++)
                            {
                                if ((leg1Queue.Count > 0) && (leg2Queue.Count > 0))
                                {
                                    List<string> legMarketIDs = new List<string>();

                                    // Check when the contracts on the queue are relatively equal, remove both
                                    if (leg1Queue.Peek().ExpiryDate == leg2Queue.Peek().ExpiryDate)
                                    {
                                        legMarketIDs.Add(leg1Queue.Dequeue().MarketID);
                                        legMarketIDs.Add(leg2Queue.Dequeue().MarketID);
                                    }

                                    // The near month contract is earlier than the far month contract,
                                    // The near contract is dequeued and the far contract remains enqueued.
                                    else if (leg1Queue.Peek().ExpiryDate < leg2Queue.Peek().ExpiryDate)
                                    {
                                        legMarketIDs.Add(leg1Queue.Dequeue().MarketID);
                                        legMarketIDs.Add(leg2Queue.Peek().MarketID);
                                    }
                                    else // The back month contract will be dequeued and processed on the next cycle.
                                    {
                                        legMarketIDs.Add(leg1Queue.Peek().MarketID);
                                        legMarketIDs.Add(leg2Queue.Dequeue().MarketID);
                                    }
                                    laLegMarketIDs.Add(legMarketIDs);
                                }
                            }
                        }
                    }
                    else
                    {
                        // No leg markets form a strategy
                        List<string> legMarketIDs2 = new List<string>();
                        foreach (SpreadLegDefinition spreadLeg in poSpreadDefinition.Legs)
                        {
                            legMarketIDs2.Add("");
                        }

                        laLegMarketIDs.Add(legMarketIDs2);
                    }
                }

                // Use the Leg MarketIDs in the specified order in the spread definition
                else
                {
                    List<string> legMarketIDs2 = new List<string>();
                    for (int i = 0; i < poSpreadDefinition.Legs.Count; i++)
                    {
                        legMarketIDs2.Add(poSpreadDefinition.Legs[i].MarketID);
                    }

                    laLegMarketIDs.Add(legMarketIDs2);
                }

                // Set output string to blank if no markets found
                if (laLegMarketIDs.Count == 0)
                {
                    List<string> legMarketIDs3 = new List<string>();
                    foreach (SpreadLegDefinition spreadLeg in poSpreadDefinition.Legs)
                    {
                        legMarketIDs3.Add("");
                    }

                    laLegMarketIDs.Add(legMarketIDs3);
                }

                return laLegMarketIDs;

                }
                catch (Exception)
                {
                    // No valid markets, return an empty array.
                    List<string> legMarketIDs4 = new List<string>();
                    foreach (SpreadLegDefinition spreadLeg in poSpreadDefinition.Legs)
                    {
                        legMarketIDs4.Add("");
                    }

                    laLegMarketIDs.Add(legMarketIDs4);

                    return laLegMarketIDs;
                }
            }

        /// <summary>
        /// Gets the spread trades keyed by the strategy unique Id from previous sessions.
        /// </summary>
        /// <param name="poSpreadDefinition">The spread definition for the spreader market.</param>
        /// <param name="pbAccountNotify">Flag to print the implied fills to the account notification log.</param>
        /// <param name="pbIncludeTradestoTTV">Flag to include the trades to Total Traded Volumes calculation.  This should be True for spread markets initialization only, otherwise False when refreshing.</param>
        /// <returns></returns>
        public Dictionary<string, List<SpreadTrade>> GetPreviousSessionsSpreadTrades(SpreadDefinition poSpreadDefinition = null, 
            bool pbAccountNotify = false,
            bool pbIncludeTradestoTTV = false)
        {
            Dictionary<string, List<SpreadTrade>> ldPreviousSpreadTrades = new Dictionary<string, List<SpreadTrade>>();

            // Nothing is rebuilt without a definition or when the stored previous trades
            // collection is null. An empty dictionary is returned instead.
            if (poSpreadDefinition != null && Spreader._PreviousTrades != null)
            {
                try
                {
                    // Arrange the leg Market Ids as per the spread market generation type
                    List<List<string>> llegMarketIDs = GetLegMarketIdsFromStrategyDefinition(poSpreadDefinition);

                    // Retrieve the leg fills from previous sessions, do not filter on StrategyType
                    Dictionary<string, List<Trade>> ldLegFills = Spreader.GetFillsFromPreviousSessions(Account.AccountID, false, true, false);

                    // Iterate through the Leg Order Unique Ids
                    foreach (KeyValuePair<string, List<Trade>> kvp in ldLegFills)
                    {
                        // Validate output if it pertains to the account
                        if (kvp.Value.Count == 0 || kvp.Value[0].Order.Account.AccountID != Account.AccountID)
                        {
                            continue;
                        }
                        else
                        {
                            List<string> llMarketIDsFills = new List<string>();

                            // Get the orders from the leg fills
                            foreach (Trade loTrade in kvp.Value)
                            {
                                if (!llMarketIDsFills.Contains(loTrade.Order.Market.MarketID))
                                    llMarketIDsFills.Add(loTrade.Order.Market.MarketID);
                            }

                            // There were more leg fills than leg markets used by the strategy
                            if (llMarketIDsFills.Count > llegMarketIDs[0].Count)
                            {
                                continue;
                            }

                            // Check the market Ids from llegMarketIDs when used in strategy are marketIdsFills i.e. fills in order
                            foreach (List<string> llegMarketID in llegMarketIDs)
                            {
                                // Break if output is found
                                bool isMatch = true;

                                foreach (string sMarketId in llegMarketID)
                                {
                                    if (!llMarketIDsFills.Contains(sMarketId))
                                    {
                                        isMatch = false;
                                        break;
                                    }
                                }

                                // An exact match has been found. Stop processing for more orders.
                                if (isMatch == true)
                                {
                                    // Using the retrieved fills - create a FillCalc()
                                    FillCalc foFillQuotes = new FillCalc(mMarket, poSpreadDefinition.Legs.ToArray(), false);

                                    // Iterate through the trades
                                    List<SpreadTrade> faTradeQuotes = new List<SpreadTrade>();

                                    int iCountStart = 0;
                                    int iCountEnd = -1;

                                    foreach (Trade _oTrade in kvp.Value)
                                    {
                                        // Find the trade once
                                        int iIndex = 0;
                                        for (iIndex = 0; iIndex < poSpreadDefinition.Legs.Count; iIndex++)
                                        {
                                            if (_oTrade.Order.Market.MarketID == llegMarketID[iIndex])
                                            {
                                                break;
                                            }
                                        }

                                        // Add the fill as PriceQuote to be compatible with FillCalc.
                                        foFillQuotes[iIndex].Add(
                                            new PriceQuote(_oTrade.Order.Market, _oTrade.Price, _oTrade.Volume, _oTrade.Order.BuySell,
                                                _oTrade, QuoteType.Filled));

                                        // iCountStart..iCountEnd spans the leg trades consumed
                                        // since the last balanced piece. That span gives the piece
                                        // its side and its latest fill time.
                                        iCountEnd++;
                                        // Check if balanced quantity, break up the trades into the strategy pieces.
                                        if (foFillQuotes.BalancedQty != 0)
                                        {
                                            // Get the first balanced pieces from all leg markets
                                            Tuple<int, PriceQuotes[]> loFill = foFillQuotes.TakeBalancedFills(true);

                                            // Get the fill quantity
                                            if (loFill.Item1 > 0)
                                            {
                                                SpreaderExchange loSpreaderExchange = Spreader.Host.MarketData.Exchanges[poSpreadDefinition.SpreadGroup] as SpreaderExchange;
                                                SpreaderContract loSpreaderContract = loSpreaderExchange.GetSpreaderContract(poSpreadDefinition);

                                                if (loSpreaderContract != null && loSpreaderContract.CreatedMarkets.Count > 0)
                                                {
                                                    // The strategy market is at the index of the leg market ids list in the array
                                                    // llegMarketID is the array of leg markets
                                                    int iStrategyMarketIndex = llegMarketIDs.IndexOf(llegMarketID);

                                                    // The spread market needs to be created first
                                                    if (iStrategyMarketIndex >= loSpreaderContract.Markets.Count)
                                                        break;

                                                    Price? llImpliedPrice = mMarket.PriceCalc.ComputeImpliedPrice(BuySell.Buy, 
                                                                loFill.Item2.Select(pq => new PriceQuote(_oTrade.Order.Market, 
                                                                    pq.AveragePrice, 
                                                                    pq.TotalVolume, 
                                                                    pq.Side)).ToArray(), true);

                                                    // Get the strategy side and the latest fill time from the leg trades of this piece
                                                    DateTime ldtMaxLegFillTime = DateTime.MinValue;
                                                    BuySell _SpreadBS = default(BuySell);

                                                    for (int iTradeIndex = iCountStart; iTradeIndex <= iCountEnd; iTradeIndex++)
                                                    {
                                                        Trade loLegTrade = kvp.Value[iTradeIndex];
                                                        if (loLegTrade != null)
                                                        {
                                                            // The side is set from the first leg trade in the
                                                            // span that maps to a defined leg. A leg trade on
                                                            // the defined leg side means a spread buy, the
                                                            // opposite means a spread sell.
                                                            if (_SpreadBS == default(BuySell))
                                                            {
                                                                for (int iLeg = 0; iLeg < llegMarketID.Count; iLeg++)
                                                                {
                                                                    if (loLegTrade.Order.Market.MarketID == llegMarketID[iLeg])
                                                                    {
                                                                        if (loLegTrade.Order.BuySell != poSpreadDefinition.Legs[iLeg].LegSide)
                                                                        {
                                                                            _SpreadBS = BuySell.Sell;
                                                                        }
                                                                        else
                                                                        {
                                                                            _SpreadBS = BuySell.Buy;
                                                                        }
                                                                        break;
                                                                    }
                                                                }
                                                            }

                                                            if (loLegTrade.Time > ldtMaxLegFillTime)
                                                                ldtMaxLegFillTime = loLegTrade.Time;
                                                        }
                                                    }
                                                    // The next piece starts after the last trade taken
                                                    // here, even when leftover unbalanced quantity
                                                    // carries into it.
                                                    iCountStart = iCountEnd + 1;

                                                    MsgOrderUpdateD spreadOrderQuery = new MsgOrderUpdateD();
                                                    spreadOrderQuery.BuySell = _SpreadBS;
                                                    spreadOrderQuery.ExchangeID = Market.Exchange.ExchangeID;
                                                    spreadOrderQuery.AccountID = Account.AccountID;
                                                    spreadOrderQuery.MarketID = mMarket.MarketID;
                                                    spreadOrderQuery.UniqueID = kvp.Key;
                                                    spreadOrderQuery.Status = OrderStatus.Closed;
                                                    spreadOrderQuery.Change = OrderChange.Filled;

                                                    SpreaderOrder llSpreadMarketOrder = new SpreaderOrder(Host, Account, mMarket, spreadOrderQuery);

                                                    SpreadTrade llSpreadMarketTrade = new SpreadTrade(Spreader.Host,
                                                            llSpreadMarketOrder,
                                                            ldtMaxLegFillTime,
                                                            ldtMaxLegFillTime,
                                                            ldtMaxLegFillTime,
                                                            llImpliedPrice.GetValueOrDefault(),
                                                            loFill.Item1,
                                                            0);

                                                    faTradeQuotes.Add(llSpreadMarketTrade);

                                                    // Clear any remaining orders  
                                                    for (int i = 0; i < poSpreadDefinition.Legs.Count; i++)
                                                    {
                                                        if (foFillQuotes.UnbalancedQty == 0)
                                                        {
                                                            foFillQuotes[i].Clear();
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }

                                    // Update the first Order Id with the trades
                                    ldPreviousSpreadTrades[kvp.Key] = faTradeQuotes;
                                    break;
                                }
                            }
                        }
                    }

                    // Get the strategy trades
                    List<SpreadTrade> lodPreviousSpreadTradesForAccount = new List<SpreadTrade>();

                    // Get all the strategy trades that apply to this market
                    foreach (KeyValuePair<string, List<SpreadTrade>> loTradePerOrder in ldPreviousSpreadTrades)
                    {
                        foreach (SpreadTrade loTradePerOrderForMarket in loTradePerOrder.Value)
                        {
                            if (loTradePerOrderForMarket.Order.Market.MarketID == Market.MarketID)
                            {
                                lodPreviousSpreadTradesForAccount.Add(loTradePerOrderForMarket);
                            }
                        }
                    }

                    // Sort the trades in chronological order
                    lodPreviousSpreadTradesForAccount.Sort(new TradeComparer());

                    // Add the current trades to the Post grid messages
                    if (pbIncludeTradestoTTV == true)
                    {
                        foreach (SpreadTrade loTrade in lodPreviousSpreadTradesForAccount)
                        {
                            miCurrentActualTotalTradedVolume = miCurrentActualTotalTradedVolume + loTrade.Volume;
                            mMarket.ActualTotalTradedVolume = miCurrentActualTotalTradedVolume;

                            //Adding code to add order fills to MarketDepthGrid
                            MsgMarketDepthTradeD loTradeMessage = new MsgMarketDepthTradeD();
                            loTradeMessage.MarketID = Market.MarketID;
                            loTradeMessage.Time = loTrade.Time;
                            loTradeMessage.DueToSpread = false;
                            loTradeMessage.AtBidOrOffer = BidOffer.None;
                            loTradeMessage.LastTradeVolume = loTrade.Volume;
                            loTradeMessage.LastTradePrice = loTrade.Price;
                            // Example: after two rebuilt fills of 3 and 2 lots, the actual total
                            // is 5. The message, though, carries the market's own
                            // TotalTradedVolume.
                            loTradeMessage.TotalTradedVolume = mMarket.TotalTradedVolume;
                            if (loTradeMessage.TotalTradedVolume > 0)
                            {
                                Spreader.SpreaderHost.PostMessage(loTradeMessage, MessagePost.Synchronous);

                                Spreader.moSpreaderOperations.Label("SpreadPosition Trade from Previous Session posted to Host for TTV"
                                    + " (" + miCurrentActualTotalTradedVolume.ToString() + "|" + mMarket.TotalTradedVolume.ToString() + "):  "
                                    + "[" + Market.MarketID + "] [" + poSpreadDefinition.Description + "] " + "OrderId " + "[" + loTrade.Order.UniqueID + "] - "
                                    + "Implied Strategy Fill:"
                                    + (loTrade.Order.BuySell == BuySell.Buy ? " Bought " : " Sold ") + "["
                                    + loTrade.Volume.ToString() + " @ " + Price.ToDisplay(mMarket, loTrade.Price) + "]" + " "
                                    + "Trade Time " + "[" + loTrade.Time.ToString("MM/dd/yyyy HH:mm:ss.fff") + "]");
                            }
                        }
                    }

                    // Post results to account notification field
                    if (pbAccountNotify == true)
                    {
                        foreach (SpreadTrade loOrder in lodPreviousSpreadTradesForAccount)
                        {
                            Spreader.moSpreaderOperations.LabelWithNotification("SpreadPosition Implied Trade from Custom Strategies Orders of Previous Sessions"
                                     + " [" + Market.MarketID + "] [" + poSpreadDefinition.Description + "] "
                                    + "OrderID " + "[" + loOrder.Order.UniqueID + "] - "
                                    + "Implied Strategy Fill:"
                                    + (loOrder.Order.BuySell == BuySell.Buy ? " Bought " : " Sold ") + "["
                                    + loOrder.Volume.ToString() + " @ " + Price.ToDisplay(mMarket, loOrder.Price) + "]" + " "
                                    + "Trade Time " + "[" + loOrder.Time.ToString("MM/dd/yyyy HH:mm:ss.fff") + "]");
                        }


                        // Print the total implied positions
                        int iTotalBuys = 0;
                        int iTotalSells = 0;
                        foreach (KeyValuePair<string, List<SpreadTrade>> loTradePerOrder in ldPreviousSpreadTrades)
                        {
                            foreach (var loTrade in loTradePerOrder.Value)
                            {
                                if (loTrade.Order.Market.MarketID == Market.MarketID)
                                {
                                    if (loTrade.Order.BuySell == BuySell.Buy)
                                    {
                                        iTotalBuys = iTotalBuys + loTrade.Volume;
                                    }
                                    else
                                    {
                                        iTotalSells = iTotalSells + loTrade.Volume;
                                    }
                                }
                            }
                        }
                        // A positive difference is reported as Long and a negative one as Short. A
                        // flat total of zero posts nothing.
                        int iTotalStrategyVolumeTraded = iTotalBuys - iTotalSells;

                        if (iTotalStrategyVolumeTraded != 0)
                        {  
                            Spreader.SpreaderHost.PostMessage(
                            Spreader.moSpreaderOperations.LabelWithNotification("SpreadPosition Implied from Custom Strategies Orders of Previous Sessions"
                                    + " [" + Market.MarketID + "] [" + poSpreadDefinition.Description + "] "
                                    + "- " + (iTotalStrategyVolumeTraded > 0 ? "Long " : "Short ") + "[" + iTotalStrategyVolumeTraded.ToString() + "]"
                                    + " (+" + iTotalBuys.ToString() + ",-" + iTotalSells.ToString() + ")"
                                    + " Account (" + Account.AccountName + ")"),
                                MessagePost.Asynchronous);
                        }
                    }

                }

                catch (Exception Ex)
                {
                    Spreader.moSpreaderOperations.Label("Exception - [" + Ex.Message + "] Stack [" + Ex.StackTrace + "]");
                    return ldPreviousSpreadTrades;
                }
            }

            return ldPreviousSpreadTrades;
        }

        /// <summary>
        /// Gets the trades keyed by the strategy unique Id of leg In Leg Out trades for the spread market in the current session.
        /// </summary>
        internal Dictionary<string, List<SpreadTrade>> GetLegInLegOutSpreadTrades(SpreadDefinition poSpreadDefinition = null, 
            bool pbAccountNotify = false,
            Dictionary<string, List<Trade>> pdLeggedInTrades = null,
            bool pbIncludeTradestoTTV = false)
        {
            Dictionary<string, List<SpreadTrade>> ldLegInOutTradesPerSession = new Dictionary<string, List<SpreadTrade>>();

            if (poSpreadDefinition == null)
                return ldLegInOutTradesPerSession;

            // Retrieve the Leg In fills from the Host Order Repository if not provided.
            if (pdLeggedInTrades == null)
                pdLeggedInTrades = new Dictionary<string, List<Trade>>(Spreader.GetNonSpreaderOrderFills(Account.AccountID, false));

            // Check these leg order fills for orders that apply to this market -Remove strategy orders
            List<string> legOrderFillIds = new List<string>();
            foreach (KeyValuePair<string, List<Trade>> legFill in pdLeggedInTrades)
            {
                // Remove fills that don't belong to this account
                if (legFill.Value.Count == 0 || legFill.Value[0].Order.Account.AccountID != Account.AccountID)
                {
                    legOrderFillIds.Add(legFill.Key);
                    continue;
                }

                if (legFill.Value[0].Order.TagRelationID != null && legFill.Value[0].Order.TagRelationID != "")
                {
                    legOrderFillIds.Add(legFill.Key);
                }
            }

            foreach (string orderId in legOrderFillIds)
            {
                pdLeggedInTrades.Remove(orderId);
            }

            // Check which leg fills are suitable for creating automatic spreader fills
            Dictionary<string, List<Trade>> ldMatchedLegFills = new Dictionary<string, List<Trade>>();

            //Get the leg Market Ids arranged as per the strategy market generation type
            List<List<string>> llegMarketIDs = GetLegMarketIdsFromStrategyDefinition(poSpreadDefinition);
            
            TradeComparer loTradeComparer;
            loTradeComparer = new TradeComparer();

            // Check these to see if we can match leg trades to the strategy trades.
            foreach (List<string> llOrderLegMarkets in llegMarketIDs)
            {
                Guid loTradeID = Guid.NewGuid();

                List<Trade> loTrades = new List<Trade>();
                foreach (KeyValuePair<string, List<Trade>> kvp in pdLeggedInTrades)
                {
                    foreach (Trade lcTrade in kvp.Value)
                    {
                        if (llOrderLegMarkets.Contains(lcTrade.Order.Market.MarketID))
                        {
                            loTrades.Add(lcTrade);
                        }
                    }
                }

                if (loTrades.Count > 1)
                {
                    //Sort the trades
                    loTrades.Sort(loTradeComparer);

                    // Add the placeholder data object
                    ldMatchedLegFills["a-" + loTradeID.ToString()] = loTrades;

                }
            }


            if (ldMatchedLegFills.Count > 0)
            {
                // Get the spread trades for the specified legs from the leg trades.
                // Creates a strategy trade, order, etc.
                ldLegInOutTradesPerSession = GetSpreadTradesFromLegTrades(ldMatchedLegFills, poSpreadDefinition, "from Legins",
                                                                        pbAccountNotify, llegMarketIDs, pbIncludeTradestoTTV);

                if (pbAccountNotify == true)
                {
                    // Print the total implied positions
                    int iTotalBuys = 0;
                    int iTotalSells = 0;
                    foreach (KeyValuePair<string, List<SpreadTrade>> loTradePerOrder in ldLegInOutTradesPerSession)
                    {
                        foreach (var loTrade in loTradePerOrder.Value)
                        {
                            if (loTrade.Order.Market.MarketID == Market.MarketID)
                            {
                                if (loTrade.Order.BuySell == BuySell.Buy)
                                {
                                    iTotalBuys = iTotalBuys + loTrade.Volume;
                                }
                                else
                                {
                                    iTotalSells = iTotalSells + loTrade.Volume;
                                }
                            }
                        }
                    }
                    int iTotalStrategyVolumeTraded = iTotalBuys - iTotalSells;

                    if (iTotalStrategyVolumeTraded != 0)
                    {                    
                        Spreader.SpreaderHost.PostMessage(
                            Spreader.moSpreaderOperations.LabelWithNotification("SpreadPosition Implied from Legged-in Orders"
                                    + " [" + Market.MarketID + "] [" + poSpreadDefinition.Description + "] "
                                    + "- " + (iTotalStrategyVolumeTraded > 0 ? "Long " : "Short ") +  "[" + iTotalStrategyVolumeTraded.ToString() + "]"
                                    + " (+" + iTotalBuys.ToString() + ",-" + iTotalSells.ToString() + ")"
                                    + " Account (" + Account.AccountName + ")"),
                                MessagePost.Asynchronous);
                    }

                }

            }

            return ldLegInOutTradesPerSession;
        }


        /// <summary>
        /// Gets the spread trades for a spread market of contained leg trades.
        /// </summary>
        /// <param name="pdLegTrades">The leg trades</param>
        /// <param name="poSpreadDefinition">The strategy definition</param>
        /// <param name="psDescription">Custom description to use in the account notify log</param>
        /// <param name="plMarketIdCollections">The market id collections for each leg as per the market generation type</param>
        /// <returns></returns>
        internal Dictionary<string, List<SpreadTrade>> GetSpreadTradesFromLegTrades(
            Dictionary<string, List<Trade>> pdLegTrades,
            SpreadDefinition poSpreadDefinition,
            string psDescription = null,
            bool pbAccountNotify = false,
            List<List<string>> plMarketIdCollections = null,
            bool pbIncludeTradestoTTV = false)
        {
            Dictionary<string, List<SpreadTrade>> ldNewSpreadTrades = new Dictionary<string, List<SpreadTrade>>();

            try
            {
                // Get the Strategy leg markets Ids
                List<List<string>> llegMarketIDs = null;

                // Check if the leg Market Ids is provided
                if (plMarketIdCollections != null)
                {
                    llegMarketIDs = plMarketIdCollections;
                }
                // If not provided, arrange the Leg market Ids as per the strategy market generation type
                else
                {
                    llegMarketIDs = GetLegMarketIdsFromStrategyDefinition(poSpreadDefinition);
                }

                // Get the Market IDs from the Leg trades.
                foreach (KeyValuePair<string, List<Trade>> kvp in pdLegTrades)
                {
                    // Skip fills that don't belong to this account
                    if (kvp.Value.Count == 0 || kvp.Value[0].Order.Account.AccountID != Account.AccountID)
                    {
                        continue;
                    }

                    // Get the leg market Ids from the leg trades (in order)
                    List<string> llMarketIDsFills = new List<string>();

                    // Get the orders from the leg fills
                    foreach (Trade loTrade in kvp.Value)
                    {
                        if (!llMarketIDsFills.Contains(loTrade.Order.Market.MarketID))
                            llMarketIDsFills.Add(loTrade.Order.Market.MarketID);
                    }

                    // Check the market Ids from llegMarketIDs when used in strategy are marketIdsFills i.e. fills in order
                    foreach (List<string> llegMarketID in llegMarketIDs)
                    {
                        // Break if output is found
                        bool isMatch = true;

                        foreach (string sMarketId in llegMarketID)
                        {
                            if (!llMarketIDsFills.Contains(sMarketId))
                            {
                                isMatch = false;
                                break;
                            }
                        }

                        // An exact match has been found. Stop processing for more orders.
                        if (isMatch == true)
                        {
                            // Using the retrieved fills - create a FillCalc()
                            FillCalc foFillQuotes = new FillCalc(mMarket, poSpreadDefinition.Legs.ToArray(), false);

                            // Iterate through the trades
                            List<SpreadTrade> faTradeQuotes = new List<SpreadTrade>();
                            foreach (Trade _oTrade in kvp.Value)
                            {
                                // Find the trade once
                                int iIndex;
                                // If no leg market id matches, iIndex ends equal to Legs.Count and
                                // the indexer below is out of range. The surrounding catch then
                                // ends the whole rebuild.
                                for (iIndex = 0; iIndex < poSpreadDefinition.Legs.Count; iIndex++)
                                {
                                    if (_oTrade.Order.Market.MarketID == llegMarketID[iIndex])
                                    {
                                        break;
                                    }
                                }

                                // Add the fill as PriceQuote to be compatible with FillCalc.
                                foFillQuotes[iIndex].Add(
                                    new PriceQuote(_oTrade.Order.Market, _oTrade.Price, _oTrade.Volume, _oTrade.Order.BuySell,
                                        _oTrade, QuoteType.Filled));

                                // Check if balanced quantity, break up the trades into the strategy pieces.
                                int trades = foFillQuotes.BalancedQty;
                                if (trades != 0)
                                {
                                    // Get the first balanced pieces from all leg markets
                                    Tuple<int, PriceQuotes[]> loFill = foFillQuotes.TakeBalancedFills(true);
                                    PriceQuotes[] laFillPriceQuotes = loFill.Item2;

                                    //Get the latest fill time
                                    DateTime ldtMaxLegFillTime = DateTime.MinValue;
                                    // The piece's time is the latest first-quote time across legs,
                                    // so a spread fill is never stamped earlier than the leg that
                                    // completed it.
                                    for (int i = 0; i < laFillPriceQuotes.Length; i++)
                                    {
                                        PriceQuotes loPrices = laFillPriceQuotes[i];
                                        if (loPrices[0].Trade.Time > ldtMaxLegFillTime)
                                            ldtMaxLegFillTime = loPrices[0].Trade.Time;
                                    }

                                    // Get the fill quantity
                                    if (loFill.Item1 > 0)
                                    {
                                        SpreaderExchange loSpreaderExchange = Spreader.Host.MarketData.Exchanges[poSpreadDefinition.SpreadGroup] as SpreaderExchange;
                                        SpreaderContract loSpreaderContract = loSpreaderExchange.GetSpreaderContract(poSpreadDefinition);

                                        if (loSpreaderContract != null && loSpreaderContract.CreatedMarkets.Count > 0)
                                        {
                                            // The strategy market is at the index of the leg market ids list in the array
                                            // llegMarketID is the array of leg markets
                                            int iStrategyMarketIndex = llegMarketIDs.IndexOf(llegMarketID);

                                            // The spread market needs to be created first
                                            if (iStrategyMarketIndex >= loSpreaderContract.Markets.Count)
                                                break;


                                            Price? llImpliedPrice = mMarket.PriceCalc.ComputeImpliedPrice(BuySell.Buy, loFill.Item2.Select(pq =>
                                                new PriceQuote(_oTrade.Order.Market, pq.AveragePrice, pq.TotalVolume, pq.Side)).ToArray(), true);

                                            BuySell _SpreadBS = new BuySell();

                                            // The spread side comes from the first leg's first
                                            // quote in the balanced piece. If that quote's side
                                            // matches leg 0's defined side the piece is a spread
                                            // buy, otherwise a sell.
                                            if (loFill.Item2[0][0].Side == poSpreadDefinition.Legs[0].LegSide)
                                                _SpreadBS = BuySell.Buy;
                                            else
                                                _SpreadBS = BuySell.Sell;

                                            MsgOrderUpdateD spreadOrderQuery = new MsgOrderUpdateD();
                                            spreadOrderQuery.BuySell = _SpreadBS;
                                            spreadOrderQuery.ExchangeID = Market.Exchange.ExchangeID;
                                            spreadOrderQuery.AccountID = Account.AccountID;
                                            spreadOrderQuery.MarketID = mMarket.MarketID;
                                            spreadOrderQuery.UniqueID = kvp.Key;
                                            spreadOrderQuery.Status = OrderStatus.Closed;
                                            spreadOrderQuery.Change = OrderChange.Filled;

                                            SpreaderOrder llSpreadMarketOrder = new SpreaderOrder(Host, Account, mMarket, spreadOrderQuery);

                                            SpreadTrade llSpreadMarketTrade = new SpreadTrade(Spreader.Host,
                                                    llSpreadMarketOrder,
                                                    ldtMaxLegFillTime,
                                                    ldtMaxLegFillTime,
                                                    ldtMaxLegFillTime,
                                                    llImpliedPrice.GetValueOrDefault(),
                                                    loFill.Item1,
                                                    0);

                                            faTradeQuotes.Add(llSpreadMarketTrade);

                                            // Clear any remaining orders  
                                            for (int i = 0; i < poSpreadDefinition.Legs.Count; i++)
                                            {
                                                // Leg quote lists are cleared only when no
                                                // unbalanced quantity remains, so a partial leftover
                                                // stays to pair with the next fills.
                                                if (foFillQuotes.UnbalancedQty == 0)
                                                {
                                                    foFillQuotes[i].Clear();
                                                }
                                            }
                                        }
                                    }
                                }
                            }

                            // Update the first Order Id with the trades
                            ldNewSpreadTrades[kvp.Key] = faTradeQuotes;

                            // Sort the Leg In Trade Implied Strategy Fills
                            TradeComparer loTradeComparer = new TradeComparer();

                            // The dictionary is copied before looping because assigning to
                            // ldNewSpreadTrades inside a foreach over the same dictionary would
                            // invalidate the enumerator.
                            Dictionary<string, List<SpreadTrade>> ldPreviousSpreadTrades_COPY = new Dictionary<string, List<SpreadTrade>>(ldNewSpreadTrades);

                            foreach (KeyValuePair<string, List<SpreadTrade>> loSpreadTrades in ldPreviousSpreadTrades_COPY)
                            {
                                loSpreadTrades.Value.Sort(loTradeComparer);
                                ldNewSpreadTrades[loSpreadTrades.Key] = loSpreadTrades.Value;
                            }

                            faTradeQuotes.Sort(loTradeComparer);

                            // Add the current trades to the Post grid messages
                            if (pbIncludeTradestoTTV == true)
                            {
                                foreach (SpreadTrade loTrade in faTradeQuotes)
                                {
                                    // The running volume accumulates across every call with
                                    // pbIncludeTradestoTTV set, so only initialisation should pass
                                    // true, or volume would be counted twice.
                                    miCurrentActualTotalTradedVolume = miCurrentActualTotalTradedVolume + loTrade.Volume; 
                                    mMarket.ActualTotalTradedVolume = miCurrentActualTotalTradedVolume;

                                    //Adding code to add order fills to MarketDepthGrid
                                    MsgMarketDepthTradeD loTradeMessage = new MsgMarketDepthTradeD();
                                    loTradeMessage.MarketID = Market.MarketID;
                                    loTradeMessage.Time = loTrade.Time;
                                    loTradeMessage.DueToSpread = false;
                                    loTradeMessage.AtBidOrOffer = BidOffer.None;
                                    loTradeMessage.LastTradeVolume = loTrade.Volume;
                                    loTradeMessage.LastTradePrice = loTrade.Price;
                                    loTradeMessage.TotalTradedVolume = mMarket.TotalTradedVolume;
                                    // The depth trade message is posted only when the market
                                    // already reports a positive total traded volume.
                                    if (loTradeMessage.TotalTradedVolume > 0)
                                    {
                                        Spreader.SpreaderHost.PostMessage(loTradeMessage, MessagePost.Synchronous);

                                        Spreader.moSpreaderOperations.Label("SpreadPosition Trade From LegIn posted to Host for TTV"
                                            + " (" + miCurrentActualTotalTradedVolume.ToString() + "|" + mMarket.TotalTradedVolume.ToString() + "):  "
                                            + "[" + Market.MarketID + "] [" + poSpreadDefinition.Description + "] " + "OrderId " + "[" + loTrade.Order.UniqueID + "] - "
                                            + "Implied Strategy Fill:"
                                            + (loTrade.Order.BuySell == BuySell.Buy ? " Bought " : " Sold ") + "["
                                            + loTrade.Volume.ToString() + " @ " + Price.ToDisplay(mMarket, loTrade.Price) + "]" + " "
                                            + "Trade Time " + "[" + loTrade.Time.ToString("MM/dd/yyyy HH:mm:ss.fff") + "]");
                                    }

                                }
                            }
                            if (pbAccountNotify == true)
                            {
                                foreach (SpreadTrade loTrade in faTradeQuotes)
                                {
                                    if (loTrade.Order.Market.MarketID == Market.MarketID)
                                    {
                                        Spreader.moSpreaderOperations.LabelWithNotification("SpreadPosition Implied Trade " 
                                            + (psDescription != null ? psDescription : "") + " "
                                                + "[" + Market.MarketID + "] [" + poSpreadDefinition.Description + "] "
                                                + "OrderId " + "[" + loTrade.Order.UniqueID + "] - "
                                                + "Implied Strategy Fill:"
                                                + (loTrade.Order.BuySell == BuySell.Buy ? " Bought " : " Sold ") + "["
                                                + loTrade.Volume.ToString() + " @ " + Price.ToDisplay(mMarket, loTrade.Price) + "]" + " "
                                                + "Trade Time " + "[" + loTrade.Time.ToString("MM/dd/yyyy HH:mm:ss.fff") + "]");
                                    }
                                }
                            }
                            // Each order's trades are matched against only the first leg market
                            // group that all of its markets fit. Later groups are not tried for
                            // the same order.
                            break;
                        }
                    }
                }
            }

            catch (Exception Ex)
            {
                Spreader.moSpreaderOperations.Label("Exception - [" + Ex.Message + "] Stack [" + Ex.StackTrace + "]");
                return ldNewSpreadTrades;
            }

            return ldNewSpreadTrades;
        }

        /// <summary>
        /// Initializes the different data stores i.e. leg, base, position w.r.t SpreaderMarket.
        /// This replaces the base Position implementation.
        /// Spreader Position properties need to be initialized during a successful LoadComplete(), EditComplete() and RefreshComplete() Host events.
        /// </summary>
        public override void Init()
        {
            InitPosition(true);
        }

        public void InitPosition(bool pbIncludeTradestoTTV = false)
        {
            if (mMarket.Enabled)
            {
                // The read lock is held across the whole rebuild and released in finally, even
                // when initialisation throws.
                Host.EnterReadLock("SpreaderPosition.Init()", -1);

                try
                {
                    try
                    {
                        // Clear unhooks the old leg handlers before new ones are added, so
                        // repeated inits do not stack duplicate event handlers.
                        Clear();

                        // Get leg positions
                        bool legsComplete = true;
                        foreach (LegMarket loLegMarket in mMarket.LegMarkets)
                        {
                            APIPlus.Position llLegPosition = Account.Positions[loLegMarket.Market];

                            // Check the leg position exists
                            if (llLegPosition != null)
                            {
                                mLegPositions.Add(llLegPosition);
                                // Completion is raised only if every leg found is complete. A leg
                                // with no position is skipped here and does not block completion.
                                legsComplete &= llLegPosition.Complete;

                                // Add handlers to the legs for updates in account operations
                                AddHandlers(llLegPosition);
                            }
                            else
                            {
                                Tracing.ErrorTrace("SpreaderPosition.Init(), Account returned null Position for market [{0}]", loLegMarket.Market.MarketID);
                            }

                        }

                        // Get the previous sessions trades and the leg-in out trades
                        mdLegInOutTrades = new Dictionary<string, List<SpreadTrade>>();

                        // Get the strategy fills recorded/persisted from previous positions sessions 
                        mdPreviousTrades = GetPreviousSessionsSpreadTrades(mMarket.SpreadDefinition, true, pbIncludeTradestoTTV);

                        // Get the strategy fills through the manual leg fills
                        mdLegInOutTrades = GetLegInLegOutSpreadTrades(mMarket.SpreadDefinition, true, null, pbIncludeTradestoTTV);

                        menAveragePriceCalculationMethod = Host.Settings.AvgPriceCalculation;
                        Spreader.moSpreaderOperations.Label("SpreadPosition - "
                            + "Initial AvgOpenTicks Method - [" + menAveragePriceCalculationMethod.ToString() + "] "
                            + "Market [" + Market.Display.Description(true) + "]");

                        moAverageOpenPrice = CalculateAverageOpenPrice();

                        // Updates the position on orders.
                        UpdatePosition();

                        // Notify that the complete state has been reached if all are complete.
                        if (legsComplete)
                        {
                            RaisePositionComplete();
                        }
                    }
                    catch (Exception loEx)
                    {
                        Tracing.ErrorTrace("SpreaderPosition.Init(), Error: {0}", loEx);
                    }
                }
                finally
                {
                    Host.ExitLock("SpreaderPosition.Init()");
                }
            }
        }

        public override APIPlus.PositionSubmission Submission()
        {
            return new SpreaderPositionSubmission(Host, this);
        }

        public override APIPlus.PositionRevision Revision()
        {
            return new SpreaderPositionRevision(Host, this);
        }

        public APIPlus.Position Legs(int piIndex)
        {
            return (piIndex < mLegPositions.Count ? mLegPositions[piIndex] : null);
        }

        /// <summary>
        /// The position is cleared and every order is reported as removed, so the depth display
        /// drops the orders of a disabled market.
        /// </summary>
        void DisablePosition()
        {
            Clear();

            // Create the remove list for the market depth
            APIPlus.OrderList.UpdateList loRemoveOrderList = new APIPlus.OrderList.UpdateList(Account, Market);

            // Add the orders.
            foreach (APIPlus.Order order in Orders)
            {
                loRemoveOrderList.Add(order);
            }

            // Clear all the orders in this Strategy Position
            Orders.Clear();

            // Send a remove list through.
            if (loRemoveOrderList.Count > 0)
            {
                RaiseOrderRemoved(loRemoveOrderList);
            }
        }

        private void UpdatePositionPerMarketDetailsUpdate()
        {
            // Validate Working Spread Markets
            ConcurrentDictionary<string, Execution.SpreaderWorkingOrder> loAllCurrentWorkingOrders = Spreader.SpreaderHost.WorkingOrders();

            if (loAllCurrentWorkingOrders.Count > 0)
            {
                // Iterate strategy orders with respect to this strategy and account
                foreach (KeyValuePair<string, Execution.SpreaderWorkingOrder> loSpreadOrder in loAllCurrentWorkingOrders)
                {
                    // Match strategy orders matching this strategy and account
                    if (loSpreadOrder.Value.Order.Market.MarketID == mMarket.MarketID
                        && loSpreadOrder.Value.Order.Account.AccountID == Account.AccountID)
                    {
                        // Post a warning to the account notification
                            Spreader.SpreaderHost.PostMessage(
                                Spreader.moSpreaderOperations.LabelWithNotification("SpreadMarket [" + mMarket.MarketID + "] "
                                    + "- Market details Update. Check strategy working order [" + loSpreadOrder.Value.Order.UniqueID + "]."
                                    , "", false, "", "", ""),
                                MessagePost.Asynchronous);
                    }
                }
            }

            Spreader.moSpreaderOperations.Label("SpreadMarket [" + mMarket.MarketID + "]"
                + " - Market Details Update. "
                + "Strategy positions and orders re-initialized.");

            // Re-initialisation passes false so the traded volume is not counted again after a
            // market details update.
            InitPosition(false);
        }

        /// <summary>
        /// Updates all the position on orders.
        /// </summary>
        public void UpdatePosition(bool pbForceUpdateAverageOpenTicks = false)
        {
            if (mMarket.Enabled)
            {
                try
                {
                    // Create a new message and populate with new values.
                    mMsg = new MsgAccountPosition2();

                    // Check whether we need to re-calculate the average open ticks because the user changed the calculation method
                    if (menAveragePriceCalculationMethod != Host.Settings.AvgPriceCalculation)
                    {
                        Spreader.moSpreaderOperations.Label("SpreadPosition - "
                            + "Change AvgOpenTicks Method - From [" + menAveragePriceCalculationMethod.ToString() + "] "
                            + "To [" + Host.Settings.AvgPriceCalculation.ToString() + "] "
                            + "Market [" + Market.Display.Description(true) + "]");

                        menAveragePriceCalculationMethod = Host.Settings.AvgPriceCalculation;
                        moAverageOpenPrice = CalculateAverageOpenPrice();
                    }
                    else if (pbForceUpdateAverageOpenTicks == true)
                    {
                        // Force recalcuate of the average open price of the implied strategy posisions
                        moAverageOpenPrice = CalculateAverageOpenPrice();
                    }

                    // Check the position is balanced.

                    mBalanced = CheckImpliedPositionBalance() == ImpliedPositionBalance.Balanced;

                    //****************************************** POSITION STATUS *******************

                    // Get the total number of buys and sells assuming even an uneven positions across legs.
                    // Ensure that the position helds a minimum number of buy and sell positions.
                    for (int i = 0; i < mLegPositions.Count; i++)
                    {
                        APIPlus.Position liLegPosition = mLegPositions[i];
                        LegMarket loLegMarket = mMarket.LegMarkets[i];

                        // Check the position is for the correct leg market
                        if (liLegPosition.Market == loLegMarket.Market)
                        {
                            // This Updates open positions and trade dates for each leg w.r.t legside (Bought/Sold)
                            if (i == 0)
                            {
                                // Leg buys and sells are mapped to the spread side and divided by
                                // the trade ratio, and the spread takes the minimum across legs.
                                // Example: with a sell leg at ratio 2 holding 6 sells, that leg
                                // gives 3 spread buys.
                                mMsg.Buys = (
                                    loLegMarket.LegDefinition.LegSide == BuySell.Buy ? liLegPosition.Buys : liLegPosition.Sells)
                                    / loLegMarket.LegDefinition.TradeRatio;

                                mMsg.Sells = (
                                    loLegMarket.LegDefinition.LegSide == BuySell.Buy ? liLegPosition.Sells : liLegPosition.Buys)
                                    / loLegMarket.LegDefinition.TradeRatio;

                                mMsg.TradeDate = liLegPosition.TradeDate;
                            }
                            // Compare the other legs against the Leg 1 buys and sells.
                            // Get the minimum bought and sold legs
                            else
                            {
                                int liBuys = (
                                    loLegMarket.LegDefinition.LegSide == BuySell.Buy ? liLegPosition.Buys : liLegPosition.Sells)
                                    / loLegMarket.LegDefinition.TradeRatio;

                                int liSells = (
                            loLegMarket.LegDefinition.LegSide == BuySell.Buy ? liLegPosition.Sells : liLegPosition.Buys)
                                    / loLegMarket.LegDefinition.TradeRatio;


                                mMsg.Buys = Math.Min(mMsg.Buys, liBuys);

                                mMsg.Sells = Math.Min(mMsg.Sells, liSells);

                                // The spread trade date is the earliest trade date among the legs.
                                mMsg.TradeDate = (liLegPosition.TradeDate < mMsg.TradeDate) ? liLegPosition.TradeDate : mMsg.TradeDate;
                            }

                        }
                        // Position and Leg Markets don't match.
                        else
                        {
                            Tracing.ErrorTrace("SpreaderPosition.UpdatePosition(), Leg positions and leg markets don't match up.");
                        }
                    }
                    // Update the number of open positions using Net and the position sides.
                    int liNetPositions = miImpliedSpreadPositions = Net;

                    // Update the number of open positions
                    mMsg.TotalOpenVolume = Math.Abs(liNetPositions);

                    // Bring the numerical properties on the position into balance. 
                    // i.e. Buys - Sells = No. of Open Positions
                    if (Math.Abs(mMsg.Buys - mMsg.Sells) != mMsg.TotalOpenVolume)
                    {
                        if (liNetPositions == 0)
                        {
                            mMsg.Buys = mMsg.Sells;
                        }
                        else if (liNetPositions > 0)
                        {
                            mMsg.Buys = liNetPositions + mMsg.Sells;
                        }
                        else // Negative Net Positions
                        {
                            if (mMsg.Buys > mMsg.Sells)
                            {
                                mMsg.Sells = mMsg.Buys - liNetPositions;
                            }
                            else
                            {
                                mMsg.Buys = liNetPositions + mMsg.Sells;
                            }
                        }
                    }

                    //****************************************** WORKING ORDERS ********************
                    // Update the position with working orders - i.e. used to determine if there are working orders
                    foreach (APIPlus.Order order in Orders)
                    {
                        mMsg.WorkingBuys += (order.BuySell == BuySell.Buy ? order.WorkingVolume : 0);
                        mMsg.WorkingSells += (order.BuySell == BuySell.Sell ? order.WorkingVolume : 0);
                    }

                    //****************************************** TRADE PRICE LIVE UPDATE ********************
                    List<PriceQuote> laBalancedQuotes = new List<PriceQuote>();

                    // Get a balanced pair off an entire position
                    decimal ldSell = 0;
                    decimal ldBuy = 0;
                    for (int i = 0; i < mLegPositions.Count; i++)
                    {
                        int iNet = mLegPositions[i].Buys - mLegPositions[i].Sells;

                        // If any leg nets to 0 the whole strategy quantity is 0
                        if (iNet == 0)
                        {
                            break;
                        }
                        if (iNet < 0)
                        {
                            PriceQuote loQuote = new PriceQuote(mMarket, mLegPositions[i].TotalSellFillPrice,
                                Math.Abs(iNet), BuySell.Sell);

                            laBalancedQuotes.Add(loQuote);

                            // Sign always evaluates to 1 in both branches, because each quote's
                            // side follows the sign of iNet. A leg's contribution therefore
                            // depends only on its multiplier.
                            decimal Sign = ((iNet < 0 ? -1 : 1) == (int)loQuote.Side ? 1 : -1);
                            ldSell = ldSell + (mMarket.LegMarkets[i].LegDefinition.LegMultiplier *
                                Sign * loQuote.Price.GetValueOrDefault().ToCash(mMarket));
                        }
                        else
                        {
                            PriceQuote loQuote = new PriceQuote(mMarket, mLegPositions[i].TotalBuyFillPrice,
                                Math.Abs(iNet), BuySell.Buy);

                            laBalancedQuotes.Add(loQuote);

                            decimal Sign = ((iNet < 0 ? -1 : 1) == (int)loQuote.Side ? 1 : -1);
                            ldBuy = ldBuy + (mMarket.LegMarkets[i].LegDefinition.LegMultiplier *
                                Sign * loQuote.Price.GetValueOrDefault().ToCash(mMarket));
                        }

                    }

                    if (laBalancedQuotes.Count == mLegPositions.Count)
                    {
                        mMsg.set_TotalOpenPrice(mMarket,

                            // Use the absolute price to avoid negative open prices
                            Price.Abs(mMarket.PriceCalc.ComputeImpliedPrice(miImpliedSpreadPositions < 0 ? BuySell.Sell : BuySell.Buy,
                                                                     laBalancedQuotes.ToArray(), false).GetValueOrDefault()));
                    }

                    if (ldBuy > 0)
                    {
                        mMsg.set_TotalBuyFillPrice(mMarket, Price.FromCash(mMarket, ldBuy));
                    }

                    if (ldSell > 0)
                    {
                        mMsg.set_TotalSellFillPrice(mMarket, Price.FromCash(mMarket, ldSell));
                    }
                }
                catch (Exception loEx)
                {
                    Tracing.ErrorTrace("SpreadPosition.UpdatePosition(), Error: {0}", loEx);
                }

                // Update the RPL - Use a cash calculation.
                #region RPL UPL
                mMsg.RPL = (double)AggregateRPLCash();
                #endregion

                // Raise the event
                RaisePositionUpdate();
            }
        }

        private Price? CalculateAverageOpenPrice()
        {
            try
            {
                decimal totalTradesTotalPrice = 0;
                int totalTrades = 0;

                // Populate all the implied spread orders into a list - include all current session quotes
                List<AggregatedTrade> llAggregatedTrades = new List<AggregatedTrade>();

                // Add the naturally implied fills in the session
                foreach (KeyValuePair<string, SpreaderOrder> loFilledOrder in Spreader.SpreaderHost.FilledOrders())
                {
                    // Check the fill matches market id and account
                    if (loFilledOrder.Value.Market.MarketID == Market.MarketID
                        && loFilledOrder.Value.Account.AccountID == Account.AccountID)
                    {
                        foreach (Trade loTradePerOrderForMarket in loFilledOrder.Value.Trades.Trades)
                        {
                            llAggregatedTrades.Add(new AggregatedTrade(loTradePerOrderForMarket, TradeType.CurrentSession));
                        }
                    }
                }

                // Add the implied previous strategy fills
                foreach (KeyValuePair<string, List<SpreadTrade>> loTradePerOrder in mdPreviousTrades)
                {
                    foreach (Trade loTradePerOrderForMarket in loTradePerOrder.Value)
                    {
                        // Check the fill matches market id and account
                        if (loTradePerOrderForMarket.Order.Market.MarketID == Market.MarketID
                            && loTradePerOrderForMarket.Order.Account.AccountID == Account.AccountID)
                        {
                            llAggregatedTrades.Add(new AggregatedTrade(loTradePerOrderForMarket, TradeType.PreviousSession));
                        }
                    }
                }

                // Add the implied leg-in/leg-out fills
                foreach (KeyValuePair<string, List<SpreadTrade>> loTradePerOrder in mdLegInOutTrades)
                {
                    foreach (Trade loTradePerOrderForMarket in loTradePerOrder.Value)
                    {
                        // Check the fill matches market id and account
                        if (loTradePerOrderForMarket.Order.Market.MarketID == Market.MarketID
                            && loTradePerOrderForMarket.Order.Account.AccountID == Account.AccountID)
                        {
                            // Leg-in trades count as previous-session trades when they are timed
                            // before the connection time, and as current-session trades otherwise.
                            llAggregatedTrades.Add(new AggregatedTrade(loTradePerOrderForMarket,
                                loTradePerOrderForMarket.Time < Spreader._ConnectionTime ? TradeType.PreviousSession : TradeType.CurrentSession));
                        }
                    }
                }

                // Sort the strategy trades
                llAggregatedTrades.Sort(new AggregatedTradeComparer());
                int originalTradeCount = llAggregatedTrades.Count;

                // Get Open Trades only and calculate the average open trades.
                if (Host.Settings.AvgPriceCalculation == AvgPriceCalculationType.TickSpruch)
                {
                    GetOpenSpreadTrades(ref llAggregatedTrades);
                }
                else if (Host.Settings.AvgPriceCalculation == AvgPriceCalculationType.LastTradeUntilMatch)
                {
                    GetOpenUntilClosedSpreadTrades(ref llAggregatedTrades);
                }

                // Get the open position price from the strategy trades
                foreach (AggregatedTrade _oTrade in llAggregatedTrades)
                {
                    // This is a volume-weighted average. Example: 2 lots at 10 and 1 lot at 13
                    // give 11.
                    totalTradesTotalPrice += Convert.ToDecimal(_oTrade.Trade.Volume) * (decimal)_oTrade.Trade.Price;
                    totalTrades += _oTrade.Trade.Volume;
                }

                if (totalTrades > 0)
                {
                    Spreader.moSpreaderOperations.Label("SpreadPosition - "
                        + "Average Open Ticks Method [" + menAveragePriceCalculationMethod.ToString() + "] "
                        + "Strategy [" + Market.Display.Description(true) + "] "
                        + "Avg [" + (totalTradesTotalPrice / Convert.ToDecimal(totalTrades)).ToString() + "] "
                        + "Num Trades [" + totalTrades.ToString() + " of " + originalTradeCount.ToString() + " (Aggregated)]");

                    return totalTrades > 0 ? new Price(totalTradesTotalPrice / (decimal)totalTrades) : (Price?)null;
                }

                return null;

            }
            catch (Exception) { return null; }
        }

        internal void GetOpenSpreadTrades(ref List<AggregatedTrade> plAggregatedTrades)
        {
            // Count the total bought & number of sold
            int tradedBuys = 0;
            int tradedSells = 0;

            foreach (AggregatedTrade loTradeQuote in plAggregatedTrades)
            {
                if (loTradeQuote.Trade.Order.BuySell == BuySell.Buy)
                {
                    tradedBuys += loTradeQuote.Trade.Volume;
                }
                else
                {
                    tradedSells += loTradeQuote.Trade.Volume;
                }
            }

            // Calculate the Open Trades only
            if (tradedBuys != tradedSells)
            {
                // Get the position, trim the trade list to only open symetical positions
                // +ve Position - No. of opening buys
                // -ve Position - No. of opening sells
                int iPos = tradedBuys - tradedSells;

                // Iterate through the trades and get the Symetrical Position only from the last trade of Strategy List
                int iPosInOut = 0;
                List<AggregatedTrade> laSymTradeQuotes = new List<AggregatedTrade>();

                // No. of bought and sold traded quantities
                int iBuysPerPosition = 0;
                int iSellsPerPosition = 0;

                // Iterate through the reversed list of sorted trades
                foreach (AggregatedTrade loTradeQuote in plAggregatedTrades.Reverse<AggregatedTrade>())
                {
                    if (loTradeQuote.Trade.Order.BuySell == BuySell.Buy)
                    {
                        iBuysPerPosition += loTradeQuote.Trade.Volume;
                    }
                    else
                    {
                        iSellsPerPosition += loTradeQuote.Trade.Volume;
                    }
                    iPosInOut = iBuysPerPosition - iSellsPerPosition;

                    if (iPos > 0)
                    {
                        // Check if No. of OpenPosition has been reached
                        if (iPosInOut == iPos)
                        {
                            // Exact match
                            laSymTradeQuotes.Add(loTradeQuote);
                            break;
                        }
                        else if (iPosInOut > iPos)
                        {
                            // Don't include the amount that falls above the iPos amount
                            SpreadTrade newSpreadTradeQuote = new SpreadTrade(
                                Spreader.Host,
                                loTradeQuote.Trade.Order,
                                loTradeQuote.Trade.Time,
                                loTradeQuote.Trade.ExchangeTime,
                                loTradeQuote.Trade.TradeDate,
                                loTradeQuote.Trade.Price,
                                loTradeQuote.Trade.Volume - Math.Abs(iPosInOut - iPos), // included the amount that falls within the iPos amount
                                loTradeQuote.Trade.ResidualVolume);

                            AggregatedTrade newAggregatedTrade = new AggregatedTrade(newSpreadTradeQuote, loTradeQuote.TradeType);
                            
                            laSymTradeQuotes.Add(newAggregatedTrade);

                            // iPos amount has been reached, stop processing the rest of the trades
                            break;
                        }
                        else // (iPosInOut < iPos)
                        {
                            // We don't have match - keep on appending
                            laSymTradeQuotes.Add(loTradeQuote);
                        }
                    }
                    else if (iPos < 0) // iPos < 0
                    {
                        // Check if No. of OpenPosition has been reached
                        if (iPosInOut == iPos)
                        {
                            // Exact match
                            laSymTradeQuotes.Add(loTradeQuote);
                            break;
                        }
                        else if (iPosInOut < iPos)
                        {
                            // Don't include the amount that falls above the iPos amount
                            SpreadTrade newSpreadTradeQuote = new SpreadTrade(
                                Spreader.Host,
                                loTradeQuote.Trade.Order,
                                loTradeQuote.Trade.Time,
                                loTradeQuote.Trade.ExchangeTime,
                                loTradeQuote.Trade.TradeDate,
                                loTradeQuote.Trade.Price,
                                loTradeQuote.Trade.Volume - Math.Abs(iPosInOut - iPos), // included the amount that falls within the iPos amount
                                loTradeQuote.Trade.ResidualVolume);

                            AggregatedTrade newAggregatedTrade = new AggregatedTrade(newSpreadTradeQuote, loTradeQuote.TradeType);
                            
                            laSymTradeQuotes.Add(newAggregatedTrade);

                            // iPos amount has been reached, stop processing the rest of the trades.
                            break;
                        }
                        else // (iPosInOut > iPos)
                        {
                            // We don't have match - keep on appending
                            laSymTradeQuotes.Add(loTradeQuote);
                        }
                    }
                } // Processed all trades for this

                // Sort the result list and override the working quotes
                laSymTradeQuotes.Sort(new AggregatedTradeComparer());

                plAggregatedTrades = laSymTradeQuotes;
            }
            else
            {
                plAggregatedTrades = new List<AggregatedTrade>();
            }
        }

        internal void GetOpenUntilClosedSpreadTrades(ref List<AggregatedTrade> plAggregatedTrades)
        {
            int tradedBuys = 0;
            int tradedSells = 0;

            List<AggregatedTrade> laOpenTrades = new List<AggregatedTrade>();

            foreach (AggregatedTrade _oTrade in plAggregatedTrades)
            {
                if (_oTrade.Trade.Order.BuySell == BuySell.Buy)
                {
                    // A trade counts as opening when its side had not fallen behind the other side
                    // before it, so a trade that flips the position is kept whole.
                    if (tradedBuys >= tradedSells)
                        laOpenTrades.Add(_oTrade);
                    tradedBuys = tradedBuys + _oTrade.Trade.Volume;
                }
                else
                {
                    if (tradedSells >= tradedBuys)
                        laOpenTrades.Add(_oTrade);
                    tradedSells = tradedSells + _oTrade.Trade.Volume;
                }
            }

            plAggregatedTrades = laOpenTrades;
        }

        private ImpliedPositionBalance CheckImpliedPositionBalance()
        {
            // Check the position is balanced.
            ImpliedPositionBalance leBalance = ImpliedPositionBalance.Balanced;

            // Check if the buys and sells are off
            int iOnPosition = 0;
            for (int i = 0; i < mLegPositions.Count; i++)
            {
                if (mLegPositions[i].Market == mMarket.LegMarkets[i].Market)
                {
                    if (mLegPositions[i].Buys - mLegPositions[i].Sells == 0)
                        iOnPosition += 1;
                }
            }

            // When every leg is flat the position counts as balanced.
            if (iOnPosition == mLegPositions.Count)
                return leBalance;

            // Check the spread is balanced. 
            int iMaxNetPosition = 0;
            int iSpreadDirection = 0;

            // Check the maximum spread position.
            for (int i = 0; i < mLegPositions.Count; i++)
            {
                if (mLegPositions[i].Market == mMarket.LegMarkets[i].Market)
                {
                    iMaxNetPosition = Math.Max(iMaxNetPosition,
                        (int)Math.Abs(mLegPositions[i].Buys - mLegPositions[i].Sells) / mMarket.LegMarkets[i].LegDefinition.TradeRatio);
                }
            }

            for (int i = 0; i < mLegPositions.Count; i++)
            {

                if (mLegPositions[i].Market == mMarket.LegMarkets[i].Market)
                {
                    int iNetPosition = mLegPositions[i].Buys - mLegPositions[i].Sells;

                    // Look for position inconsistencies.
                    if (Math.Abs(iNetPosition) < Math.Abs(mMarket.LegMarkets[i].LegDefinition.TradeRatio))
                    {
                        leBalance = ImpliedPositionBalance.UnBalanced_TradeRatio_NotEnoughPositions;
                        break;
                    }

                    if (iNetPosition % mMarket.LegMarkets[i].LegDefinition.TradeRatio != 0)
                    {
                        leBalance = ImpliedPositionBalance.UnBalanced_TradeRatio_NotExactNumberOfPositions;
                        break;
                    }

                    if (iMaxNetPosition != Math.Abs(iNetPosition) / mMarket.LegMarkets[i].LegDefinition.TradeRatio)
                    {
                        leBalance = ImpliedPositionBalance.UnBalanced_TradeRatio_NotExactMultiples;
                        break;
                    }

                    // Check the spread side.
                    if ((iNetPosition > 0 ? 1 : -1) != ((int)mMarket.LegMarkets[i].LegDefinition.LegSide))
                    {
                        iSpreadDirection += 1;
                    }
                }
            }

            // Evaluate the overall balance.
            if (leBalance == ImpliedPositionBalance.Balanced)
            {
                if ((iSpreadDirection != 0) &&
                    (iSpreadDirection != mLegPositions.Count))
                {
                    leBalance = ImpliedPositionBalance.UnBalanced_Sides;
                }
            }

            return leBalance;
        }

        /// <summary>
        /// Adjusts implied spread trades per the leg bust.
        /// </summary>
        /// <param name="poOrder">The leg order that was busted.</param>
        /// <param name="poTrade">The leg trade that was busted.</param>
        private void AdjustSpreadTradesPerBust(Order poOrder, Trade poTrade)
        {
            if (poOrder != null && poTrade != null)
            {
                // A busted previous-session order is dropped from the stored trades, and the
                // spread trades are rebuilt without it.
                if (Spreader._PreviousTrades.ContainsKey(poOrder.UniqueID))
                {
                    if (Spreader._PreviousTrades.Remove(poOrder.UniqueID))
                    {
                        mdPreviousTrades = GetPreviousSessionsSpreadTrades(mMarket.SpreadDefinition, true, false);
                    }
                }

                // Get the trades
                Dictionary<string, List<Trade>> ldLegInTrades = new Dictionary<string, List<Trade>>(Spreader.GetNonSpreaderOrderFills(poOrder.Account.AccountID, false));

                // Remove the bust from the collection of leg in trades.
                if (ldLegInTrades.ContainsKey(poOrder.UniqueID))
                {
                    ldLegInTrades.Remove(poOrder.UniqueID);

                    // Get the updated strategy trades
                    mdLegInOutTrades = GetLegInLegOutSpreadTrades(mMarket.SpreadDefinition, true, ldLegInTrades, false);
                }

            }
        }

        // Clear all position related data
        private void Clear()
        {
            foreach (APIPlus.Position position in mLegPositions)
            {
                RemoveHandlers(position);
            }
            mLegPositions.Clear();
            mMsg = new MsgAccountPosition2();
        }

        private void AddHandlers(APIPlus.Position legPosition)
        {
            legPosition.PositionComplete +=
                    new APIPlus.Position.PositionCompleteEventHandler(LegPosition_PositionComplete);
            
            legPosition.PositionUpdate +=
                new APIPlus.Position.PositionUpdateEventHandler(LegPosition_PositionUpdate);
            
            legPosition.OrderFill +=
                new APIPlus.Position.OrderFillEventHandler(LegPosition_OrderFilled);
        }

        private void RemoveHandlers(APIPlus.Position legPosition)
        {
            legPosition.PositionComplete -=
                    new PositionCompleteEventHandler(LegPosition_PositionComplete);
            
            legPosition.PositionUpdate -=
                new APIPlus.Position.PositionUpdateEventHandler(LegPosition_PositionUpdate);
            
            legPosition.OrderFill -=
                new APIPlus.Position.OrderFillEventHandler(LegPosition_OrderFilled);
        }

        private void LegPosition_PositionComplete(APIPlus.Position poPosition)
        {
            foreach (APIPlus.Position position in mLegPositions)
            {
                if (!position.Complete)
                    return;
            }

            RaisePositionComplete();
        }

        private void LegPosition_PositionUpdate(APIPlus.Position poPosition, bool pbUPLOnly)
        {
            // Check if the position data is there and is not just UPL
            if (poPosition != null && !pbUPLOnly)
            {
                for (int i = 0; i < mLegPositions.Count; i++)
                {
                    // The stored leg position is replaced by the one sent with the event, matched
                    // by market id.
                    if (mLegPositions[i].Market.MarketID == poPosition.Market.MarketID )
                        mLegPositions[i] = poPosition;
                }

                // Update the position without recalculating the average open ticks
                UpdatePosition(false);
            }
        }

        private void LegPosition_OrderFilled(APIPlus.Position poPosition, APIPlus.Order poOrder, APIPlus.Trade poTrade)
        {
            if (poOrder != null && poTrade != null)
            {
                // A bust arrives as a negative volume on a busted order. Other fills affect the
                // leg-in spread trades only when the order has no tag relation, meaning it was not
                // placed by a strategy.
                if (poOrder.Change == OrderChange.Busted && poTrade.Volume < 0)
                {
                    // Adjust the computed strategy trades per the bust
                    AdjustSpreadTradesPerBust(poOrder, poTrade);
                }
                else if (poOrder.TagRelationID == null || poOrder.TagRelationID == "")
                {
                    // Update the implied trade
                    mdLegInOutTrades = GetLegInLegOutSpreadTrades(mMarket.SpreadDefinition, true, null, false);
                }

                // Force recalcute of the average open price of the implied strategy positions
                moAverageOpenPrice = CalculateAverageOpenPrice();
            }
        }

        public override long ProcessOrderUpdate(MsgOrderUpdateMultiD poMessage)
        {
            long lMaxTime = 0;
            
            // Only process messages if market is enabled
            if (mMarket.Enabled)
            {
                try
                {
                    if (Tracing.TraceVerbose)
                    {
                        Tracing.Trace("SpreaderPosition.ProcessOrderUpdate(), Order updates: {0}", poMessage.ToXML());
                    }

                    // Add updated and new orders.
                    APIPlus.OrderList.UpdateList loUpdates = new APIPlus.OrderList.UpdateList(Account, Market);
                    loUpdates.Historical = poMessage.Historical;

                    APIPlus.OrderList.UpdateList loNews = new APIPlus.OrderList.UpdateList(Account, Market);
                    loNews.Historical = poMessage.Historical;

                    // Create a list of performance messages.
                    MsgOrderPerformance3 loOrderPerformance = new MsgOrderPerformance3();
                    loOrderPerformance.AccountID = poMessage.AccountID;
                    loOrderPerformance.MarketID = poMessage.MarketID;
                    bool lbAddPerformance = false;

                    // Update the message into the orders.
                    APIPlus.Order order = null;
                    MsgOrderUpdateBaseD updateMessage = null;

                    for (int i = 0; i <= poMessage.List.Count - 1; i++)
                    {
                        updateMessage = (MsgOrderUpdateBaseD)poMessage.List[i];
                        // Only a complete update may create a missing order. A partial update for
                        // an unknown order is logged and dropped.
                        order = Orders[updateMessage.UniqueID];
                        if (order == null)
                        {
                            // Add a new order if this is a complete update.
                            if (updateMessage.MessageType == MessageTypes.MSGORDERUPDATED)
                            {
                                order = new OrderReal(Host, Account, Market,
                                                       (MsgOrderUpdateD)updateMessage);
                                Orders.Add(order);
                                loNews.Add(order);

                                // Always take the highest time
                                lMaxTime = Math.Max(lMaxTime, order.Time.Ticks);
                            }
                            else
                            {
                                Tracing.WarnTrace("SpreaderPosition.ProcessOrderUpdate(), Order not found and not a complete update: {0}", updateMessage.UniqueID);
                            }
                        }
                        else
                        {
                            loUpdates.Add(order);
                            // Always take the highest time
                            lMaxTime = Math.Max(lMaxTime, order.Time.Ticks);
                        }
                    }

                    if (loNews.Count > 0)
                    {
                            // Add the new orders.
                            if (Account.Complete)
                            {
                                RaiseOrderAdded(loNews);
                            }
                    }

                    // Send the updates through.
                    if (loUpdates.Count > 0 && (Account.Complete || lbAddPerformance))
                    {
                        RaiseOrderUpdate(loUpdates);
                    }

                    // Update the positions
                    UpdatePosition();
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("SpreaderPosition.ProcessOrderUpdate(), Error: {0}", ex);
                }
            }

            return lMaxTime;
        }
    }
}
