using System;
using System.Diagnostics;
using System.Threading;

using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.MarketProfile;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.MarketProfile.ChartData
{
	/// <summary>
	/// TPO market request, the TPO data host for a single market
	/// </summary>
	internal sealed class HostMarketHandler : IDisposable
	{
		public event EventHandler MarketDataLoaded;

		/// <summary>
		/// Declared but not read by the loader.
		/// </summary>
		private const int STALL_DAYS = 5;
		/// <summary>
		/// Offset in days from the current trade date where loading begins; 0 starts at today.
		/// </summary>
		private const int INITAL_LOAD_DAYS = 0;

		private HostData mHostData;

		private Thread mLoadThread;
		
		private ChartDataRequestApplication
			mRequestingApplication;
		
		private IMarket 
			mMarket = null;

		/// <summary>
		/// The loader fetches from mLastRequestedTradeDate up to the day before
		/// mLastTradeDateLoaded; loading is pending while the first is earlier than the second.
		/// </summary>
		private DateTime 
			mLastRequestedTradeDate = DateTime.MaxValue,
			mLastTradeDateLoaded = DateTime.MaxValue;

		/// <summary>
		/// Non-empty while a chart data request is outstanding; the loader waits until the callback
		/// clears it.
		/// </summary>
		private string 
			mPendingRequestId = String.Empty;

		private bool
			mIsStalled = false;

		private object mLock = new object();
		private volatile bool mShutdown = false;


		public HostMarketHandler(HostData data, IMarket market, ChartDataRequestApplication requestingapp)
		{
			mHostData = data;
			mMarket = market;
			mRequestingApplication = requestingapp;
			
			// Invalid the last trade date loaded.
			mLastTradeDateLoaded = mMarket.GetCurrentTradeDate().AddDays(1);

			// Set the last requested date to the current trade date. 
			mLastRequestedTradeDate = mMarket.GetCurrentTradeDate().AddDays(INITAL_LOAD_DAYS);
			
			// Make sure the last requested date is actually a valid trade date.
			while (mMarket.GetTradeDate(mLastRequestedTradeDate) != mLastRequestedTradeDate)
				mLastRequestedTradeDate = mLastRequestedTradeDate.AddDays(-1);

			// Subscribe to market events.
			SubscribeToMarket();
			
			// Background thread so it never keeps the process alive.
			mLoadThread = new Thread(BeginLoadData);
			mLoadThread.IsBackground = true;
			mLoadThread.Start();
		}

		public void Dispose()
		{
			if (mShutdown || mLoadThread == null)
				return;

			// Sets the shutdown flag under the lock and pulses so a waiting loader wakes and
			// leaves its loop.
			lock (mLock)
			{
				mShutdown = true;

				Monitor.PulseAll(mLock);
			}
			UnsubscribeMarket();
			mLoadThread = null;
		}


		public IMarket Market
		{
			get { return mMarket; }
		}
		public ChartDataType DataType
		{
			get { return ChartDataType.Profile; }
		}

		public HostData HostData
		{
			get
			{
				return mHostData;
			}
		}

		public bool DataPending
		{
			get 
			{
				lock (mLock)
				{
					// Nothing is pending once the loader has stalled after a failed request, even
					// if earlier dates remain.
					if (mLastRequestedTradeDate.CompareTo(mLastTradeDateLoaded) < 0 && !mIsStalled)
						return true;
				}
				return false;
			}
		}


		/// <summary>
		/// Returns true if the data loader has stalled.
		/// </summary>
		public bool IsLoadStalled
		{
			get { lock (mLock) return mIsStalled; }
		}


		public bool NeedsFlush
		{
			get { return mHostData.NeedsFlush; }
		}


		/// <summary>
		/// Request load TPO data.
		/// </summary>
		public void QueueDataRequest(DateTime requestloadtime)
		{
			lock (mLock)
			{
				// Check to see if the request time is earlier than the current last requested time.
				if (requestloadtime.CompareTo(mLastRequestedTradeDate) < 0)
					mLastRequestedTradeDate = requestloadtime;

				// Wake up the loading thread if there is a data request pending.
				if (DataPending)
					Monitor.PulseAll(mLock);
			}
		}

		public void LoadNextTradeDate()
		{
			lock (mLock)
			{
				if (!DataPending)
				{
					// Expand the last requested dates.
					mLastRequestedTradeDate = mLastRequestedTradeDate.AddDays(-1);
					
					// Make sure the last requested trade date is actually a valid trade date.
					while (mMarket.GetTradeDate(mLastRequestedTradeDate) != mLastRequestedTradeDate)
						mLastRequestedTradeDate = mLastRequestedTradeDate.AddDays(-1);

					// If there is data that needs to be loaded, wake up the loading thread.
					Monitor.PulseAll(mLock);
				}
			}
		}


		/// <summary>
		/// Flush pending updates into the tpo dataset.
		/// </summary>
		public bool FlushDataUpdates()
		{
			DateRange tradedatechanges = DateRange.Empty;
			mHostData.FlushUpdates(ref tradedatechanges);
			// True when the flush touched any trade date, not only when trades were merged into
			// profiles.
			return !tradedatechanges.IsEmpty;
		}



		public void DumpToTrace()
		{
		}

		private void BeginLoadData()
		{
			lock (mLock)
			{	// Wait until we have valid data.
				// Guards against starting before the constructor has set a valid market and load
				// boundary.
				while (mMarket == null || mLastTradeDateLoaded == DateTime.MaxValue)
					Monitor.Wait(mLock);

				// Begin the data load loop...
				while (!mShutdown)
				{
					// Wait until the pending request is complete.
					if (mPendingRequestId != String.Empty)
						Monitor.Wait(mLock);
					
					else if (DataPending)
					{
						DateTime realrequeststart = mLastRequestedTradeDate;
						// The day before the oldest day already loaded, so loaded days are not
						// requested again.
						DateTime realrequestend = mLastTradeDateLoaded.AddDays(-1);
						int loopbreak = 0;

						while (mMarket.GetTradeDate(realrequeststart) != realrequeststart)
						{
							realrequeststart = realrequeststart.AddDays(-1);
							
							// Safety stop for a market whose GetTradeDate never matches; breaks
							// into the debugger after 1000 steps across both loops.
							if (++loopbreak > 1000)
								Debugger.Break();
						}
						while (mMarket.GetTradeDate(realrequestend) != realrequestend)
						{
							realrequestend = realrequestend.AddDays(-1);
							
							if (++loopbreak > 1000)
								Debugger.Break();
						}

						Tracing.InfoTrace("HostMarketHandler.BeginLoadData(), TPO Market Data Request, {0:MM/dd/yy} - {1:MM/dd/yy}",
							realrequeststart, realrequestend);

						// The lock is held during this call; a callback on another thread blocks
						// on mLock until the loader waits.
						mPendingRequestId = mMarket.BeginRequestChartData(realrequeststart,
							realrequestend, ChartDataType.Profile, mRequestingApplication,
							new ChartDataEventHandler(this.mMarket_ChartData));					
					}
					else
					{
						Monitor.Wait(mLock);
					}
				}
			}
		}


		private void SubscribeToMarket()
		{
			if (mMarket != null)
			{
				mMarket.MarketModeChange += new MarketModeChangeEventHandler(mMarket_MarketModeChange);
				mMarket.MarketTrade += new MarketTradeEventHandler(mMarket_MarketTrade);

				mMarket.SubscribeToMarketData();
			}
		}

		private void UnsubscribeMarket()
		{
			if (mMarket != null)
			{
				mMarket.MarketModeChange -= new MarketModeChangeEventHandler(mMarket_MarketModeChange);
				mMarket.MarketTrade -= new MarketTradeEventHandler(mMarket_MarketTrade);

				mMarket.UnsubscribeMarketData();
			}
		}

		private void mMarket_MarketModeChange(object sender, MarketModeChangeEventArgs e)
		{
			if (e.Mode != null)
				mHostData.AddModeChange(e.Mode);
		}

		private void mMarket_MarketTrade(object sender, MarketTradeEventArgs e)
		{
			if (e.TickDataPoint != null)
				mHostData.AddTradeTick(e.TickDataPoint);
		}


		private void mMarket_ChartData(object sender, ChartDataEventArgs e)
		{
			IMarket market = mMarket;
			if (market == null || mShutdown)
                return;

			Tracing.InfoTrace("HostMarketHandler.mMarket_ChartData(), Status: {0}, Trade Dates Processed: {1}, Process Time: {2:N0}ms, Processed Dates: {3}",
				e.ChartDataRequestStatus, e.TradeDatesProcessed, e.TotalProcessTime, e.DatesProcessed);
			
			if (e.ChartDataRequestStatus == DataRequestStatus.Failed)
			{
				Tracing.ErrorTrace("HostMarketHandler.mMarket_ChartData(), Chart data request failed. Stalling data loader.");
				// Set outside the lock; DataPending then reports false, so the loader stops
				// requesting.
				mIsStalled = true;
			}
			else
			{
				if (e.TradeDatesProcessed == 0)
				{
					// No TPO data for the request range.
					mLastTradeDateLoaded = e.DatesProcessed.StartDate;
				}
				else
				{
					// Insert the historic TPO, trade and mode data into the host data.
					if (e.TPOs != null)
					{
						foreach (TPO tpo in e.TPOs)
							mHostData.AddTPO(tpo);
					}

					if (e.Trades != null)
					{
						foreach (TickDataPoint tick in e.Trades)
							mHostData.AddTradeTick(tick);
					}

					if (e.Modes != null)
					{
						foreach (MarketModeChange mode in e.Modes)
							mHostData.AddModeChange(mode);
					}

					mLastTradeDateLoaded = e.DatesProcessed.StartDate;

					// Widening this range lets FlushUpdates release pending live trades for the
					// newly covered days.
					mHostData.TradeDatesLoaded = mHostData.TradeDatesLoaded.Expanded(e.DatesProcessed);
				}
			}

			lock (mLock)
			{
				// Clearing the request id and pulsing let the loader issue its next request.
				mPendingRequestId = String.Empty;

				// Fire the event handler.
				if (MarketDataLoaded != null)
					MarketDataLoaded(this, EventArgs.Empty);
				
				// Wake up the loader...
				Monitor.PulseAll(mLock);
			}
		}
	}
}
