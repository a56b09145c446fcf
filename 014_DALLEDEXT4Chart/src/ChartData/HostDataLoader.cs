namespace DALLEDEX.T4Chart.ChartData
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Threading;
	using DALLEDEX.T4Grid.Types;

    using DALLEDEX.T4Chart.MarketData;
    using DALLEDEX.T4Chart.ChartData.Aggregators;
    using DALLEDEX.T4Chart.ChartData.Collections;
	using DALLEDEX.T4Chart.ChartData.Collections.ServerData;

	internal sealed class HostDataLoader : IDisposable
	{
		/// <summary>
		/// Compared with the gap between the loaded date and the earliest bar; at 20 or more days
		/// loading stops.
		/// </summary>
		private const int STALL_DAYS = 20;

		private readonly string					mID;

		private ChartDataType                   mDataType;
		private IMarket							mMarket = null;

		private DateTime						mLastRequestedTradeDate = DateTime.MaxValue;
		private DateTime						mLastTradeDateLoaded = DateTime.MaxValue;
		private DateTime						mLastTradeDateFlushed = DateTime.MaxValue;
		private string							mPendingRequestId = string.Empty;

		private bool							mIsStalled = false;
		private bool							mNoPermission = false;

		private Thread							mLoadThread;
		private object							mLock = new object();
		private PriorityLock					QueueSync = new PriorityLock();

		private volatile bool					mShutdown = false;

		private List<BarDataSeries>				mGeneratedData = new List<BarDataSeries>();
		private ServerData						mServerData;

		private volatile bool					mNeedsFlush = false;

		private Queue							mTradeQueue = new Queue();
		private Queue							mModeQueue = new Queue();
		private Queue							mSettlementQueue = new Queue();
		private Queue							mOpenInterestQueue = new Queue();

		private bool							mMarketReady = false;

		private MarketMode						mLastMarketMode = MarketMode.Unknown;

		private const int						GUIPriority = 0;
		private const int						BufferPriority = 1;

		public HostDataLoader(string loaderid, IMarket market, ChartDataType datatype)
		{
			mID = loaderid;
			mMarket = market;
			mDataType = datatype;

			// Loading starts from the day after the current trade date, so the first request
			// covers the current trade date.
			mLastTradeDateLoaded = mMarket.GetCurrentTradeDate().AddDays(1.0);

			InitServerDataSeries();

			mMarket.MarketReady += new EventHandler(mMarket_MarketReady);

			// When the market is already ready the handler runs here at once, since the event
			// would not fire again.
			if (!mMarket.IsReady)
				mMarket.Initialize();
			else
				mMarket_MarketReady(this, EventArgs.Empty);
		}

		public void Dispose()
		{
			if (mMarket != null)
			{
				mMarket.MarketReady -= new EventHandler(mMarket_MarketReady);
				mMarket.MarketTrade -= new MarketTradeEventHandler(mMarket_MarketTrade);
				mMarket.MarketSettlement -= new MarketSettlementEventHandler(mMarket_MarketSettlement);
				mMarket.MarketOpenInterest -= new EventHandler<MarketOpenInterestEventArgs>(mMarket_MarketOpenInterest);
				mMarket.MarketModeChange -= new MarketModeChangeEventHandler(mMarket_MarketModeChange);

				mMarket = null;
			}

			// The second dispose stops after detaching events; series are only disposed once.
			if (mShutdown)
				return;

			// Set under the lock so code holding mLock sees a consistent shutdown state.
			lock (mLock) mShutdown = true;

			foreach (BarDataSeries barSeries in mGeneratedData)
				barSeries.Dispose();
			mGeneratedData.Clear();

			mLoadThread = null;
		}

		public event EventHandler DataSeriesUpdated;

		public string ID
		{
			get { return mID; }
		}

		public IMarket Market
		{
			get { return mMarket; }
		}

		public ChartDataType DataType
		{
			get { return mDataType; }
		}

		public bool DataPending
		{
			get
			{
				lock (mLock)
				{
					// A non-empty set where every series is full counts as reserved; one series
					// below capacity makes it false, and an empty set is never reserved. More
					// history is loaded only when not reserved.
					bool isReserved = mGeneratedData.Count > 0;
					foreach (var bds in mGeneratedData)
					{
						if (bds.Count < bds.MaxCapacity)
							isReserved = false;
					}

					// MaxValue in both dates means nothing requested yet, so nothing is pending.
					if (mLastRequestedTradeDate < mLastTradeDateLoaded && !mIsStalled && !isReserved)
					{
						return true;
					}
					return false;
				}
			}
		}

		public bool IsLoadStalled
		{
			get
			{
				lock (mLock) return mIsStalled;
			}
		}

		public bool IsNotPermissioned
		{
			get { return mNoPermission; }
		}

		public bool HasSubscriptions()
		{
			bool hasSubscriptions = false;

			lock (mLock)
			{
				for (int index = mGeneratedData.Count - 1; index >= 0; index--)
				{
					BarDataSeries barSeries = mGeneratedData[index];

					//
					// Dispose of any data series for which there are no subscriptions
					if (barSeries.GetSubscriptionState() == DataProvider.DataSeriesSubscriptionType.Unsubscribed)
					{
						// Series without subscriptions are disposed here, as a side effect of this
						// check.
						Tracing.DataTrace("HostDataLoader.HasSubscriptions(), [{0}], Removing unsubscribed data series: [{1}]", mID, barSeries);

						mGeneratedData.RemoveAt(index);
						barSeries.Dispose();
					}

					else
					{
						hasSubscriptions = true;
					}
				}
			}

			return hasSubscriptions;
		}

		/// <remarks>
		/// The returned value indicates the request was made and the load has to be posted. 
		/// If false is returned, the request was not made because either it is already
		/// in the datapool, was already requested, or is in the future.
		/// </remarks>
		public bool QueueDataRequest(DateTime requestloadtime)
		{
			Tracing.DataTrace("HostDataLoader.QueueDataRequest(), [{0}], Market: {1}, DataType: {2}, Stalled: {3}, LastDateLoaded: {4:MM/dd/yy}, LastRequested: {5:MM/dd/yy}, Requested: {6:MM/dd/yy HH:mm:ss}(which is trade date: {6:MM/dd/yy})",
				mID, mMarket.Description, mDataType, mIsStalled, mLastTradeDateLoaded, mLastRequestedTradeDate, requestloadtime, mMarket.GetTradeDate(requestloadtime));

			requestloadtime = mMarket.GetTradeDate(requestloadtime);
			bool result = false;

			lock (mLock)
			{
				// Requests only ever move the requested date earlier; a later or equal date
				// returns false and leaves state unchanged.
				if (requestloadtime < mLastRequestedTradeDate)
				{
					mLastRequestedTradeDate = requestloadtime;
					result = true;
				}

				if (DataPending)
				{
					BeginLoadData();
				}
			}
			return result;
		}

		public void LoadNextTradeDate(DateTime tradedate)
		{
			lock (mLock)
			{
				if (!DataPending && !mIsStalled)
				{
					// Kept only for the trace below.
					DateTime originalDate = mLastRequestedTradeDate;

					//
					// If the date passed in is older than our last requested date, use it
					// otherwise, step back from the last requested date
					if (tradedate != DateTime.MinValue && tradedate < mLastRequestedTradeDate)
					{
						mLastRequestedTradeDate = tradedate;
					}
					else
					{
						//
						// Daily data 45 days at a time, everything else 1 day at a time.
						if (mDataType == ChartDataType.Daily)
						{
							if (mLastRequestedTradeDate > mMarket.GetCurrentTradeDate() || mLastRequestedTradeDate == DateTime.MaxValue)
								mLastRequestedTradeDate = mMarket.GetCurrentTradeDate().AddDays(-45.0);
							else
								mLastRequestedTradeDate = mLastRequestedTradeDate.AddDays(-45.0);
						}
						else
						{
							if (mLastRequestedTradeDate > mMarket.GetCurrentTradeDate() || mLastRequestedTradeDate == DateTime.MaxValue)
								mLastRequestedTradeDate = mMarket.GetCurrentTradeDate();
							else
								mLastRequestedTradeDate = mLastRequestedTradeDate.AddDays(-1.0);
						}
					}

					Tracing.DataTrace("HostDataLoader.LoadNextTradeDate(), [{0}], LastRequestedDate changed from: {1:MM/dd/yy} to {2:MM/dd/yy}, LastTradeDateLoaded: {3:MM/dd/yy}",
						mID, originalDate, mLastRequestedTradeDate, mLastTradeDateLoaded);

					BeginLoadData();
				}
			}
		}

		public bool CanProvide(BarInterval barintvl)
		{
			switch (barintvl.Interval)
			{
				case ChartInterval.Tick:
				case ChartInterval.TickRange:
				case ChartInterval.Volume:
				case ChartInterval.Renko:
				case ChartInterval.PointAndFigure:
				{
					//
					// Intraday don't require accumulating data (yet)
					if (mDataType != ChartDataType.Intraday) return false; break;
				}

				case ChartInterval.Second:
				{
					//
					// Daily data aren't good enough for second bars
                    if (mDataType != ChartDataType.Intraday1 && mDataType != ChartDataType.Intraday)
						return false;
					break;
				}

				case ChartInterval.Minute:
				{
					//
					// Daily data is too condensed for minute charts
                    if (mDataType != ChartDataType.Intraday15 && mDataType != ChartDataType.Intraday1 && mDataType != ChartDataType.Intraday)
						return false;
					break;
				}

				case ChartInterval.Hour:
				{
					//
					// Daily data is too condensed for hour charts
					if (mDataType != ChartDataType.IntradayHourly && mDataType != ChartDataType.Intraday15 && mDataType != ChartDataType.Intraday1 && mDataType != ChartDataType.Intraday)
						return false;
					break;
				}

				case ChartInterval.Day:
				{
					// 
					// Intraday and Daily data can be provided for day charts
					if (mDataType != ChartDataType.Daily && mDataType != ChartDataType.IntradayHourly && mDataType != ChartDataType.Intraday15 && mDataType != ChartDataType.Intraday1 && mDataType != ChartDataType.Intraday)
						return false;
					break;
				}

				case ChartInterval.Week:
				case ChartInterval.Month:
				case ChartInterval.Year:
				{
					// 
					// Intraday and Daily data can be provided for week, month and year charts
					if (mDataType != ChartDataType.Daily && mDataType != ChartDataType.IntradayHourly && mDataType != ChartDataType.Intraday15 && mDataType != ChartDataType.Intraday1 && mDataType != ChartDataType.Intraday)
						return false;
					break;
				}

				default:
					return false;
			}

			return true;
		}

		public BarDataSeries GetBarDataSeries(DataLoadArgs args)
		{
			try
			{
			lock (mLock)
			{
				Stopwatch sw = new Stopwatch();
				sw.Start();

				//
				// Before we go any further, look to see if we already have one generated, and return it if so.
				foreach (BarDataSeries barSeries in mGeneratedData)
					if (barSeries.Args.Equals(args))
						return barSeries;

				Tracing.DataTrace("HostDataLoader.GetBarDataSeries(), [{0}], Args: {1}, Generating series to return.", 
					mID, args);

				BarConverter barConverter;
				Queueing queueing = Queueing.Queued;

				barConverter = new BarConverter(mMarket, args, DataSource.Generated);

				foreach (MarketModeChange evt in mServerData.Modes)
					barConverter.BarDataSeries.AddModeChange(evt);

				foreach (Settlement settl in mServerData.Settlements)
					barConverter.BarDataSeries.AddSettlement(settl);

				foreach (OpenInterest oiValue in mServerData.OpenInterestValues)
					barConverter.BarDataSeries.AddOpenInterest(oiValue);
						
				// Mode changes, settlements and open interest were added while queued; historical
				// bars and trades are then fed unqueued.
				queueing = Queueing.None;
						
				int dataPoints = 0;
				foreach (IDataPoint bar in mServerData.Bars)
				{
					if (bar is IBarDataPoint)
					{
						IBarDataPoint barPoint = bar as IBarDataPoint;
						barConverter.AddBar(barPoint.Time, barPoint.CloseTime,
							barPoint.Open, barPoint.High, barPoint.Low, barPoint.Close,
							barPoint.Volume, barPoint.VolumeAtBid, barPoint.VolumeAtOffer,
							barPoint.Trades, barPoint.TradesAtBid, barPoint.TradesAtOffer,
							barPoint.TradeDate, barPoint.Tag, false, queueing);
					}
					else if (bar is TickDataPoint)
					{
						TickDataPoint tick = bar as TickDataPoint;
						barConverter.AddTrade(tick.Time, tick.Price, tick.Volume,
							tick.Side2, tick.TradeDate, tick.Tag, false, queueing);
					}

					dataPoints++;
				}

				//
				// Must finalize to get proper start and end times set
				barConverter.FinalizeSeries();
				BarDataSeries returnSeries = barConverter.BarDataSeries;

				//
				// Preserve the results for further calls
				mGeneratedData.Add(returnSeries);

				sw.Stop();
				long elapsedMsAdj = sw.ElapsedMilliseconds;

				//
				// Check if it's time based, if it takes too long, we
				// will bump up the trace severity from info to warn.
				if (args.IsTimeBased)
				{
					if (elapsedMsAdj > 1000)
					{
						Tracing.WarnTrace("HostDataLoader.GetBarDataSeries(), [{0}], Source data points: {1} processed in {2} ms",
							mID, dataPoints, sw.ElapsedMilliseconds);
					}
					else if (elapsedMsAdj > 500)
					{
						Tracing.InfoTrace("HostDataLoader.GetBarDataSeries(), [{0}], Source data points: {1} processed in {2} ms",
							mID, dataPoints, sw.ElapsedMilliseconds);
					}
					else
					{
						Tracing.DataTrace("HostDataLoader.GetBarDataSeries(), [{0}], Source data points: {1} processed in {2} ms",
							mID, dataPoints, sw.ElapsedMilliseconds);
					}
				}
				else
				{
					if (elapsedMsAdj > 3000)
					{
						Tracing.WarnTrace("HostDataLoader.GetBarDataSeries(), [{0}], Source data points: {1} processed in {2} ms",
							mID, dataPoints, sw.ElapsedMilliseconds);
					}
					else if (elapsedMsAdj > 1500)
					{
						Tracing.InfoTrace("HostDataLoader.GetBarDataSeries(), [{0}], Source data points: {1} processed in {2} ms",
							mID, dataPoints, sw.ElapsedMilliseconds);
					}
					else
					{
						Tracing.DataTrace("HostDataLoader.GetBarDataSeries(), [{0}], Source data points: {1} processed in {2} ms",
							mID, dataPoints, sw.ElapsedMilliseconds);
					}
				}

				return returnSeries;
			}
			}
			catch (Exception exp)
			{
				Tracing.ErrorTrace("HostDataLoader.GetBarDataSeries(), [{0}], Error: {1}", mID, exp);
			}

			// On any error callers get a new empty series, never null; it is not cached.
			return new BarDataSeries(mMarket, args, DataSource.Unknown);
		}

		public bool NeedsFlush
		{
			get { return mNeedsFlush; }
		}

		public FlushResult FlushTrades()
		{	//
			//
			// During the flush, pause any loading
			QueueSync.Lock(GUIPriority); DateTime minTime = DateTime.MaxValue;
			Range<double> tickRange = new Range<double>();

			try
			{
				lock (mLock)
				{
				while (mTradeQueue.Count > 0)
				{
				//
				// extract the ticks for this trade date
				var trade = mTradeQueue.Peek() as TickDataPoint; if (trade.TradeDate < mLastTradeDateFlushed)
				break; mTradeQueue.Dequeue();
				//
				tickRange = tickRange.Expanded(trade.TickPrice);
				//
				// find the earliest time for this update package
				if (!mServerData.Bars.DataPointTimeRange.IsEmpty && mServerData.Bars.DataPointTimeRange.EndTime < minTime)
				minTime = mServerData.Bars.DataPointTimeRange.EndTime;
				//
				// do the data point loading
				mServerData.Bars.AddDataPoint(trade.TradeDate, trade);
				foreach (var bds in mGeneratedData)
				{
					//
					// find the earliest time for this update package
					IBarDataPoint lastBar = bds.GetLastBar();
					if (lastBar != null && lastBar.Time < minTime)
					minTime = lastBar.Time;
					//
					// update this chart
					if (lastBar == null || trade.Time >= lastBar.CloseTime)
					bds.AddLiveTick(trade);
				}
				}

				while (mModeQueue.Count > 0)
				{
				//
				// extract the mode changes for this trade date
				var modeChg = mModeQueue.Peek() as MarketModeChange; if (modeChg.TradeDate < mLastTradeDateFlushed)
				break; mModeQueue.Dequeue();
				//
				// do the data point loading
				mServerData.Modes.AddDataPoint(modeChg.TradeDate, modeChg);
				foreach (var bds in mGeneratedData)
				{
					//
					// update this chart
					bds.AddModeChange(modeChg);
				}
				//
				// find the earliest time for this update package
				if (modeChg.Time < minTime) minTime = modeChg.Time;
				}
				//
				while (mSettlementQueue.Count > 0)
				{
				//
				// extract the settlements for this trade date
				var settl = mSettlementQueue.Peek() as Settlement; if (settl.TradeDate < mLastTradeDateFlushed)
				break; mSettlementQueue.Dequeue();
				//
				// do the data point loading
				mServerData.Settlements.AddDataPoint(settl.TradeDate, settl);
				foreach (var bds in mGeneratedData)
				{
					//
					// update this chart
					bds.AddSettlement(settl);
				}
				//
				// find the earliest time for this update package
				if (settl.Time < minTime) minTime = settl.Time;
				}
				//
				while (mOpenInterestQueue.Count > 0)
				{
				//
				// extract the open interest values for this trade date
				var oiVal = mOpenInterestQueue.Peek() as OpenInterest;
				if (oiVal.TradeDate < mLastTradeDateFlushed)
				break; mOpenInterestQueue.Dequeue();
				//
				// do the data point loading
				mServerData.OpenInterestValues.AddDataPoint(oiVal.TradeDate, oiVal);
				foreach (var bds in mGeneratedData)
				{
					//
					// update this chart
					bds.AddOpenInterest(oiVal);
				}
				//
				// find the earliest time for this update package
				if (oiVal.Time < minTime) minTime = oiVal.Time;
				}
				}	// lock (mLock)
			}
			catch (Exception exp)
			{
				Tracing.ErrorTrace("HostDataLoader.FlushTrades(), [{0}], Error flushing trades: {1}", mID, exp);
			}
			finally { QueueSync.Unlock(); }

			//
			// Reset the flag
			mNeedsFlush = false;

			return new FlushResult(minTime, tickRange);
		}

		public bool FlushDataUpdates()
		{
			lock (mLock)
			{
				bool didFlush = false;

				foreach (BarDataSeries barSeries in mGeneratedData)
				{
					didFlush |= barSeries.FlushUpdates();
				}

				//
				// If the queued tick has become prematurely big, then flush
				// all charts, because there are probably trades in the past
				if (mLastTradeDateFlushed > mLastTradeDateLoaded)
				{
					// Loaded data now reaches back further than flushed data, so queued items from
					// those dates become flushable.
					mLastTradeDateFlushed = mLastTradeDateLoaded;
					foreach (BarDataSeries barSeries in mGeneratedData)
					{
						didFlush = didFlush || !barSeries.Args.IsTimeBased;
					}
				}

				if (didFlush) Tracing.DataTrace("HostDataLoader.FlushDataUpdates(), [{0}]", mID);

				return didFlush;
			}
		}

		private void InitServerDataSeries()
		{
			mServerData = new ServerData(mDataType, mMarket.Description);
		}

		/// <summary>
		/// Begins the load from the server into the DataPool
		/// </summary>
		private void BeginLoadData()
		{
			try
			{
				lock (mLock)
				{
					if (mIsStalled)
					{
						Tracing.DataTrace("HostDataLoader.BeginLoadData(), [{0}], Loader stalled. Exiting.", mID);
						return;
					}

					// A MaxValue loaded date means no start point exists yet; the request range is
					// derived from it.
					if ((mMarket == null) || !mMarket.IsReady || mLastTradeDateLoaded == DateTime.MaxValue)
						return;

					IMarket market = mMarket;
					if (market == null)
					{
						Tracing.DataTrace("HostDataLoader.BeginLoadData(), [{0}], Loader disposed. Exiting.", mID);
						return;
					}

                    if (mPendingRequestId != string.Empty)
                    {
                        Tracing.DataTrace("HostDataLoader.BeginLoadData(), [{0}], Waiting for pending data request to complete.", mID);
                    }
					else if (DataPending)
					{
                        // Intraday is always requested one trade date at a time, the day before
                        // the loaded boundary; other types request the whole range from the
                        // requested date.
                        if (mDataType == ChartDataType.Intraday)
                        {
                            mPendingRequestId = market.BeginRequestChartData(mLastTradeDateLoaded.AddDays(-1.0), mLastTradeDateLoaded.AddDays(-1.0),
                                mDataType, ChartDataRequestApplication.Konstructor, ChartDataComplete);

                            // An empty request id means the host refused; the loader stalls and
                            // listeners are told so they stop waiting.
                            if (string.IsNullOrEmpty(mPendingRequestId))
                            {
                                Tracing.ErrorTrace("HostDataLoader.BeginLoadData(), [{0}], Data load request failed! (Loader will be stalled), Market: {1} ({2}), Trade Dates: {3:MM/dd/yyyy} - {4:MM/dd/yyyy}, DataType: {5}",
                                    mID, market.MarketID, market.GetType().Name, mLastTradeDateLoaded.AddDays(-1.0), mLastTradeDateLoaded.AddDays(-1.0), mDataType);

                                mIsStalled = true;

                                if (DataSeriesUpdated != null) DataSeriesUpdated(this, EventArgs.Empty);
                            }
                        }
                        else
                        {
                            mPendingRequestId = market.BeginRequestChartData(mLastRequestedTradeDate, mLastTradeDateLoaded.AddDays(-1.0),
                                mDataType, ChartDataRequestApplication.Konstructor, ChartDataComplete);

                            if (string.IsNullOrEmpty(mPendingRequestId))
                            {
                                Tracing.ErrorTrace("HostDataLoader.BeginLoadData(), [{0}], Data load request failed! (Loader will be stalled), Market: {1} ({2}), Trade Dates: {3:MM/dd/yyyy} - {4:MM/dd/yyyy}, DataType: {5}",
                                    mID, market.MarketID, market.GetType().Name, mLastRequestedTradeDate, mLastTradeDateLoaded.AddDays(-1.0), mDataType);

                                mIsStalled = true;

                                if (DataSeriesUpdated != null) DataSeriesUpdated(this, EventArgs.Empty);
                            }
                        }

						Tracing.DataTrace("HostDataLoader.BeginLoadData(), [{0}], Requesting {1} bars from {2} for trade dates {3:MM/dd/yyyy} to {4:MM/dd/yyyy}",
							mID, mDataType, market.Description, mLastRequestedTradeDate, mLastTradeDateLoaded.AddDays(-1.0));
					}

					else
					{
						Tracing.DataTrace("HostDataLoader.BeginLoadData(), [{0}], All pending requests complete, LastTradeDateLoaded: {1:MM/dd/yyyy}, LastTradeDateRequested: {2:MM/dd/yyyy}",
							mID, mLastTradeDateLoaded, mLastRequestedTradeDate);
					}
				}
			}
			catch (Exception exp)
			{
				Tracing.DataTrace("HostDataLoader.BeginLoadData(), [{0}], Error: {1}", mID, exp);
			}
		}

		private void ChartDataComplete(object sender, ChartDataEventArgs e)
		{
			if (mMarket == null)
				return;

			Tracing.DataTrace("HostDataLoader.ChartDataComplete(), [{0}], Status: {1}, Trade Dates Processed: {2} ({3}), Process Time: {4:N0}ms",
				mID, e.ChartDataRequestStatus, e.DatesProcessed, e.TradeDatesProcessed, e.TotalProcessTime);

			lock (mLock)
			{
				if (e.ChartDataRequestStatus == DataRequestStatus.Failed)
				{
					if (e.IsNotPermissioned)
					{
						Tracing.ErrorTrace("HostDataLoader.ChartDataComplete(), [{0}], Chart data request failed (NO PERMISSION). Stalling data loader.", mID);
						mMarket.IsPermissioned = false;
						mNoPermission = true;
						mIsStalled = true;

						// On a permission failure everything cached is dropped and the server
						// series recreated empty, so nothing loaded before the failure stays
						// visible.
						mGeneratedData.Clear();
						InitServerDataSeries();
					}
					else
					{
						Tracing.ErrorTrace("HostDataLoader.ChartDataComplete(), [{0}], Chart data request failed. Stalling data loader.", mID);
						mIsStalled = true;

						//
						// Bring back the last trade date flushed, presumably where we failed
						mLastTradeDateFlushed = mMarket.GetCurrentTradeDate() < mLastTradeDateFlushed ? mMarket.GetCurrentTradeDate() : mLastTradeDateFlushed;
					}
				}
				else if (e.DatesProcessed.Count == 0)
				{
					//
					// When data from the load request comes back, just parse it and then post notification
					// that the data is available
					LoadBarData(e);
					// No dates were processed, so the request's start date is taken as loaded;
					// without this the same range would be requested again forever.
					mLastTradeDateLoaded = e.DatesRequested.StartDate;
				}
				else
				{
					//
					// When data from the load request comes back, just parse it and then post notification
					// that the data is available
					LoadBarData(e);
					// Advance the loaded boundary to the earliest processed date; the next request
					// ends the day before it.
					mLastTradeDateLoaded = e.DatesProcessed.StartDate;
				}

				Tracing.DataTrace("HostDataLoader.ChartDataComplete(), [{0}], LastTradeDateLoaded: {1:MM/dd/yyyy}", mID, mLastTradeDateLoaded);

				// Cleared before BeginLoadData so the next chunk can be requested; while it is set
				// BeginLoadData only waits.
				mPendingRequestId = string.Empty;

				if (DataSeriesUpdated != null)
					DataSeriesUpdated(this, EventArgs.Empty);

				// Chains the next request, so loading continues until DataPending turns false or
				// the loader stalls.
				BeginLoadData();
			}
		}

		private void LoadBarData(ChartDataEventArgs e)
		{
			lock (mLock)
			{
				List<BarDataSeries> discardedList = new List<BarDataSeries>();

				//
				// We have to discard all bar data series that are not time based or have an
				// extended configuration, because they have to be generated again from the full data.
				for (int index = mGeneratedData.Count - 1; index >= 0; index--)
				{
					// Only time based series without an extended configuration are kept and
					// refilled below; every other series is disposed here and regenerated on
					// demand from the full server data.
					if ((!mGeneratedData[index].Args.IsTimeBased) || mGeneratedData[index].Args.HasExConfig)
					{
						BarDataSeries discardedSeries = mGeneratedData[index];

						Tracing.DataTrace("HostDataLoader.LoadBarData(), [{0}], Removing non-time-based generated data series with args: {1}",
							mID, discardedSeries.Args);

						discardedList.Add(discardedSeries);
						mGeneratedData.RemoveAt(index);

						discardedSeries.Dispose();
					}
				}

				//
				// Since we have created charts already, we need to gather their converter and load the results
				// because these are subscribed to us for future updates. Other charts will load themselves on demand.
				BarConverter[] barConverters = new BarConverter[mGeneratedData.Count];
				for (int index = 0; index < mGeneratedData.Count; index++)
				{
					var barSeries = mGeneratedData[index];
					barConverters[index] = new BarConverter(mMarket, barSeries.Args, DataSource.Generated);
				}

				Tracing.DataTrace("HostDataLoader.LoadBarData(), [{0}], Begin loading bar data.", mID);

				//
				// Register trade dates older than the market's current trade date
				if (e.Trades != null && e.Trades.Count > 0)
				{
					foreach (TickDataPoint trade in e.Trades)
					{
						if (trade.Tag != null && trade.Tag is IMarket)
						{
							IMarket market = trade.Tag as IMarket;
							//
							// Trades on an old trade date of the tagged market
							if (trade.TradeDate < market.GetCurrentTradeDate())
							{
								// Marks old trade dates of the tagged market as complete in the
								// server data.
								mServerData.Bars.AddTradeDate(trade.TradeDate, true, e.Trades.Count);
							}
						}
					}
				}

				

				if (e.Settlements != null)
				{
					foreach (Settlement settl in e.Settlements)
					{
						//
						// Add the settlement to our series
						mServerData.Settlements.AddDataPoint(settl.TradeDate, settl);

						//
						// Load each of the generated series with this settlement
						for (int barIndex = 0; barIndex < mGeneratedData.Count; barIndex++)
						{
							BarDataSeries barSeries = mGeneratedData[barIndex];
							barSeries.AddSettlement(settl);
						}

						//
						// Load the converters also, they are listeners to the overall series
						// and will push their data to the trade listeners (barSeries) above.
						for (int barIndex = 0; barIndex < barConverters.Length; barIndex++)
						{
							barConverters[barIndex].BarDataSeries.AddSettlement(settl);
						}
					}
				}

				if (e.OpenInterestValues != null)
				{
					foreach (OpenInterest oiV in e.OpenInterestValues)
					{
						//
						// Add the open interest value to our series
						mServerData.OpenInterestValues.AddDataPoint(oiV.TradeDate, oiV);

						//
						// Load each of the generated series with this open interest value
						for (int barIndex = 0; barIndex < mGeneratedData.Count; barIndex++)
						{
							BarDataSeries barSeries = mGeneratedData[barIndex];
							barSeries.AddOpenInterest(oiV);
						}

						//
						// Load the converters also, they are listeners to the overall series
						// and will push their data to the trade listeners (barSeries) above.
						for (int barIndex = 0; barIndex < barConverters.Length; barIndex++)
						{
							barConverters[barIndex].BarDataSeries.AddOpenInterest(oiV);
						}
					}
				}

				if (e.Bars != null)
				{
					foreach (IBarDataPoint bar in e.Bars)
					{
						//
						// Add the bar to the server series
						mServerData.Bars.AddDataPoint(bar.TradeDate, bar);

						//
						// Load the converters also, they are listeners to the overall series
						// and will push their data to the trade listeners (barSeries) above.
						for (int barIndex = 0; barIndex < barConverters.Length; barIndex++)
						{
							barConverters[barIndex].AddBar(bar.Time, bar.CloseTime, bar.Open, bar.High,
								bar.Low, bar.Close, bar.Volume, bar.VolumeAtBid, bar.VolumeAtOffer, bar.Trades,
								bar.TradesAtBid, bar.TradesAtOffer, bar.TradeDate, bar.Tag, false, Queueing.None);
						}
					}
				}

				if (e.Trades != null)
				{
					foreach (TickDataPoint trade in e.Trades)
					{
						//
						// Add the trade to the server series
						mServerData.Bars.AddDataPoint(trade.TradeDate, trade);

						//
						// Load the converters also, they are listeners to the overall series
						// and will push their data to the trade listeners (barSeries) above.
						for (int barIndex = 0; barIndex < barConverters.Length; barIndex++)
						{
							barConverters[barIndex].AddTrade(trade.Time, trade.Price, trade.Volume,
								trade.Side2, trade.TradeDate, trade.Tag, false, Queueing.None);
						}
					}
				}

				if (e.Modes != null)
				{
					foreach (MarketModeChange modeChg in e.Modes)
					{
						//
						// Add the mode change to my list of events from this exchange
						mServerData.Modes.AddDataPoint(modeChg.TradeDate, modeChg);

						//
						// Load each of the generated series with this mode change
						for (int barIndex = 0; barIndex < mGeneratedData.Count; barIndex++)
						{
							BarDataSeries barSeries = mGeneratedData[barIndex];
							//
							// The modeChg function will handle false cases for all series
							barSeries.AddModeChange(modeChg);
						}
					}
				}

				//
				// Clear out the state of each converter, aggregators and such
                for (int index = 0; index < barConverters.Length; index++)
                {
                    // Converters were built one per surviving entry of mGeneratedData, in index
                    // order, so index here addresses the same series that converter was created
                    // for; nothing may add or remove entries between the two loops.
                    BarDataSeries barSeries = mGeneratedData[index];

				//
				// This gets the last bar out!! Flush doesn't actually call into the data series
				// so the bars remain queued until it's done.
				barConverters[index].FinalizeSeries();

                    BarDataSeries convertedBars = barConverters[index].BarDataSeries;

					Tracing.DataTrace("HostDataLoader.LoadBarData(), [{0}], End loading bar data. Converted {1} bars.", mID, barSeries.Args);

					//
					// Copy the result into the generated series
					foreach (IBarDataPoint bar in convertedBars)
					{
						barSeries.QueueDataPoint(bar);
					}
                }

					//
					// No need to loop the BarDataSeries to get to all the bars they're all in the top series also.
					mServerData.Optimize();

					//
					// We want to stall data loading if 20 days go by without getting a bar
					// or if there's no data at all in a market. 20 was chosen because Memorial day
					// 2008 has 5 market closed days in a row, and thanksgiving has 4, whereas most
					// other chunks fall below that number.
					TimeRange barRange = mServerData.Bars.DataPointTimeRange;
					// Example: data loaded back to the 1st and the earliest bar starting on the
					// 25th gives a 24 day span, which meets STALL_DAYS and stalls. With no bars at
					// all the span is measured from the current trade date instead.
					TimeSpan loadSpan = (barRange.IsEmpty) ? mMarket.GetCurrentTradeDate().Subtract(mLastTradeDateLoaded) :
						barRange.StartTime.Subtract(mLastTradeDateLoaded);

					if (loadSpan.TotalDays >= STALL_DAYS)
					{
						mIsStalled = true;

						//
						// Bring back the last trade date flushed, the data simply doesn't exist in this market prior to this day
						mLastTradeDateFlushed = mMarket.GetCurrentTradeDate() < mLastTradeDateFlushed ? mMarket.GetCurrentTradeDate() : mLastTradeDateFlushed;

						Tracing.DataTrace("HostDataLoader.LoadBarData(), [{0}], {1} days loaded with no trades. Stalling data load.", mID, loadSpan.TotalDays);
					}
			}
		}

		private void mMarket_MarketReady(object sender, EventArgs e)
		{
			if (mMarket == null)
				return;

			lock (mLock)
			{
				// Guards against running twice, since the constructor may call this directly while
				// the event can still fire.
				if (mMarketReady) return;
				else mMarketReady = true;

				mMarket.MarketReady -= new EventHandler(mMarket_MarketReady);

				// If the market reports not ready, the loader stalls and no live feeds are
				// attached.
				if (!mMarket.IsReady)
				{
					mIsStalled = true;
					if (DataSeriesUpdated != null)
						DataSeriesUpdated(this, EventArgs.Empty);
				}
				else
				{
					mMarket.MarketTrade += new MarketTradeEventHandler(mMarket_MarketTrade);
					mMarket.MarketModeChange += new MarketModeChangeEventHandler(mMarket_MarketModeChange);
					mMarket.MarketOpenInterest += new EventHandler<MarketOpenInterestEventArgs>(mMarket_MarketOpenInterest);
					mMarket.MarketSettlement += new MarketSettlementEventHandler(mMarket_MarketSettlement);
					mMarket.SubscribeToMarketData();
				}

				BeginLoadData();
			}
		}

		/// <summary>
		/// The newest data to arrive from the market data host, we don't bother
		/// processing it or converting it until we need it, it's post processed on
		/// the request.
		/// </summary>
		private void mMarket_MarketTrade(object sender, MarketTradeEventArgs e)
		{
			// Live data is ignored until the ready handler has subscribed, so queues are filled
			// only after setup.
			if (mMarket == null || !mMarketReady)
				return;

			QueueTrade(e.TickDataPoint);
		}

		private void mMarket_MarketModeChange(object sender, MarketModeChangeEventArgs e)
		{
			if (mMarket == null || !mMarketReady)
				return;

			Tracing.DataTrace("HostDataLoader.mMarket_MarketModeChange(), [{0}], {1}", mID, e.Mode);

			//
			// Only allow state to be distributed when it's not the same as the last mode reported
			if (mLastMarketMode == MarketMode.Unknown || mLastMarketMode != e.Mode.Mode)
			{
				mLastMarketMode = e.Mode.Mode;
				QueueModeChange(e.Mode);
			}
		}

		void mMarket_MarketSettlement(object sender, MarketSettlementEventArgs e)
		{
			IMarket market = sender as IMarket;
			// Only events raised by this loader's own market are queued.
			if (market == null || !(market == mMarket))
				return;

			QueueSettlement(e.Settlement);
		}

		void mMarket_MarketOpenInterest(object sender, MarketOpenInterestEventArgs e)
		{
			IMarket market = sender as IMarket;
			if (market == null || !(market == mMarket))
				return;

			QueueOpenInterest(e.OpenInterest);
		}

		private void QueueTrade(TickDataPoint trade)
		{
			// Buffer priority yields to a GUI-priority flush already waiting.
			QueueSync.Lock(BufferPriority);
			try
			{
				mTradeQueue.Enqueue(trade);

				//
				// Signal to flush the trade queue from the OnTimer function
				mNeedsFlush = true;
			}
			catch (Exception exp)
			{
				Tracing.ErrorTrace("HostDataLoader.QueueTrade(), [{0}], Error posting trade to the queue: {1}", mID, exp);
			}
			finally { QueueSync.Unlock(); }
		}

		private void QueueModeChange(MarketModeChange mode)
		{
			QueueSync.Lock(BufferPriority);
			try
			{
				mModeQueue.Enqueue(mode);

				//
				// Signal to flush the trade queue from the OnTimer function
				mNeedsFlush = true;
			}
			catch (Exception exp)
			{
				Tracing.ErrorTrace("HostDataLoader.QueueModeChange(), [{0}], Error positing mode change to the queue: {1}", mID, exp);
			}
			finally { QueueSync.Unlock(); }
		}

		private void QueueSettlement(Settlement settl)
		{
			QueueSync.Lock(BufferPriority);
			try
			{
				mSettlementQueue.Enqueue(settl);

				//
				// Signal to flush the trade queue from the OnTimer function
				mNeedsFlush = true;
			}
			catch (Exception exp)
			{
				Tracing.ErrorTrace("HostDataLoader.QueueSettlement(), [{0}], Error positing settlement to the queue: {1}", mID, exp);
			}
			finally { QueueSync.Unlock(); }
		}
		
		private void QueueOpenInterest(OpenInterest oi)
		{
			QueueSync.Lock(BufferPriority);
			try
			{
				mOpenInterestQueue.Enqueue(oi);

				//
				// Signal to flush the trade queue from the OnTimer function
				mNeedsFlush = true;
			}
			catch (Exception exp)
			{
				Tracing.ErrorTrace("HostDataLoader.QueueOpenInterest(), [{0}], Error positing open interest value to the queue: {1}", mID, exp);
			}
			finally { QueueSync.Unlock(); }
		}

		public void DumpToTrace()
		{
			Tracing.InfoTrace("HostDataLoader [{0}] - Market: {1}, DataType: {2}, Stalled: {3}, LastDateLoaded: {4:MM/dd/yy}, LastRequested: {5:MM/dd/yy HH:mm:ss}", mID, mMarket.Description, mDataType,
				mIsStalled, mLastTradeDateLoaded, mLastRequestedTradeDate);

			foreach (BarDataSeries barSeries in this.mGeneratedData)
			{
				Tracing.InfoTrace("     DataSeries:  BarInterval: {0,20}, Bars: {1}", barSeries.Args, barSeries.Count);
			}
		}
	}
}
