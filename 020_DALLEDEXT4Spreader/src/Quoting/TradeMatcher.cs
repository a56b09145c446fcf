using System;
using DALLEDEX.T4Grid.GridData;
using System.Linq;
using System.Collections.Generic;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.Quoting;
using System.Diagnostics;
using System.Collections.Concurrent;

namespace DALLEDEX.T4Spreader.Quoting
{
    /// <summary>
    /// Matches leg trades of a strategy market into theoretical strategy trades.
    /// </summary>
    public class TradeMatcher :  ITradeMatcher, IDisposable 
    {
        #region Constructors
		private static readonly int MaximumTradeMatchingInterval = 50;

		public TradeMatcher(DateTime tradeDate, API.SpreaderMarket market, LegMarket[] legmarkets, IPriceCalc pricingCalc)
        {
            mTradeDate = tradeDate;
            mSpreaderMarket = market;
            mLegMarkets = legmarkets;
            mPricingCalc = pricingCalc;

			// With no spread definition, the interval defaults to 50 ms and due-to-spread matching
			// is off.
			TradeMatchingInterval = mSpreaderMarket.SpreadDefinition != null ? mSpreaderMarket.SpreadDefinition.QuotationPricingParameters.TradeMatchingInterval : MaximumTradeMatchingInterval;
			EnableDueToSpreadMatching = mSpreaderMarket.SpreadDefinition != null ? mSpreaderMarket.SpreadDefinition.QuotationPricingParameters.EnableDueToSpreadMatching : false;

			mTradesByLeg = new LegTradeCollection[legmarkets.Length];
            for (int i = 0; i < legmarkets.Length; ++i)
            {
                LegTradeCollection coll = new LegTradeCollection(legmarkets[i]);
                mTradesByLeg[i] = coll;
                // Legs are indexed both by position, for matching, and by market ID, for routing
                // incoming trades. Two legs with the same market ID would share one ID entry.
                mTradesByMarket[legmarkets[i].Market.MarketID] = coll;
            }

            for (int i = 0; i < legmarkets.Length; i++)
            {
                Market m = legmarkets[i].Market;
                // Historical trades for the trade date are requested per leg. Each response
                // arrives in LegMarket_ChartDataComplete.
                m.BeginRequestChartData(mTradeDate, mTradeDate, ChartDataType.Trade, ChartDataRequestApplication.Trade, LegMarket_ChartDataComplete);
            }
        }

		internal TradeMatcher(DateTime tradeDate, API.SpreaderMarket market, LegMarket[] legmarkets, IPriceCalc pricingCalc, bool loadhistorcialtrades)
        {
            mTradeDate = tradeDate;
            mSpreaderMarket = market;
            mLegMarkets = legmarkets;
            mPricingCalc = pricingCalc;

			TradeMatchingInterval = mSpreaderMarket.SpreadDefinition != null ? mSpreaderMarket.SpreadDefinition.QuotationPricingParameters.TradeMatchingInterval : MaximumTradeMatchingInterval;
			EnableDueToSpreadMatching = mSpreaderMarket.SpreadDefinition != null ? mSpreaderMarket.SpreadDefinition.QuotationPricingParameters.EnableDueToSpreadMatching : false;

			mTradesByLeg = new LegTradeCollection[legmarkets.Length];
            for (int i = 0; i < legmarkets.Length; ++i)
            {
                LegTradeCollection coll = new LegTradeCollection(legmarkets[i]);
                mTradesByLeg[i] = coll;
                mTradesByMarket[legmarkets[i].Market.MarketID] = coll;
            }

			// Without a history load, the matcher and all legs start initialized. The first
			// MatchTrades call then goes straight to live matching.
			if (loadhistorcialtrades)
			{
				for (int i = 0; i < legmarkets.Length; i++)
				{
					Market m = legmarkets[i].Market;
					m.BeginRequestChartData(mTradeDate, mTradeDate, ChartDataType.Trade, ChartDataRequestApplication.Trade, LegMarket_ChartDataComplete);
				}
			}
			else
			{
				// mark the matcher and all legs as initialized without loading historical trades
				mInitialized = true;
				for (int c = 0; c < mTradesByLeg.Length; c++)
				{
					mTradesByLeg[c].Initialized = true;
				}
			}
		}

        #endregion

        #region Public properties

		/// <summary>
		/// Gets or sets the historic total traded volume.
		/// </summary>
		/// <value>
		/// The historic total traded volume.
		/// </value>
		public int HistoricTotalTradedVolume
		{
			get { return miHistoricTotalTradedVolume; }
			set { miHistoricTotalTradedVolume = value; }
		}
		/// <summary>
		/// Gets or sets the theoretical total traded volume.
		/// </summary>
		/// <value>
		/// The theoretical total traded volume.
		/// </value>
		public int TheoreticalTotalTradedVolume
		{
			get { return miTheoreticalTotalTradedVolume; }
			set { miTheoreticalTotalTradedVolume = value; }
		}
		/// <summary>
		/// Gets or sets the actual total traded volume.
		/// </summary>
		/// <value>
		/// The actual total traded volume.
		/// </value>
		public int ActualTotalTradedVolume
		{
			get { return miActualTradedVolume; }
			set { miActualTradedVolume = value; }
		}
		/// <summary> Total traded volume of historic, theoretical and actual trades </summary>
		public int TotalTradedVolume
		{
			// This is the sum of the three totals. Live match TTVs are offset by it.
			get { return miHistoricTotalTradedVolume + miTheoreticalTotalTradedVolume + miActualTradedVolume; }
		}

        /// <summary>
        /// Trade matching interval in milliseconds
        /// </summary>
        public int TradeMatchingInterval
        {
            // A non-positive value is ignored, and the previous interval is kept. Until a positive
            // value is set, MaxLegTradeTimeDelta is zero, so the getter returns 0.
            get { return (Int32) MaxLegTradeTimeDelta.TotalMilliseconds; }
            set { 
                if(value > 0)
                    MaxLegTradeTimeDelta = TimeSpan.FromMilliseconds(value); 
            }
        }

		/// <summary> Enable or disable trade matching on due to spread trades </summary>
		public bool EnableDueToSpreadMatching
		{
			get { return mbEnableDueToSpreadMatching; }
			set { mbEnableDueToSpreadMatching = value; }
		}
        #endregion

        #region Public methods

        public void Dispose()
        {
            // Disposing only sets the flag. Afterwards, queuing, history responses and matching
            // all return without doing any work.
            if (!mIsDisposed)
            {
                mIsDisposed = true;
            }
        }

        /// <summary>
        /// Queues a leg trade for matching
        /// </summary>
        /// <param name="trade"></param>
        public void ProcessLegTrade(TradeHistoryItem trade)
        {
            if (mIsDisposed)
            {
                return;
            }

            // Trades are only queued here. They are added to leg collections and matched in
            // MatchTrades.
            mTradeQueue.Enqueue(trade);


        }

        /// <summary>
        /// Loads the historical trades of a leg market
        /// </summary>
        /// <param name="request"></param>
        private void LegMarket_ChartDataComplete(IChartDataRequest request)
        {
            if (mIsDisposed)
            {
                return;
            }

            // Once historic matching has run, later history responses are rejected.
            if (mInitialized)
            {
                Tracing.ErrorTrace("TradeMatcher.LegMarket_ChartDataComplete(), Leg market [{0}] trade collection has already been initialized with historical trades.", request.Market.MarketID);
                return;
            }

            LegTradeCollection collection = null;
            if (!mTradesByMarket.TryGetValue(request.Market.MarketID, out collection))
            {

                Tracing.ErrorTrace("TradeMatcher.LegMarket_ChartDataComplete(), Chart data received for unrecognized market: [{0}]", request.Market.MarketID);
                return;
            }

            if (request.Status != ChartDataRequestStatus.Complete)
            {
                Tracing.WarnTrace("TradeMatcher.LegMarket_ChartDataComplete(), Chart data request failed. Historical trade information is not available for this leg. MarketID: {0} [{1}]. Request: {2}", request.Market.MarketID, request.Market.Display.Description(), request.RequestID);
            }
            else
            {
                try
                {
                    ulong dueToSpreadCount = 0;
                    ulong legTradeCount = 0;
                    while (request.Data.Read())
                    {
                        switch (request.Data.Change)
                        {
                            case ChartDataChange.Trade:
                                {
                                    // Due-to-spread trades are counted whether or not they are
                                    // used. Only trades with positive volume are considered.
                                    // Due-to-spread trades are added only when
                                    // EnableDueToSpreadMatching is set.
                                    if((request.Data.DueToSpread && request.Data.TradeVolume > 0)) // Count total due to spread trades
                                        ++ dueToSpreadCount;
                                    if (request.Data.TradeVolume > 0 && (!request.Data.DueToSpread || EnableDueToSpreadMatching))
                                    {
										// History items are created as historic with a TTV of 0. A
										// match made only from them is therefore marked historic.
										collection.AddTrade(new API.TradeHistoryItem(request.Market, request.Data.TradeDate, request.Data.Time, request.Data.TradePrice, request.Data.TradeVolume, true, 0)); // Due to spread trades only when enabled
                                        ++legTradeCount; // Count total leg trades added
                                    }
                                }
                                break;
                        }

                    }
                    if (legTradeCount > 0)
                        Tracing.InfoTrace("TradeMatcher: Chart Data read. Market [{0}] [{1}] TotLegTrades [{2}] DueToSpreadTrades [{3}] EnabledDueToSpread [{4}] RequestID [{5}] StartTradeDate [{6:MM/dd/yyyy}] EndTradeDate [{7:MM/dd/yyyy}]", request.Market.Display.Description(), request.Market.MarketID, legTradeCount, dueToSpreadCount, EnableDueToSpreadMatching, request.RequestID, request.TradeDatesProcessed.StartDate, request.TradeDatesProcessed.EndDate);
					if (ChartDataComplete != null)
					{
						// The event fires only when every leg already holds at least one trade. It
						// can fire again on a later leg's response. The loop stops at the first
						// empty leg, so the traced count list may be partial.
						bool allLegsAvailable = true;
						string numLegTradesList = "";
						foreach (var marketkvp in mTradesByMarket)
						{
							numLegTradesList += marketkvp.Value.TradeCount.ToString() + " ";
							if (marketkvp.Value.TradeCount == 0)
							{ allLegsAvailable = false; break; }
						}
						try
						{
							if (allLegsAvailable)
							{
								Tracing.InfoTrace("TradeMatcher.LegMarket_ChartDataComplete(), Raised ChartDataComplete event for strategy market [{0}] NumLegTrades [{1}] StartDate [{2:MM/dd/yyyy}] EndDate [{3:MM/dd/yyyy}]", mSpreaderMarket.MarketID, numLegTradesList.Trim(), request.TradeDatesProcessed.StartDate, request.TradeDatesProcessed.EndDate);
								// Exceptions from handlers are traced here so they do not skip
								// marking the leg initialized.
								ChartDataComplete.Invoke(this, EventArgs.Empty);
							}
						}
						catch (Exception ex)
						{
							Tracing.ErrorTrace("TradeMatcher.LegMarket_ChartDataComplete(), ChartDataComplete event handler raised an unhandled exception: {0}", ex);
						}
					}
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("TradeMatcher.LegMarket_ChartDataComplete(), Error processing historical chart data: {0}", ex);
                }
            }

            // Each recognized leg is marked initialized even when the request failed or reading
            // threw, so one missing history cannot block matching forever. A response for an
            // unrecognized market returns earlier and leaves its leg uninitialized.
            collection.Initialized = true;
        }



        /// <summary>
        /// Matches the historic trades once, and the queued leg trades thereafter
        /// </summary>
        /// <returns></returns>
        public List<API.TradeHistoryItem> MatchTrades()
        {
			List<API.TradeHistoryItem> matches = new List<API.TradeHistoryItem>();

            if (mIsDisposed)
            {
                return matches;
            }

            // Nothing is matched until every leg's historical load has finished, whether it
            // succeeded or failed.
            if (!AllLegsInitialized)
                return matches;
		
			// The first call that finds every leg initialized runs historic matching and does not
			// drain the queue. Live trades queued meanwhile are matched on the next call, after
			// mInitialized becomes true.
			if (mInitialized)
			{
				// Queued live trades join their leg's collection before matching. A trade for a
				// market that is not a leg is traced and discarded.
				foreach (API.TradeHistoryItem trade in mTradeQueue.DequeueAll())
				{
					LegTradeCollection collection = null;
					if (!mTradesByMarket.TryGetValue(trade.Market.MarketID, out collection))
					{
						Tracing.ErrorTrace("TradeMatcher.MatchTrades(), Trade queued for unrecognized market: [{0}]", trade.Market.MarketID);
						// this should not ever happen, but it might happen if someone configures a strategy to
						// trade into a contract directly (where the types are the same)
					}
					else
					{
						collection.AddTrade(trade);
					}
				}

				#region Computing Trades
				bool allLegsAvailable = true;
				foreach (var collection in mTradesByLeg)
				{
					if (collection == null || collection.TradeCount == 0)
					{
						allLegsAvailable = false;
						break;
					}
				}

				if (allLegsAvailable)
				{
					if (mbNonHistoricMatchingStart)
					{
						Tracing.InfoTrace("TradeMatcher.MatchTrades(), Ready to match Theoretical Strategy Trades (non-Historic). Leg trades available. Initialized [{0}] Matching Interval [{1}] DueToSpreadMatching [{2}] Market [{3}] Desc [{4}]", mInitialized.ToString(), TradeMatchingInterval, EnableDueToSpreadMatching, mSpreaderMarket.MarketID, mSpreaderMarket.Display.Description());
						mbNonHistoricMatchingStart = false;
					}

					// Live matching adds the current TotalTradedVolume to each match's TTV. The
					// matched volume is then added to the theoretical total.
					matches = MatchImpliedTrades(mSpreaderMarket, mTradesByLeg, true);
					if (matches.Count > 0)
					{
						int TradeCount = 0;
						foreach (TradeHistoryItem trade in matches)
						{
							miTheoreticalTotalTradedVolume += trade.Volume;
							if (Tracing.TraceTradeData)
							{
								Tracing.InfoTrace("TradeMatcher.MatchTrades(), Theoretical Match ({0} ms) (non-Historic). Market [{1}] Desc [{2}] Price [{3}] Volume [{4}] TTV [{5}] TradeCount [{6}] Time [{7:MM/dd/yyyy HH:mm:ss.fff}]", TradeMatchingInterval, trade.Market.MarketID, trade.Market.Display.Description(), trade.Price.ToString(), trade.Volume.ToString(), TotalTradedVolume, TradeCount, trade.Time);
							}
							if (Tracing.TraceData)
								TradeCount++;
						}
					}
				}
				#endregion
			}
			else
			{
				Tracing.InfoTrace("TradeMatcher.MatchTrades(), Processing Historic Strategy Trades. Initialized [{0}] Matching Interval [{1}] Market [{2}] Desc [{3}]", mInitialized.ToString(), TradeMatchingInterval, mSpreaderMarket.MarketID, mSpreaderMarket.Display.Description());
				string numLegTradesList = "";
				foreach (LegTradeCollection ltrade in mTradesByLeg)
					numLegTradesList += ltrade.TradeCount.ToString() + " ";
				Tracing.InfoTrace("TradeMatcher.MatchTrades(), Start Historic matching of Implied Strategy Trades (non-Chart). Market [{0}] Desc [{1}] NumLegTrades [{2}]", mSpreaderMarket.MarketID, mSpreaderMarket.Display.Description(), numLegTradesList.Trim());
				// Historic matches start their TTV at zero and are added to the historic total.
				matches = MatchImpliedTrades(mSpreaderMarket, mTradesByLeg, false);
				int TradeCount = 0;
				foreach (TradeHistoryItem trade in matches)
				{
					miHistoricTotalTradedVolume += trade.Volume;
					if (Tracing.TraceData)
						TradeCount++;
				}
				Tracing.InfoTrace("TradeMatcher.MatchTrades(), Processed Historic Strategy Trades. Initialized [{0}] Matching Interval [{1}] Historic TTV [{2}] NumTrades [{3}] Market [{4}] Desc [{5}]", mInitialized.ToString(), TradeMatchingInterval, miHistoricTotalTradedVolume, matches.Count, mSpreaderMarket.MarketID, mSpreaderMarket.Display.Description());
				mInitialized = true; // Set to initialized to show we have loaded and processed historical trades
			}

            return matches;
        }


		/// <summary>
		/// We pointer the first TradeHistoryItem in each market; the one with the latest timestamp becomes
		/// the target. If we find a match we truncate and advance the pointers. If we don't, we truncate and
		/// advance the pointer for the trades outside the matching interval, and the latest timestamp becomes
		/// the new target (perhaps multiple times if it has an abnormally large velocity).
		/// </summary>
		/// <param name="poSpreaderMarket"></param>
		/// <param name="poTradesByLeg"></param>
		/// <param name="pbAdjustWithCurrentTTV"></param>
		/// <returns></returns>
		public List<API.TradeHistoryItem> MatchImpliedTrades(SpreaderMarket poSpreaderMarket, LegTradeCollection[] poTradesByLeg, 
			bool pbAdjustWithCurrentTTV = false)
        {
			List<API.TradeHistoryItem> plMatches = new List<API.TradeHistoryItem>();

			if (poSpreaderMarket == null || poTradesByLeg == null)
			{
				Tracing.WarnTrace("TradeMatcher.MatchImpliedTrades(), No [{0}] Available. Stack [{1}]", poSpreaderMarket == null ? "Strategy Market" : "Leg Trades", Environment.StackTrace);
				return plMatches;
			}

			if (poTradesByLeg.Length != poSpreaderMarket.LegMarkets.Count)
			{
				Tracing.WarnTrace("TradeMatcher.MatchImpliedTrades(), Strategy Market Legs [{0}] not equal to TradesByLeg [{1}] Stack [{2}]", poSpreaderMarket.LegMarkets.Count, poTradesByLeg.Length, Environment.StackTrace);
				return plMatches;
			}

			int iMatchCount = 0; // Count of matched trades made
			int iTradeCount = 0; // Tracing info only
			int iPrevView = 0;
			DateTime pTemporaryPoint = DateTime.MinValue;
			bool plStreamIsDry = false;
			// The first target is the latest top trade time across all legs. If any leg has no
			// trade at all, matching is skipped and the result is empty.
			for (int i = 0; i < poSpreaderMarket.LegMarkets.Count; i++)
			{
				if (poTradesByLeg[i].TopTrade != null)
					pTemporaryPoint = poTradesByLeg[i].TopTrade.Time > pTemporaryPoint
										 ? poTradesByLeg[i].TopTrade.Time : pTemporaryPoint;
				else
				{
					plStreamIsDry = true;  // This correctly detects can't-continue situations
					break;
				}
			}
			while (!plStreamIsDry)
			{
				bool target_found = true;
				for (int i = 0; i < poSpreaderMarket.LegMarkets.Count; i++)
				{
					// A leg's top trade is popped while it lies more than TradeMatchingInterval
					// milliseconds from the target time, in either direction. For example, with a
					// 50 ms interval and a target of 10:00:00.080, a leg trade at 10:00:00.000 is
					// dropped, while one at 10:00:00.040 stays.
					while ((poTradesByLeg[i].TopTrade == null)
						|| Math.Abs(pTemporaryPoint.Subtract(poTradesByLeg[i].TopTrade.Time).TotalMilliseconds) > TradeMatchingInterval)
					{
						target_found = false;
						poTradesByLeg[i].PopTrade();
						if (poTradesByLeg[i].TopTrade == null)
						{
							// Once any leg runs out of trades, no further match can form. Leftover
							// trades in the other legs stay queued for a later call.
							plStreamIsDry = true;
							break;
						}

						// A popped leg can expose a trade later than the current target. That
						// later time becomes the new target, and the legs already checked are
						// tested against it on the next pass of the outer loop, because
						// target_found is now false.
						if (poTradesByLeg[i].TopTrade.Time > pTemporaryPoint)
							pTemporaryPoint = poTradesByLeg[i].TopTrade.Time;
					}
				}
				if (!plStreamIsDry && target_found)
				{
					// Yay! All legs are within limit of the bottom trade... and can become a match.
					// The minimum size is the smallest lot in all legs.
					int min_volume = poTradesByLeg[0].TopTrade.Volume;
					// The match counts as historic only if every leg's top trade is historic.
					bool historic = poTradesByLeg[0].TopTrade.Historic;
					for (int i = 1; i < poSpreaderMarket.LegMarkets.Count; i++)
					{
						min_volume = Math.Min(min_volume, poTradesByLeg[i].TopTrade.Volume);
						historic = historic && poTradesByLeg[i].TopTrade.Historic;
					}

					List<PriceQuote> pxComponents = new List<PriceQuote>();
					DateTime pTemporaryPoint2 = pTemporaryPoint;
					for (int i = 0; i < poSpreaderMarket.LegMarkets.Count; i++)
					{
						var toptrade = poTradesByLeg[i].TopTrade;
						// This reduces the leg trade in place, so its remaining volume is carried
						// into the next match. The price quote added below records this remaining
						// volume, not the matched one.
						toptrade.Volume -= min_volume;
						if (toptrade.Volume <= 0)
						{
							// So this leg's trade has been completely consumed, and we will not be able to
							// find another trade to match it yet in the next cycle.
							poTradesByLeg[i].PopTrade();
						}
						// Add this leg's price to the pricing matrix
						pxComponents.Add(new PriceQuote(toptrade.Market, toptrade.Price, toptrade.Volume, poSpreaderMarket.LegMarkets[i].LegDefinition.LegSide, QuoteType.None));
						// Now we need to set our new temporary pointer; whichever is further in the future -- if any.
						if ((poTradesByLeg[i].TopTrade != null) && (poTradesByLeg[i].TopTrade.Time > pTemporaryPoint2))
							pTemporaryPoint2 = poTradesByLeg[i].TopTrade.Time;
					}
					// The implied price is computed from the leg prices as a buy, then rounded
					// down to the strategy market's price increments.
					Price? impliedPrice = poSpreaderMarket.PriceCalc.ComputeImpliedPrice(BuySell.Buy, pxComponents.ToArray(), true);
					impliedPrice = impliedPrice.GetValueOrDefault().RoundDown(poSpreaderMarket);

					// The TTV is a running total across this call's matches. For example, matches
					// of 3 and 2 get TTVs of 3 and 5. In live matching the current
					// TotalTradedVolume is added, so with TotalTradedVolume at 100 they get 103
					// and 105.
					iMatchCount = iPrevView + min_volume;
					if (pbAdjustWithCurrentTTV)
						iMatchCount = iMatchCount + TotalTradedVolume;

					// The trade date is derived from the match time through the contract's
					// trade-date rules, not taken from mTradeDate.
					TradeHistoryItem impliedTrade = new API.TradeHistoryItem(poSpreaderMarket, poSpreaderMarket.Contract.TradeDate.GetTradeDate(pTemporaryPoint), pTemporaryPoint, impliedPrice.Value, min_volume, historic, iMatchCount, pxComponents);
					plMatches.Add(impliedTrade);

					// The new temporary pointer becomes the latest top trade time of the legs
					pTemporaryPoint = pTemporaryPoint2;
					// Add a "match", no matter how small.
					iTradeCount++;
					iPrevView = iPrevView + min_volume;
				}
			}
			if (Tracing.TraceData)
			{
				if (plMatches.Count > 0)
					Tracing.InfoTrace("TradeMatcher.MatchImpliedTrades(), Processed Implied Matching request. NumMatchedStrategyTrades [{0}] TTV [{1}] Market [{2}] Desc [{3}]", iTradeCount.ToString(), iMatchCount.ToString(), poSpreaderMarket.MarketID, poSpreaderMarket);
			}
			// Consecutive matches with the same price and time are merged before they are
			// returned.
			List<API.TradeHistoryItem> plTrades = AggregateTradeVolumes(plMatches); // Aggragate and return trade information, which in this case is just volume
			return plTrades;
        }

		/// <summary> Combine the volumes of matching trades </summary>
		/// <param name="plTrades"></param>
		/// <returns></returns>
		private List<TradeHistoryItem> AggregateTradeVolumes(List<TradeHistoryItem> plTrades)
		{
			try
			{
				// Only adjacent entries are merged. They merge when the price is equal and the
				// times are less than 1 ms apart. The merged entry is the first trade object,
				// mutated in place. It holds the summed volume and the TTV of the last merged
				// entry. For example, (10:00:00.000, 5.25, vol 2, TTV 2) followed by
				// (10:00:00.000, 5.25, vol 3, TTV 5) becomes vol 5, TTV 5.
				if (plTrades.Count > 1)
				{
					List<TradeHistoryItem> trades = new List<TradeHistoryItem>();

					int i = 0;
					while (i < plTrades.Count)
					{
						TradeHistoryItem trade = plTrades[i];
						int volume = trade.Volume;
						int ttv = trade.TTV;

						int j = i + 1;
						while (j < plTrades.Count)
						{
							TradeHistoryItem nextTrade = plTrades[j];
							if (nextTrade.Price.Equals(trade.Price) && Math.Abs(nextTrade.Time.Subtract(trade.Time).TotalMilliseconds) < 1)
							{
								volume += nextTrade.Volume;
								ttv = nextTrade.TTV;
								++j;
							}
							else
							{
								break;
							}
						}

						trade.Volume = volume;
						trade.TTV = ttv;

						trades.Add(trade);

						i = j;
					}
					if (trades.Count > 0)
					{
						return trades;
					}
				}
			}
			catch(Exception ex)
			{
				Tracing.WarnTrace("TradeMatcher.AggregateTradeVolumes, Exception aggregating volumes for multiple identical trades. Market [{0}] Exception [{1}]", mSpreaderMarket.MarketID, ex.ToString());
				// If aggregation throws, the unmerged list is returned. Entries already mutated
				// before the exception keep their changed values.
				return plTrades;
			}
			return plTrades;
		}

        #endregion

        #region Protected methods

        #endregion

        #region Public events

        /// <summary>
        /// Raised when the historical trades of all legs are available
        /// </summary>
        public event EventHandler ChartDataComplete;

        #endregion 

        #region Protected events
		/// <summary>
		/// Process event related to pricing events
		/// </summary>
		/// <param name="poSpreaderMarket"></param>
		/// <param name="psLegend"></param>
		/// <param name="poPrice"></param>
		private void ProcessPricingEvent(SpreaderMarket poSpreaderMarket, Price? poPrice, string psLegend = "")
		{
			try
			{
				// Notification is keyed by the definition's hash code plus the legend. The trace
				// and GUI message are sent once per key. Each new key resets the repeated-warning
				// counter.
				string lsHashCode = poSpreaderMarket.SpreadDefinition.GetHashCode().ToString();
				if (!mdPricingEvent.ContainsKey(lsHashCode + psLegend))
				{
					Tracing.WarnTrace("TradeMatcher.ProcessPricingEvent(), [{0}], Overflow/UnderFlow. Tick Value exceeded int32 conversion limits for rounding: Implied Tick [{1}]. Strategy Definition: <xml>{2}</xml>", poSpreaderMarket.Display.Description(), poPrice.Value.ToString(), poSpreaderMarket.SpreadDefinition.ToXML());
					// Send message to GUI
					Spreader.SpreaderHost.PostMessage(new DALLEDEX.Messages.MarketDataEditor("Custom Strategies Notification", "SPREADER:").LabelWithNotification("Pricing Event: Strategy [" + poSpreaderMarket.SpreadDefinition.Description + "] Market [" + poSpreaderMarket.MarketID + "] exceeded pricing boundaries. Legend [" + psLegend + "] Price [" + poPrice.Value.ToString() + "] Code [" + lsHashCode + "] Definition: <xml>" + poSpreaderMarket.SpreadDefinition.ToXML() + "</xml>", "", false, "", "", ""), MessagePost.Asynchronous);
					mdPricingEvent[lsHashCode + psLegend] = true;
					miPricingEventsCount = 0;
				}
				// The repeated warnings are capped at 100 since the last new key. The pricing
				// event below is raised on every call.
				if (miPricingEventsCount < 100) // Avoid rasing too many pricing event for the system
				{
					Tracing.WarnTrace("TradeMatcher.ProcessPricingEvent, Strategy [" + poSpreaderMarket.SpreadDefinition.Description + "] Market [" + poSpreaderMarket.Display.Description() + "] " + psLegend + " Price [" + poPrice.Value.ToString() + "] exceeded rounding range. Code [" + lsHashCode + "] ");
					miPricingEventsCount++;
				}
				// Raise pricing event, which causes market to be disabled
				string lsLSLegend = (psLegend + " " + poSpreaderMarket.MarketID).Trim();
				// A price below Int32.MinValue is reported as underflow. Any other price is
				// reported as overflow.
				Spreader.RaisePricingEvent(poPrice.Value < Int32.MinValue ? PricingEventArgs.EventType.PriceUnderflow : PricingEventArgs.EventType.PriceOverflow, poSpreaderMarket.SpreadDefinition.SyntheticID, lsLSLegend, null, poSpreaderMarket.SpreadDefinition.GetHashCode(), "");

			}
			catch (Exception ex)
			{
				if (miPricingEventsCount < 100) // Avoid rasing too many pricing event for the system
				{
					Tracing.WarnTrace("TradeMatcher::ProcessPricingEvent, Strategy [{0}] Market [{1}] Code [{2}] Exception [{3}]", poSpreaderMarket.SpreadDefinition.Description, poSpreaderMarket.MarketID, poSpreaderMarket.SpreadDefinition.GetHashCode().ToString(), ex.ToString());
					miPricingEventsCount++;
				}
			}
		}
        #endregion
        #region Overridden methods

        #endregion

        #region Private methods
		/// <summary>
		/// Check if all legs initialized
		/// </summary>
		private bool AllLegsInitialized
		{
			get
			{
				for (int i = 0; i < mTradesByLeg.Length; ++i)
				{
					if (!mTradesByLeg[i].Initialized)
					{
						return false;
					}
				}
				return true;
			}
		}

        #endregion

        #region Private Members

        private API.SpreaderMarket mSpreaderMarket;
        private LegMarket[] mLegMarkets;
        private DateTime mTradeDate;
        private IPriceCalc mPricingCalc;
        private Dictionary<string, LegTradeCollection> mTradesByMarket = new Dictionary<string, LegTradeCollection>();
        private LegTradeCollection[] mTradesByLeg = new LegTradeCollection[0]; 

        private LockFreeQueue<API.TradeHistoryItem> mTradeQueue = new LockFreeQueue<API.TradeHistoryItem>();
        private int miTheoreticalTotalTradedVolume = 0;
        private int miActualTradedVolume = 0;
		private int miHistoricTotalTradedVolume = 0;
        private bool mInitialized = false;
        private bool mIsDisposed = false;
        private bool mbNonHistoricMatchingStart = true; // Used for tracing/ error check only
		private bool mbEnableDueToSpreadMatching = false; // Enable or Disable DueToSpread trade matching
		private ConcurrentDictionary<string, bool> mdPricingEvent = new ConcurrentDictionary<string, bool>();
		private int miPricingEventsCount = 0;
        #endregion

        #region Public Members
		/// <summary>
		/// Trade matching interval reference
		/// </summary>
		public TimeSpan MaxLegTradeTimeDelta;
		#endregion

    }
}
