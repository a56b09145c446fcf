/*
 * Builds Renko bricks of a fixed price height from trades or from bars, and writes them into the
 * target BarDataSeries. Every price goes through AggregatePrice. It first snaps the opening price
 * to a brick grid, then keeps mPreviousBar as the newest brick. It appends one brick for each full
 * brick-size move past that brick and edits the brick in place for smaller moves. When
 * UpdateFromBase supplies a base series and aggregator, trades go to the base series instead. That
 * series' update event then rolls this series back to a saved brick and replays the base bars.
 */
using System;
using System.Collections.Generic;
using DALLEDEX.T4Chart.DataProvider;

namespace DALLEDEX.T4Chart.ChartData.Aggregators
{
	class RenkoAggregator : IAggregator
	{	
		/// <summary>
		/// Base series and its aggregator, both set by UpdateFromBase; while mBaseAggregator is
		/// null, AddTrade aggregates trades itself.
		/// </summary>
		private BarDataSeries mBaseSeries;
		private IAggregator mBaseAggregator;
		private readonly BarInterval mBarInterval;
		private double mPriceInterval;
		/// <summary>
		/// Price height of one brick: the interval's Period times the price increment, e.g. Period
		/// 10 with increment 0.25 gives 2.5.
		/// </summary>
		private double mBrickSize;
		/// <summary>
		/// Picks which bar prices feed AggregatePrice: Close uses the close alone, and any other
		/// value uses high and low.
		/// </summary>
		private FigureChartPriceType mPriceType = FigureChartPriceType.Close;
		private readonly BarDataSeries mSeries;
		
		/// <summary>
		/// Rollback point, a copy of the last brick after finalized base bars were applied; each
		/// live update removes bricks from its time onward and puts it back.
		/// </summary>
		private IBarDataPoint mBaseDataPoint = null;
		
		/// <summary>
		/// Grid-aligned starting levels taken from the first price in session; they guide the first
		/// bricks until mPreviousBar exists.
		/// </summary>
		private double? mInitialHigh = null;
		private double? mInitialLow = null;
		private DateTime mInitialTime = DateTime.MinValue;
		private DateTime mInitialTradeDate = DateTime.MinValue;
		
		/// <summary>
		/// Newest brick, edited in place as prices arrive; while it is null, AggregatePrice takes
		/// the initialization path.
		/// </summary>
		private LiveBarDataPoint mPreviousBar = null;

		public RenkoAggregator(BarDataSeries series)
		{
			mSeries = series;
			
			mBarInterval = mSeries.Args.BarInterval;
			if (series.Market != null)
			{
				// Without a market, bricks are Period price units high.
				mPriceInterval = Convert.ToDouble(series.Market.MinPriceIncrement);		
			}
			else
			{
				Tracing.WarnTrace("RenkoAggregator(), BarDataSeries does not have a valid market. Using a default price interval of 1.");
				mPriceInterval = 1;
			}
			
			mBrickSize = (mBarInterval.Period * mPriceInterval);	
			
			// Only a base interval other than one tick reads a price type; with no base or a
			// one-tick base, the Close default from the field stays.
			BarInterval baseInterval = mBarInterval.GetExConfig("BaseInterval") as BarInterval;
			if(baseInterval != null && !baseInterval.Equals(BarInterval.OneTick))
			{
				object priceTypeObj = mBarInterval.GetExConfig("RenkoPriceType");
				if(priceTypeObj is FigureChartPriceType)
				{
					mPriceType = (FigureChartPriceType)priceTypeObj;
				}
				else
				{
					Tracing.ErrorTrace("RenkoAggregator(), Interval-based aggregation with no PriceType specified. Defaulting to Close.");
					mPriceType = FigureChartPriceType.Close;
				}
			}
		}
		
		public void AddTrade(DateTime time, Price tradePrice, int volume, BidOffer side, DateTime tradedate, object tag, bool islive, Queueing queueing)
		{
			double tPrice = Convert.ToDouble(tradePrice);
			// Without a base aggregator the trade price is used as both high and low; with one,
			// the trade becomes a tick on the base series, and the bricks are then rebuilt in
			// mBaseSeries_DataSourceUpdated.
			if (mBaseAggregator == null)
			{
				AddTradeEx(time, tPrice, volume, side, tradedate, tag, islive, queueing);
			}
			else
			{
				TradeSide dir = TradeSide.Unknown;
				switch(side)
				{
					case BidOffer.Ask :
						dir = TradeSide.Aggressor;
						break;
					case BidOffer.Bid :
						dir = TradeSide.Auction;
						break;
				}
				
				// Basing from ticks, just directly feed base series, which will create data points to be aggregated in the base aggregator
				// Cannot change bar series directly since old, non-finalized data points will never get replaced.
				
				mBaseSeries.AddLiveTick(new TickDataPoint(time, tradePrice, volume, dir, tradedate, tag, islive));
			}
		}
		
		public void AddBar(DateTime time, DateTime closetime, double open, double high, double low, double close, int volume, int bidvolume, int offervolume, int tradecount, int tradesatbid, int tradesatoffer, DateTime tradedate, object tag, bool islive, Queueing queueing)
		{
			AddBarEx(time, closetime, open, high, low, close, volume, bidvolume, offervolume, tradecount, tradesatbid, tradesatoffer, tradedate, tag, islive, queueing);
		}

		public void AddSettlement(Settlement settl, Queueing queueing)
		{
			mSeries.AddSettlement(settl);
		}
		
		public void AddOpenInterest(OpenInterest oi, Queueing queueing)
		{
			mSeries.AddOpenInterest(oi);
		}
		
		public void AddModeChange(MarketModeChange mode, Queueing queueing)
		{
			mSeries.AddModeChange(mode);
		}

		private void AddTradeEx(DateTime time, double tickprice, int volume, BidOffer side, DateTime tradedate, object tag, bool islive, Queueing queueing)
		{
			AggregatePrice(time, tickprice, tickprice, volume, tradedate, tag, islive, queueing);
		}
		
		private void AddBarEx(DateTime time, DateTime closetime, double open, double high, double low, double close, int volume, int bidvolume, int offervolume, int tradecount, int tradesatbid, int tradesatoffer, DateTime tradedate, object tag, bool islive, Queueing queueing)
		{
			// Close aggregates the close as both high and low, so only closes can add bricks;
			// otherwise the bar's high drives uptrends and its low drives downtrends.
			if(mPriceType == FigureChartPriceType.Close)
			{
				AggregatePrice(time, close, close, volume, tradedate, tag, islive, queueing);
			}
			else // High-Low
			{
				AggregatePrice(time, high, low, volume, tradedate, tag, islive, queueing);
			}
		}
		
		public void AggregatePrice(DateTime time, double high, double low, int volume, DateTime tradedate, object tag, bool islive, Queueing queueing)
		{
			///// 
			///// Check if the incoming price is valid, i.e. difference between high & low is above brick size/fraction
			///// Then Aggregate by modifying existing bricks
			///// 
			
			double tlow = low;
			double thigh = high;
			
			// Prices outside the session change neither bricks nor the initial levels.
			if(!mSeries.Args.Session.Contains(time))
			{
				return;  
			}
	
			if(mPreviousBar == null)
			{
				/////
				///// INITIALIZE PRICE ROUND
				///// 
				
				if(mInitialHigh.HasValue && mInitialLow.HasValue)
				{
					// Example with initial high 100, brick 2.5 and a high of 105.4: bricks 100 to
					// 102.5 and 102.5 to 105 are drawn, then the loop stops because 105.4 is below
					// 107.5. A price within one brick of both levels draws nothing and leaves the
					// levels as they are.
					if(thigh >= mInitialHigh.Value + mBrickSize)
					{
						// Upper uptrend brick fill
						double lvl = mInitialHigh.Value;
						while(thigh >= lvl + mBrickSize)
						{
							double open = lvl + mBrickSize;
							double close = lvl;
							double bhigh = open;
							double blow = close;
							
							// Open and close are passed swapped, so these seed bricks have open
							// below close and rise.
							// Bricks of one price move are 1 ms apart, as in the trend loops below.
							DateTime btime = mPreviousBar != null && time <= mPreviousBar.Time ? mPreviousBar.Time.AddMilliseconds(1) : time;
							mPreviousBar = new LiveBarDataPoint(btime, time, close, open, blow, bhigh, 0, 0, 0, 0, 0, 0, tradedate, tag, islive);
							
							AddDataPoint(mPreviousBar, queueing);
							lvl += mBrickSize;
						}
					}
					else if(mInitialLow.Value - tlow >= mBrickSize)
					{
						// Lower downtrend brick fill
						double lvl = mInitialLow.Value;
						while(tlow <= lvl - mBrickSize)
						{
							double open = lvl - mBrickSize;
							double close = lvl;
							double bhigh = close;
							double blow = open;
							
							DateTime btime = mPreviousBar != null && time <= mPreviousBar.Time ? mPreviousBar.Time.AddMilliseconds(1) : time;
							// Falling seed brick: the values are passed so that Open is lvl and
							// Close is lvl minus one brick.
							mPreviousBar = new LiveBarDataPoint(btime, time, close, bhigh, blow, open, 0, 0, 0, 0, 0, 0, tradedate, tag, islive);
							
							AddDataPoint(mPreviousBar, queueing);
							lvl -= mBrickSize;
						}
					}
				}
				else
				{
					// Snaps the first price down onto a grid of brick-size steps anchored at
					// BasePrice; with BasePrice 0 and brick 2.5, a high of 101.3 gives 100 and a
					// low of 99.9 gives 97.5. No brick is drawn for this price.
					mInitialHigh = Math.Floor((thigh - mBarInterval.BasePrice) / mBrickSize) * mBrickSize + mBarInterval.BasePrice;
					mInitialLow = Math.Floor((tlow - mBarInterval.BasePrice) / mBrickSize) * mBrickSize + mBarInterval.BasePrice;
					mInitialTime = time;
					mInitialTradeDate = tradedate;
				}
			}
			else
			{
				// A brick's bounds are the max and min of its Open and Close, so rising and
				// falling bricks are tested alike. After a falling brick from 100 to 97.5 with
				// brick 2.5, reversing up needs 102.5, while continuing down needs 95.
				if(thigh >= Math.Max(mPreviousBar.Open, mPreviousBar.Close) + mBrickSize)
				{
					////////
					//////// Uptrend
					////////
						
					// Extend the current uptrend with (possibly) the queued tail end
					while(thigh >= Math.Max(mPreviousBar.Open, mPreviousBar.Close) + mBrickSize)
					{
						double nextclose = Math.Max(mPreviousBar.Open, mPreviousBar.Close) + mBrickSize;
						double nextopen = Math.Max(mPreviousBar.Open, mPreviousBar.Close);
						
						double nexthigh = nextclose;
						double nextlow = nextclose;
						// Reversal from a falling brick: the new rising brick takes the old
						// brick's Low, which may hold an intermediate low, and the old brick's Low
						// is cut back to its Close. Continuation bricks get High and Low equal to
						// their close.
						if(mPreviousBar.Open > mPreviousBar.Close)
						{
							
							// Closes any falling trends
							nextlow = mPreviousBar.Low;
							mPreviousBar.Low = mPreviousBar.Close;
							if (queueing == Queueing.None)
							{
								mSeries.DataPointUpdated(mPreviousBar);
							}
						}
						
						// Keeps brick times strictly increasing even when the input time equals or
						// precedes the newest brick's time.
						DateTime nexttime = time;
						if (mPreviousBar != null && nexttime <= mPreviousBar.Time)
						{
							nexttime = mPreviousBar.Time.AddMilliseconds(1);
						}
						
						mPreviousBar = new LiveBarDataPoint( nexttime, time, nextopen, nextclose, nextlow, nextclose, 0, 0, 0, 0, 0, 0, tradedate, tag, islive);
						
						AddDataPoint(mPreviousBar, queueing);
					} 
					
					// Handles intermediate high
					if(high > mPreviousBar.High)
					{
						// Records the overshoot past the last brick's close, e.g. a high of 103.4
						// after a brick closing at 102.5 sets High and Low to 103.4; a later down
						// reversal copies that High onto the new falling brick.
						mPreviousBar.High = high;
						mPreviousBar.Low = high;
						
						// Marks BOTH High as low. This gives the appearance of a column w/o flagging it as a high column.
						if (queueing == Queueing.None)
						{
							mSeries.DataPointUpdated(mPreviousBar);
						}
					}
				}
				else if (tlow <= Math.Min(mPreviousBar.Open, mPreviousBar.Close) - mBrickSize)
				{
					////////
					//////// Downtrend
					////////
					
					while(tlow <= Math.Min(mPreviousBar.Open, mPreviousBar.Close) - mBrickSize)
					{
						double nextclose = Math.Min(mPreviousBar.Open, mPreviousBar.Close) - mBrickSize;
						double nextopen = Math.Min(mPreviousBar.Open, mPreviousBar.Close);
						
						double nexthigh = nextclose;
						double nextlow = nextclose;
						// Reversal from a rising brick: the new falling brick takes the old
						// brick's High, which may hold an overshoot, and the old brick's High is
						// cut back to its Close.
						if(mPreviousBar.Open < mPreviousBar.Close)
						{
							// Closes any rising trends
							nexthigh = mPreviousBar.High;
							mPreviousBar.High = mPreviousBar.Close;
							
							if (queueing == Queueing.None)
							{
								mSeries.DataPointUpdated(mPreviousBar);
							}
						}
						
						DateTime nexttime = time;
						if (mPreviousBar != null && nexttime <= mPreviousBar.Time)
						{
							nexttime = mPreviousBar.Time.AddMilliseconds(1);
						}
						
						mPreviousBar = new LiveBarDataPoint(nexttime, time, nextopen, nexthigh, nextlow, nextclose, 0, 0, 0, 0, 0, 0, tradedate, tag, islive);
						AddDataPoint(mPreviousBar, queueing);
						
					} 
					
					// Handles intermediate low
					if(tlow < mPreviousBar.Low)
					{
						// Mirror of the intermediate high: Low and High both move to the new low.
						mPreviousBar.Low = tlow;
						mPreviousBar.High = tlow;
						
						if (queueing == Queueing.None)
						{
							mSeries.DataPointUpdated(mPreviousBar);
						}
					}
				}
				else
				{
					////////
					//////// Intermediate Trend i.e. Not an uptrend or downtrend, is an intermediate high low, with at least one brick width from previous
					////////
					
					if (mPreviousBar != null && mPreviousBar != null)
					{
						// Price within one brick of both edges: the newest brick's close time
						// moves forward and its High and Low widen to include the price, but no
						// brick is added.
						mPreviousBar.CloseTime = time;
						mPreviousBar.High = Math.Max(mPreviousBar.High, high);
						mPreviousBar.Low = Math.Min(mPreviousBar.Low, low);
						if (queueing == Queueing.None)
						{
							mSeries.DataPointUpdated(mPreviousBar);
						}
					}
					else if (mPreviousBar != null)
					{
						IBarDataPoint bp = BarDataPoint.CreateBar(mPreviousBar.Time, time, mPreviousBar.Open, Math.Max(mPreviousBar.High, high), Math.Min(mPreviousBar.Low, low), mPreviousBar.Close, 0, 0, 0, 0, 0, 0, mPreviousBar.TradeDate, mPreviousBar.Tag, mPreviousBar.IsLive);
						
						if (queueing == Queueing.Queued)
						{
							mSeries.QueueDataPoint(bp);
						}
						else
						{
							mSeries.AddDataPoint(bp);
						}
					}
				}
			}
		}
		
		/// <summary>
		/// Queued input goes to the series queue; otherwise the point is added at once.
		/// </summary>
		private void AddDataPoint (IBarDataPoint bar, Queueing queueing)
		{
			if (queueing == Queueing.Queued)
			{
				mSeries.QueueDataPoint(bar);
			}
			else
			{
				mSeries.AddDataPoint(bar);
			}
		}
		
		/// <summary>
		/// A null aggregator or series leaves no subscription, so AddTrade keeps aggregating trades
		/// directly. The first rollback point is the last bar the series already holds.
		/// </summary>
		public void UpdateFromBase(BarDataSeries baseSeries, IAggregator baseAggregator)
		{
			mBaseSeries = baseSeries;
			mBaseAggregator = baseAggregator;
			if(mBaseAggregator != null && mBaseSeries != null)
			{				
				mBaseDataPoint = mSeries.GetLastBar();
				mBaseSeries.DataSourceUpdated += new EventHandler<DataSeriesUpdatedEventArgs>(mBaseSeries_DataSourceUpdated);
			}
		}
		
		/// <summary>
		/// Set once a finalized base bar has been applied; from then on, clearing the series keeps
		/// the initial levels instead of resetting them.
		/// </summary>
		private bool initCommited = false;

		private void mBaseSeries_DataSourceUpdated(object sender, DataSeriesUpdatedEventArgs e)
		{
			Tracing.Trace("");
			
			// Only a non-empty live-trade update rolls back; other update types still replay the
			// points in e.LiveUpdateTimeRange below without removing anything first.
			if(e.UpdateType == DataSeriesUpdateType.NewLiveTrades && !e.LiveUpdateTimeRange.IsEmpty)
			{	
				if(mBaseDataPoint != null)
				{
					Tracing.Trace("RenkoAggregator.mBaseSeries_DataSourceUpdated(), Rolling back to data point: {0}", mBaseDataPoint);
					// The range starts at the snapshot's own time, so that bar is removed too and
					// the snapshot is re-added. This discards bricks built from live base bars,
					// and mPreviousBar then continues from the saved brick.
					mSeries.RemoveDataPoints(new TimeRange(mBaseDataPoint.Time, DateTime.MaxValue));				
					if(mBaseDataPoint != null)
					{
						mSeries.AddDataPoint(mBaseDataPoint);
						mPreviousBar = mBaseDataPoint as LiveBarDataPoint;
					}
				}
				else
				{
					Tracing.Trace("RenkoAggregator.mBaseSeries_DataSourceUpdated(), No rollbackback point, clearing series.");
					mSeries.Clear();
					mPreviousBar = null;
					
					// Initial High-Low must also be cleared
					if(!initCommited)
					{
						Tracing.Trace("                                                              clearing init levels.");
						mInitialHigh = null;
						mInitialLow = null;
					}
				}
			}
			
			// This needs to be done AFTER those other conditions otherwise the reset condition will just dump this renko_iline.
			IBarDataPoint priceBar = mBaseSeries.GetLastBar();
			if (priceBar == null)
			{
				Tracing.Trace("RenkoAggregator.mBaseSeries_DataSourceUpdated(), Base series is empty.");
				return;
			}
				
			List<IBarDataPoint> finalized = new List<IBarDataPoint>();
			List<IBarDataPoint> live = new List<IBarDataPoint>(); 
			
			foreach(IBarDataPoint barData in mBaseSeries.PointsBetween(e.LiveUpdateTimeRange))
			{
				// Every point before the base series' last bar counts as finalized, and the last
				// bar as still forming; e.g. points at 10:00, 10:01 and 10:02 with the last bar at
				// 10:02 split into two finalized and one live.
				if(barData.Time < priceBar.Time)
				{
					finalized.Add(barData);
				}
				else
				{
					live.Add(barData);
				}
			}
			
			foreach(IBarDataPoint barData in finalized)
			{
				Tracing.Trace("RenkoAggregator.mBaseSeries_DataSourceUpdated(), Applying finalized bar: {0}", barData);
				AddBarEx(barData.Time, barData.CloseTime, barData.Open, barData.High, barData.Low, barData.Close, barData.Volume, barData.VolumeAtBid, barData.VolumeAtOffer, barData.Trades, barData.TradesAtBid, barData.TradesAtOffer, barData.TradeDate, barData.Tag, false, Queueing.None);
			}
			
			if(!initCommited)
			{
				// Stays false until a finalized bar has been seen, so levels taken from live bars
				// alone are dropped on the next clear.
				initCommited |= (finalized.Count > 0);
				Tracing.Trace("RenkoAggregator.mBaseSeries_DataSourceUpdated(), Committing init levels: high: {0}, low: {1}", mInitialHigh, mInitialLow);
			}
			
			// As we Finalize the Now bar, we should get the new Renko_iline, with its new high-low values.
			mBaseDataPoint = mSeries.GetLastBar();
			if(mBaseDataPoint != null)
			{
				// Stores a new object with the same values, so in-place edits the live pass makes
				// to mPreviousBar cannot reach the rollback point, even if the series returned
				// that same instance.
				mBaseDataPoint = new LiveBarDataPoint(mBaseDataPoint.Time, mBaseDataPoint.CloseTime, mBaseDataPoint.Open, mBaseDataPoint.High, mBaseDataPoint.Low, mBaseDataPoint.Close, mBaseDataPoint.Volume, mBaseDataPoint.VolumeAtBid, mBaseDataPoint.VolumeAtOffer, mBaseDataPoint.Trades, mBaseDataPoint.TradesAtBid, mBaseDataPoint.TradesAtOffer, mBaseDataPoint.TradeDate, mBaseDataPoint.Tag, mBaseDataPoint.IsLive);
			}
			// The snapshot, null when this series is empty, is also published in the series' extra
			// data.
			mSeries.SetExData("BaseDataPoint", mBaseDataPoint);
			Tracing.Trace("RenkoAggregator.mBaseSeries_DataSourceUpdated(), Set new rollback point: {0}", mBaseDataPoint);
			
			// CLOCK UPDATE, now bar keeps changing
			foreach(IBarDataPoint barData in live)
			{
				Tracing.Trace("RenkoAggregator.mBaseSeries_DataSourceUpdated(), Temporarily applying bar: {0}", priceBar);
				// Bricks drawn from the forming base bar stand until the next live update removes
				// them by the rollback above.
				AddBarEx(barData.Time, barData.CloseTime, barData.Open, barData.High, barData.Low, barData.Close, barData.Volume, barData.VolumeAtBid, barData.VolumeAtOffer, barData.Trades, barData.TradesAtBid, barData.TradesAtOffer, barData.TradeDate, barData.Tag, true, Queueing.None);
			}
		}
	}
}
