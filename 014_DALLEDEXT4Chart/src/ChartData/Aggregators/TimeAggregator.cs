/*
 * Builds fixed bars from trades or from already formed bars, for time-based, tick-count and
 * tick-range intervals, and for volume intervals with bar input. One open bar, mPreviousBar, is
 * added to the series when started and then edited in place, with DataPointUpdated raised for
 * unqueued input. When an input no longer fits, the open bar may take a settlement as its close. A
 * point built from it with BarDataPoint.CreateBar is then added, and a new open bar starts from
 * the input. AddTrade, AddBar and, with CloseWithSettlement, AddSettlement first resume from the
 * series' last bar when no open bar is held.
 */
using System;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.DataProvider;

namespace DALLEDEX.T4Chart.ChartData.Aggregators
{
	/// <summary>
	/// Aggregates bars from bars or ticks.  If the new bar is inside (time-wise) the current trade bar, then it updates
	/// the current trade bar with values from the new bar.  If the new bar is after the current trade bar, then the current
	/// trade bar is added to the main chart data list and a new trade bar is started from the new data.
	/// </summary>
	class TimeAggregator : IAggregator
	{
		private readonly BarDataSeries mSeries;
		
		/// <summary>
		/// Open bar being built; null until the first input in session, or until it is resumed from
		/// the series' last bar.
		/// </summary>
		private LiveBarDataPoint mPreviousBar = null;
		
		public TimeAggregator(BarDataSeries series)
		{
			mSeries = series;
		}
		
		/// <summary>
		/// Daily and longer intervals bucket by trade date instead of trade time, so trades with
		/// one trade date fall into one bar whatever their clock time.
		/// </summary>
		private bool AlignToTradeDate { get { return mSeries.Args.BarInterval >= BarInterval.OneDay; } }
		
		public void AddTrade(DateTime time, Price tradePrice, int volume, BidOffer side, DateTime tradedate, object tag, bool islive, Queueing queueing)
		{
			if(!mSeries.Args.Session.Contains(time))
			{
				return;
			}
			
			// adjtime is the start of the bucket the trade falls in, and it becomes the Time of
			// any bar this trade starts.
			DateTime adjtime = AlignToTradeDate ? mSeries.Args.RoundDownToInterval(tradedate, tradedate) : mSeries.Args.RoundDownToInterval(tradedate, time);
			double cprice = Convert.ToDouble(tradePrice);
			
			if (mPreviousBar == null)
			{
				// Resuming: a last bar that is already a LiveBarDataPoint is reused and edited
				// directly; any other bar is copied into a new LiveBarDataPoint, which is added to
				// the series so later trades can edit it.
				IBarDataPoint lastPoint = mSeries.GetLastBar();
				if (lastPoint != null)
				{
					// Copies the referenced data point into grid data to allow editing during a trade.
					if(lastPoint is LiveBarDataPoint)
					{
						mPreviousBar = lastPoint as LiveBarDataPoint;
					}
					else
					{
						mPreviousBar = new LiveBarDataPoint(
							                    lastPoint.Time,	
							                    lastPoint.CloseTime,	
							                    lastPoint.Open,	
							                    lastPoint.High,	
							                    lastPoint.Low,	
							                    lastPoint.Close,	
							                    lastPoint.Volume,	
							                    lastPoint.VolumeAtBid,	
							                    lastPoint.VolumeAtOffer,	
							                    lastPoint.Trades,	
							                    lastPoint.TradesAtBid,	
							                    lastPoint.TradesAtOffer,	
							                    lastPoint.TradeDate,	
							                    lastPoint.Tag,
												lastPoint.IsLive);
						
						if(queueing == Queueing.Queued)
						{
							mSeries.QueueDataPoint(mPreviousBar);
						}
						else
						{
							mSeries.AddDataPoint(mPreviousBar);
						}
					}
				}				
			}
			
			// Empty series: the first trade opens a bar with open, high, low and close all at its
			// price and a trade count of 1.
			if (mPreviousBar == null)
			{
				mPreviousBar = new LiveBarDataPoint(
					        adjtime,	
					        time,	
					        cprice,	
					        cprice,	
					        cprice,	
					        cprice,	
					        volume,	
					        side == BidOffer.Ask ? volume : 0,	
					        side == BidOffer.Bid ? volume : 0,	
					        1,	
					        side == BidOffer.Ask ? 1 : 0,	
					        side == BidOffer.Bid ? 1 : 0,	
					        tradedate,	
					        tag,
							islive);
				if(queueing == Queueing.Queued)
				{
					mSeries.QueueDataPoint(mPreviousBar);
				}
				else
				{
					mSeries.AddDataPoint(mPreviousBar);
				}
			}
			else
			{
				bool interval = false;
				
				if (mSeries.Args.BarInterval.IsTimeBased)
				{
					// Time-based: the trade joins the open bar only when it rounds to the same
					// start time.
					interval = (adjtime == mPreviousBar.Time);
				}
				else if (mSeries.Args.BarInterval.Interval == ChartInterval.Tick)
				{		
					// Tick: the bar takes trades until it holds Period of them, e.g. with Period 5
					// the sixth trade starts a new bar; with BreakOnTradingDay, a change of trade
					// date also starts one.
					interval = (mPreviousBar.Trades < mSeries.Args.BarInterval.Period) && (!mSeries.Args.BreakOnTradingDay || tradedate == mPreviousBar.TradeDate);
					
					// Tick bars have no time buckets, so a new bar's time is clamped to no earlier
					// than the open bar and moved 1 ms past it when equal, e.g. 10:00:00.000
					// becomes 10:00:00.001.
					if(adjtime < mPreviousBar.Time)
					{
						adjtime = mPreviousBar.Time;
					}
					
					if(!interval && adjtime == mPreviousBar.Time)
					{
						adjtime = adjtime.AddMilliseconds(1);
					}
				}
				else if (mSeries.Args.BarInterval.Interval == ChartInterval.TickRange)
				{
					Range<double> range = new Range<double>(mPreviousBar.Low, mPreviousBar.High);
					range = range.Expanded(cprice);
										
					// The trade fits if the bar's span, including its price, stays within Period
					// price increments; with Period 4 and increment 0.25, a bar from 100 to 100.75
					// takes 101.0 (span 1.0), but 101.25 starts a new bar. Any other interval kind
					// leaves interval false, so each trade starts a bar.
					interval = Range.Diff(range) <= mSeries.Args.BarInterval.Period * Convert.ToDouble(mSeries.Market.MinPriceIncrement);
					
					if(adjtime < mPreviousBar.Time)
					{
						adjtime = mPreviousBar.Time;
					}
					
					if(!interval && adjtime == mPreviousBar.Time)
					{
						adjtime = adjtime.AddMilliseconds(1);
					}
				}
					
				if (interval) 
				{ 
					// Update the bar with the new data
					mPreviousBar.CloseTime = time;
					mPreviousBar.High = Math.Max(mPreviousBar.High, cprice);
					mPreviousBar.Low = Math.Min(mPreviousBar.Low, cprice);
					mPreviousBar.Close = cprice;
					mPreviousBar.Volume += volume;
					
					mPreviousBar.VolumeAtBid += side == BidOffer.Ask ? volume : 0;
					mPreviousBar.VolumeAtOffer += side == BidOffer.Bid ? volume : 0;
					
					// Each trade adds one to Trades, which the tick test above compares against
					// Period.
					mPreviousBar.Trades ++;
					mPreviousBar.TradesAtBid += side == BidOffer.Ask ? 1 : 0;
					mPreviousBar.TradesAtOffer += side == BidOffer.Bid ? 1 : 0;
					
					mPreviousBar.IsLive = islive;
					
					// Update last point right above
					if(queueing == Queueing.None)
					{
						mSeries.DataPointUpdated(mPreviousBar);
					}
				} 
				else
				{
					// Confirmed bar - add it to the end of the list
					if(mPreviousBar != null && mPreviousBar != null)
					{
						// At a trade-date change with CloseWithSettlement, the lookup starts from
						// the bar's close time and skips settlements whose trade date is before
						// the bar's. A match replaces the close and widens High or Low if needed,
						// e.g. High 101 and settlement 101.5 give High 101.5.
						if(mSeries.Args.CloseWithSettlement && mPreviousBar.TradeDate != tradedate)
						{
							Settlement settl = mSeries.Settlements.GetClosestGreaterItem(mPreviousBar.CloseTime);
							while(settl != null && settl.TradeDate < mPreviousBar.TradeDate)
							{
								settl = mSeries.Settlements.GetNextItem(settl.Time);
							}
							
							if(settl != null)
							{
								mPreviousBar.Close = settl.Value;
								mPreviousBar.Low = Math.Min(mPreviousBar.Low, mPreviousBar.Close);
								mPreviousBar.High = Math.Max(mPreviousBar.High, mPreviousBar.Close);
							}
						}
						
						// The finalized point is a separate object built from the open bar's
						// values; mPreviousBar is replaced right after, so the old live object
						// gets no further edits.
						IBarDataPoint final = BarDataPoint.CreateBar(	
							                      mPreviousBar.Time,	
							                      mPreviousBar.CloseTime,	
							                      mPreviousBar.Open,	
							                      mPreviousBar.High,	
							                      mPreviousBar.Low,	
							                      mPreviousBar.Close,	
							                      mPreviousBar.Volume,	
							                      mPreviousBar.VolumeAtBid,	
							                      mPreviousBar.VolumeAtOffer,	
							                      mPreviousBar.Trades,	
							                      mPreviousBar.TradesAtBid,	
							                      mPreviousBar.TradesAtOffer,	
							                      mPreviousBar.TradeDate,	
							                      mPreviousBar.Tag,
												  mPreviousBar.IsLive);
												  
						if(queueing == Queueing.Queued)
						{
							mSeries.QueueDataPoint(final);
						}
						else
						{
							mSeries.AddDataPoint(final);
						}
					}
					// The new open bar starts from this trade alone, at adjtime.
					mPreviousBar = new LiveBarDataPoint(
						        adjtime,	
						        time,	
						        cprice,	
						        cprice,	
						        cprice,	
						        cprice,	
						        volume,	
						        side == BidOffer.Ask ? volume : 0,	
						        side == BidOffer.Bid ? volume : 0,	
						        1,	
						        side == BidOffer.Ask ? 1 : 0,	
						        side == BidOffer.Bid ? 1 : 0,	
						        tradedate,	
						        tag,
								islive);
					if(queueing == Queueing.Queued)
					{
						mSeries.QueueDataPoint(mPreviousBar);
					}
					else
					{
						mSeries.AddDataPoint(mPreviousBar);
					}
				}
			}
		}
		
		public void AddBar(DateTime time, DateTime closetime, double open, double high, double low, double close, int volume, int volumeatbid, int volumeatoffer, int tradecount, int tradesatbid, int tradesatoffer, DateTime tradedate, object tag, bool islive, Queueing queueing)
		{
			int leftoverVol = 0;
			
			if(!mSeries.Args.Session.Contains(time))
			{
				return;
			}
			
			// RoundDownToInterval does not produce daily synced bars that end at 00:00:00, e.g 2010-03-09 00:00:00.000
			time = AlignToTradeDate ? mSeries.Args.RoundDownToInterval(tradedate, tradedate) : mSeries.Args.RoundDownToInterval(tradedate, time);
			
			if (mPreviousBar == null)
			{
				IBarDataPoint lastPoint = mSeries.GetLastBar();
				if (lastPoint != null)
				{
					// Copies the referenced data point into grid data to allow editing during a trade.
					if(lastPoint is LiveBarDataPoint)
					{
						mPreviousBar = lastPoint as LiveBarDataPoint;
					}
					else
					{
						mPreviousBar = new LiveBarDataPoint(
							                    lastPoint.Time,	
							                    lastPoint.CloseTime,	
							                    lastPoint.Open,	
							                    lastPoint.High,	
							                    lastPoint.Low,	
							                    lastPoint.Close,	
							                    lastPoint.Volume,	
							                    lastPoint.VolumeAtBid,	
							                    lastPoint.VolumeAtOffer,	
							                    lastPoint.Trades,	
							                    lastPoint.TradesAtBid,	
							                    lastPoint.TradesAtOffer,	
							                    lastPoint.TradeDate,	
							                    lastPoint.Tag,
												lastPoint.IsLive);
						
						if(queueing == Queueing.Queued)
						{
							mSeries.QueueDataPoint(mPreviousBar);
						}
						else
						{
							mSeries.AddDataPoint(mPreviousBar);
						}
					}
				}
			}
			
			if (mPreviousBar == null)
			{
				// Volume interval: an opening input larger than Period is capped, e.g. Period 1000
				// and an input of 1500 start the bar at 1000.
				if (mSeries.Args.BarInterval.Interval == ChartInterval.Volume && volume > mSeries.Args.BarInterval.Period)
				{
					leftoverVol = volume - mSeries.Args.BarInterval.Period;
					volume = mSeries.Args.BarInterval.Period;
				}
				
				mPreviousBar = new LiveBarDataPoint(time, closetime, open, high, low, close, volume, volumeatbid, volumeatoffer, tradecount, tradesatbid, tradesatoffer, tradedate, tag, islive);
				if(queueing == Queueing.Queued)
				{
					mSeries.QueueDataPoint(mPreviousBar);
				}
				else
				{
					mSeries.AddDataPoint(mPreviousBar);
				}
			}
			else
			{
				bool interval = false;
				
				if (mSeries.Args.BarInterval.IsTimeBased)
				{
					// Time-based: input rounding to the open bar's start or earlier merges into
					// it; only a later bucket starts a new bar.
					interval = (time <= mPreviousBar.Time);
				}
				else if (mSeries.Args.BarInterval.Interval == ChartInterval.Tick)
				{
					// The trade count is checked before the input's trades are added, so a bar can
					// end above Period: with Period 5, a bar at 4 trades takes an input of 3 and
					// then holds 7.
					interval = (mPreviousBar.Trades < mSeries.Args.BarInterval.Period) && (!mSeries.Args.BreakOnTradingDay || tradedate == mPreviousBar.TradeDate);
				}
				else if (mSeries.Args.BarInterval.Interval == ChartInterval.TickRange)
				{
					Range<double> range = new Range<double>(mPreviousBar.Low, mPreviousBar.High);
					// Both the input's high and low widen the range, so one wide input bar can
					// close the open bar.
					range = range.Expanded(high);
					range = range.Expanded(low);
					
					// As in AddTrade, the span here is compared against Period price increments.
					interval = Range.Diff(range) <= mSeries.Args.BarInterval.Period * Convert.ToDouble(mSeries.Market.MinPriceIncrement);
				}
				else if (mSeries.Args.BarInterval.Interval == ChartInterval.Volume)
				{
					// Volume bars close once their volume reaches Period.
					interval = (mPreviousBar.Volume < mSeries.Args.BarInterval.Period);
				}
				
				// Volume is also checked before adding, so with Period 1000 a bar at 900 takes an
				// input of 300, holds 1200, and the next input starts a new bar. Any interval kind
				// not tested above leaves interval false.
				if (interval) 
				{ 
					// Update the bar with the new data
					mPreviousBar.CloseTime = closetime;
					// Merging keeps the open bar's Open and Time, takes the input's close and
					// close time, and adds up volumes and trade counts.
					mPreviousBar.High = Math.Max(mPreviousBar.High, high);
					mPreviousBar.Low = Math.Min(mPreviousBar.Low, low);
					mPreviousBar.Close = close;
					mPreviousBar.Volume += volume;
					mPreviousBar.VolumeAtBid += volumeatbid;
					mPreviousBar.VolumeAtOffer += volumeatoffer;
					mPreviousBar.Trades += tradecount;
					mPreviousBar.TradesAtBid += tradesatbid;
					mPreviousBar.TradesAtOffer += tradesatoffer;
					mPreviousBar.IsLive = islive;
					// Update last point right above
					if (queueing == Queueing.None)
					{
						mSeries.DataPointUpdated(mPreviousBar);
					}
				} 
				else
				{
					// Same settlement close as in AddTrade, applied before the finalized copy is
					// built.
					if(mSeries.Args.CloseWithSettlement && mPreviousBar.TradeDate != tradedate)
					{
						Settlement settl = mSeries.Settlements.GetClosestGreaterItem(mPreviousBar.CloseTime);
						while(settl != null && settl.TradeDate < mPreviousBar.TradeDate)
						{
							settl = mSeries.Settlements.GetNextItem(settl.Time);
						}
						
						if(settl != null)
						{
							mPreviousBar.Close = settl.Value;
							mPreviousBar.Low = Math.Min(mPreviousBar.Low, mPreviousBar.Close);
							mPreviousBar.High = Math.Max(mPreviousBar.High, mPreviousBar.Close);
						}
					}
					
					// Confirmed bar - add it to the end of the list
					if(mPreviousBar != null && mPreviousBar != null)
					{
						IBarDataPoint final = BarDataPoint.CreateBar(	
							                        mPreviousBar.Time,	
							                        mPreviousBar.CloseTime,	
							                        mPreviousBar.Open,	
							                        mPreviousBar.High,	
							                        mPreviousBar.Low,	
							                        mPreviousBar.Close,	
							                        mPreviousBar.Volume,	
							                        mPreviousBar.VolumeAtBid,	
							                        mPreviousBar.VolumeAtOffer,	
							                        mPreviousBar.Trades,	
							                        mPreviousBar.TradesAtBid,	
							                        mPreviousBar.TradesAtOffer,	
							                        mPreviousBar.TradeDate,	
							                        mPreviousBar.Tag,
													mPreviousBar.IsLive);
						
						if(queueing == Queueing.Queued)
						{
							mSeries.QueueDataPoint(final);
						}
						else
						{
							mSeries.AddDataPoint(final);
						}
					}
					
					// The new open bar takes the input's values unchanged, with Time set to the
					// rounded time from above.
					mPreviousBar = new LiveBarDataPoint(time, closetime, open, high, low, close, volume, volumeatbid, volumeatoffer, tradecount, tradesatbid, tradesatoffer, tradedate, tag, islive);
					
					if(queueing == Queueing.Queued)
					{
						mSeries.QueueDataPoint(mPreviousBar);
					}
					else
					{
						mSeries.AddDataPoint(mPreviousBar);
					}
				}
			}
		}
		
		public void AddSettlement(Settlement settl, Queueing queueing)
		{	
			// The settlement is stored first, so the close-with-settlement lookups in AddTrade and
			// AddBar can find it later.
			mSeries.AddSettlement(settl);
			
			// Without CloseWithSettlement, settlements never change bars.
			if(mSeries.Args.CloseWithSettlement)
			{	
				if(mPreviousBar == null)
				{
					// Resumes the open bar as in AddTrade, so a settlement arriving before any new
					// input can still set the last bar's close.
					IBarDataPoint lastPoint = mSeries.GetLastBar();
					if (lastPoint != null)
					{
						// Copies the referenced data point into grid data to allow editing during a trade.
						if(lastPoint is LiveBarDataPoint)
						{
							mPreviousBar = lastPoint as LiveBarDataPoint;
						}
						else
						{
							mPreviousBar = new LiveBarDataPoint(
								                    lastPoint.Time,	
								                    lastPoint.CloseTime,	
								                    lastPoint.Open,	
								                    lastPoint.High,	
								                    lastPoint.Low,	
								                    lastPoint.Close,	
								                    lastPoint.Volume,	
								                    lastPoint.VolumeAtBid,	
								                    lastPoint.VolumeAtOffer,	
								                    lastPoint.Trades,	
								                    lastPoint.TradesAtBid,	
								                    lastPoint.TradesAtOffer,	
								                    lastPoint.TradeDate,	
								                    lastPoint.Tag,
													lastPoint.IsLive);
							
							if(queueing == Queueing.Queued)
							{
								mSeries.QueueDataPoint(mPreviousBar);
							}
							else
							{
								mSeries.AddDataPoint(mPreviousBar);
							}
						}
					}				
				}
				
				// Use settlement at or after trading date
				if(mPreviousBar != null && settl.TradeDate >= mPreviousBar.TradeDate)
				{
					// A settlement for a trade date earlier than the open bar's is stored but does
					// not change the bar; a matching one sets Close and widens High or Low.
					mPreviousBar.Close = settl.Value;
					mPreviousBar.Low = Math.Min(mPreviousBar.Low, mPreviousBar.Close);
					mPreviousBar.High = Math.Max(mPreviousBar.High, mPreviousBar.Close);
					
					if (queueing == Queueing.None)
					{
						mSeries.DataPointUpdated(mPreviousBar);
					}
				}
			}
		}

		/// <summary>
		/// Open interest and mode changes are passed to the series and touch no bar.
		/// </summary>
		public void AddOpenInterest(OpenInterest oi, Queueing queueing)
		{	
			mSeries.AddOpenInterest(oi);
		}
		
		public void AddModeChange(MarketModeChange mode, Queueing queueing)
		{
			mSeries.AddModeChange(mode);
		}
	}
}
