/*
 * Gathers one market's trades, TPOs and mode changes, grouped by trade date. The Add methods only
 * queue an item and raise a flag. FlushUpdates later drains the queue and files each item under
 * its trade day, creating the day if needed. TPOs and mode changes take effect at once. Trades for
 * a day wait until the loaded date range starts on or before that day, and then they are folded
 * into its profile. TradeDatesLoaded, set by the caller as history arrives, decides when that
 * happens. Each flush drops days that hold nothing.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;

using DALLEDEX;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.MarketProfile;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.MarketProfile.ChartData
{
	/// <summary>
	/// TPO market request, the TPO data host for a single market
	/// </summary>
	internal sealed class HostData
	{
		public readonly IMarket 
			mMarket   ;
		
		/// <summary>
		/// While this range is empty, no queued trade reaches any profile.
		/// </summary>
		public DateRange mTradeDatesLoaded = DateRange.Empty;
	
		/// <summary>
		/// Trade days ordered by date; FindItem looks a day up by its trade date.
		/// </summary>
		private TreeSet<TradeDayData> mTradeDays = 
			new TreeSet<TradeDayData>(new DataPointComparer());

		private DALLEDEX.T4Chart.ChartData.Collections.LockFreeQueue mDataQueue = 
			new DALLEDEX.T4Chart.ChartData.Collections.LockFreeQueue();

		/// <summary>
		/// Volatile so a reader polling NeedsFlush sees the flag set by an Add call without taking
		/// a lock.
		/// </summary>
		private volatile bool mNeedsFlush = false;


		public HostData(IMarket market, int priceIncrements)
		{
			mMarket = market;
			
			PriceIncrements = priceIncrements;
			// Price span of one profile row, for example a 0.25 minimum increment times 4
			// increments gives 1.00.
			PriceInterval = market.MinPriceIncrement * (decimal)PriceIncrements;
		}

		/// <summary>
		/// Everything held for one trade date; its IDataPoint time is the trade date, which is how
		/// the set orders and finds days.
		/// </summary>
		private class TradeDayData : IDataPoint
		{
			public readonly DateTime TradeDate;
			
			public ProfileData TPOData;

			/// <summary>
			/// Trades that arrived before the day was covered by the loaded range; they are applied
			/// in arrival order once it is.
			/// </summary>
			public Queue<TickDataPoint> PendingTrades = new Queue<TickDataPoint>();

			public TreeSet<MarketModeChange> ModeChanges = 
				new TreeSet<MarketModeChange>(new DataPointComparer());

			public TradeDayData(DateTime tradedate, IMarket market, int symbolPriceIntervals)
			{
				TradeDate = tradedate;
				// Each day starts with an empty profile using interval 1 and a session with an
				// empty time range.
				TPOData = new ProfileData(new TPOInterval(1), 
					new ProfileSession(tradedate, SessionTimeRange.Empty), market, symbolPriceIntervals);
			}
			public DateTime Time
			{
				get { return TradeDate; }
			}
		}

		public IMarket Market
		{
			get { return this.mMarket; }
		}

		public int PriceIncrements { get; }
		public Price PriceInterval { get; }

		public DateRange TradeDatesLoaded
		{
			get { return mTradeDatesLoaded; }
			set { mTradeDatesLoaded = value; }
		}

		/// <summary>
		/// Null when nothing has been flushed for that date or the day has been pruned.
		/// </summary>
		public ProfileData GetProfileData(DateTime tradedate)
		{
			TradeDayData item = mTradeDays.FindItem(tradedate);
			if (item != null)
				return item.TPOData;
			return null;
		}

		/// <summary>
		/// Only traces the day's mode changes; it returns nothing and changes no state.
		/// </summary>
		public void GetSessions(DateTime tradedate)
		{
			TradeDayData item = mTradeDays.FindItem(tradedate);
			if (item != null)
			{
				Tracing.InfoTrace("HostData.GetSessions(), TradeDate: {0:MM/dd/yyyy}", item.TradeDate);
				foreach (MarketModeChange mch in item.ModeChanges)
				{
					Tracing.InfoTrace("   > {0:MM/dd/yyyy HH:mm:ss} - {1}", mch.Time, mch.Mode);
				}
			}
		}

		public void DumpToTrace()
		{
			Tracing.InfoTrace("HostData.DumpToTrace():");
			Tracing.InfoTrace("-----------------------------");
			Tracing.InfoTrace("   # Trade Days: {0}", mTradeDays.Count);

			foreach (TradeDayData day in mTradeDays)
			{
				Tracing.InfoTrace("   * Trade Date: {0:MM/dd/yyyy} - {1} TPO's", day.TradeDate, day.TPOData.Count);
			}
		}

		/// <summary>
		/// Nothing reaches the trade days until the next FlushUpdates, and the same holds for
		/// AddTPO and AddModeChange.
		/// </summary>
		public void AddTradeTick(TickDataPoint tick)
		{
			mDataQueue.Enqueue(tick);
			
			mNeedsFlush = true;
		}

		public void AddTPO(TPO tpo)
		{
			mDataQueue.Enqueue(tpo);
			
			mNeedsFlush = true;
		}

		public void AddModeChange(MarketModeChange mode)
		{
			mDataQueue.Enqueue(mode);
			
			mNeedsFlush = true;
		}

		/// <summary>
		/// Returns true if there is pending data to flush.
		/// </summary>
		public bool NeedsFlush
		{
			get { return mNeedsFlush; }
		}

		/// <summary>
		/// Flush pending updates into the tpo dataset. Returns true if there are changes.
		/// </summary>
		public bool FlushUpdates(ref DateRange newtradedates)
		{
			Stopwatch flushtimer = new Stopwatch();
			flushtimer.Start();
			
			// Takes every queued item in one call, so items added after this point wait for the
			// next flush.
			ICollection pending = mDataQueue.DequeueAll();
			DateRange tradedates = DateRange.Empty;

			bool gui_update_required = false;
			TradeDayData itemfound = null;

			if (pending != null && pending.Count > 0)
			{				
				foreach (object pendingObj in pending)
				{
					if (pendingObj is TickDataPoint)
					{
						TickDataPoint tick = (TickDataPoint)pendingObj;

						TradeDayData day = itemfound;
						// Reuses the held day only when its date matches; otherwise it looks the
						// date up in the set.
						if (day == null || day.TradeDate != tick.TradeDate)
							day = mTradeDays.FindItem(tick.TradeDate);

						if (day == null)
						{
							// The first item for an unseen date creates its day, so each date has
							// one entry.
							day = new TradeDayData(tick.TradeDate, mMarket, PriceIncrements);
							mTradeDays.Add(day);
						}

						// Trades are only parked here; the loop below decides whether they can be
						// applied now.
						day.PendingTrades.Enqueue(tick);
						
						tradedates = tradedates.Expanded(tick.TradeDate);
					}
					else if (pendingObj is TPO)
					{
						TPO tpo = (TPO)pendingObj;

						TradeDayData day = itemfound;
						if (day == null || day.TradeDate != tpo.TradeDate)
							day = mTradeDays.FindItem(tpo.TradeDate);

						if (day == null)
						{
							day = new TradeDayData(tpo.TradeDate, mMarket, PriceIncrements);
							mTradeDays.Add(day);
						}

						// TPOs are added to the profile at once, with no check against the loaded
						// range.
						day.TPOData.AddTPO(tpo);

						tradedates = tradedates.Expanded(tpo.TradeDate);
					}
					else if (pendingObj is MarketModeChange)
					{
						MarketModeChange mode = (MarketModeChange)pendingObj;
						
						TradeDayData day = itemfound;
						if (day == null || day.TradeDate != mode.TradeDate)
							day = mTradeDays.FindItem(mode.TradeDate);

						if (day == null)
						{
							day = new TradeDayData(mode.TradeDate, mMarket, PriceIncrements);
							mTradeDays.Add(day);
						}

						// A failed add is traced and that mode skipped, so one bad item does not
						// abort the rest of the flush.
						try { day.ModeChanges.Add(mode); }
						catch (Exception e)
						{
							Tracing.InfoTrace("HostData.FlushUpdates(), Error adding market mode: {0} - {1}", mode, e);
						}

						tradedates = tradedates.Expanded(mode.TradeDate);
					}
					else
					{
						// Items of any other type are traced and dropped.
						Tracing.ErrorTrace("HostData.FlushUpdates(), Update item type not recognized: {0}",
							pendingObj.GetType().Name);
					}
				}
			}

			ArrayList expired = new ArrayList();

			foreach (TradeDayData day in this.mTradeDays)
			{
				if (day.PendingTrades.Count > 0)
				{
					// Example: if the loaded range starts on day 10, trades for day 12 are applied
					// now, while trades for day 8 stay parked until the range is extended back to
					// day 8.
					if (!this.mTradeDatesLoaded.IsEmpty && 
						this.mTradeDatesLoaded.StartDate <= day.TradeDate)
					{					
						while (day.PendingTrades.Count > 0)
							day.TPOData.AddTrade(day.PendingTrades.Dequeue());
						
						gui_update_required = true;
						
						// Widens the loaded range so that it includes every day whose trades were
						// applied.
						mTradeDatesLoaded = mTradeDatesLoaded.Expanded(day.TradeDate);
					}
				}
				else if (day.TPOData.Count == 0 && day.ModeChanges.Count == 0)
				{
					// Days with no pending trades, an empty profile and no mode changes are dropped
					// below; removing inside this loop would change the set being enumerated.
					expired.Add(day);
				}
			}

			// Remove trading days that hold no data.
			foreach (TradeDayData day in expired)
			{
				mTradeDays.Remove(day);
			}

			flushtimer.Stop();
			
			Tracing.DataTrace("HostData.FlushUpdates(), {0} items flushed in {1:N0}ms.",
				(pending != null ? pending.Count : 0), flushtimer.ElapsedMilliseconds);

			// Reports every trade date touched by this batch, including days whose trades are
			// still parked.
			newtradedates = tradedates;
			mNeedsFlush = false;
			
			// True only when parked trades were folded into a profile; TPOs or mode changes alone
			// do not make it true.
			return gui_update_required;
		}
	}
}
