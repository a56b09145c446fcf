using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using DALLEDEX;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.ChartData.Collections;

namespace DALLEDEX.T4Chart.ChartData
{
    /// <summary>
    /// An IDataSeries instantiation for bar-based market data 
    /// </summary>
    internal sealed class BarDataSeries : DataProvider.IDataSource, IEnumerable, IDisposable, DataProvider.IDataProvider
    {
        #region Member variables

        /// <summary>
        /// This is the upper bound enforced by CheckCapacity. The oldest bars are dropped first.
        /// </summary>
        private const int MaxBars = 100000;             // We limit the number of bars in the list

        private readonly MarketData.IMarket mMarket;    // The market this series represents
        private readonly DataLoadArgs mArgs;            // Data load args
        /// <summary>
        /// A new GUID is made for each instance, so a reloaded series can be told apart from the
        /// one it replaces.
        /// </summary>
        private readonly string mGenerationID = Guid.NewGuid().ToString();  // Can be used to identify a reload of a series
        TreeSet<IBarDataPoint> mData;                   // Ordered list of data points
        TreeSet<MarketModeChange> mMarketModeData;      // List of market mode changes
        DataSeries<Settlement> mSettlementData;         // List of settlement prices
        DataSeries<OpenInterest> mOpenInterestData;     // List of open interets
        TreeSet<TradeDateDataPoint> mTradeDays;         // List of trade days.

        private Aggregators.IAggregator mBarAggregator = null;  // Used to create bar data points from live ticks
        private DataSource mSource = DataSource.Unknown;    // Where did this data come from?
        /// <summary>
        /// MinValue means no trade date has been seen yet.
        /// </summary>
        private DateTime mTradeDateStart = DateTime.MinValue;  // The first relevant trade date in the data - should be MinValue unless set to something else by the DataLoader
        private Range<double> mSeriesValueRange = new Range<double>();   // Price range across the whole series
        private int mSeriesMaxVolume = 0;   // Maximum volume across the whole series.

        private LockFreeQueue mUpdateQueue = new LockFreeQueue();    // Used for thread-safe queueing of live bar updates from the T4DataManager dll

        private Dictionary<string, object> mExData = new Dictionary<string, object>();  // Extended non-data associated with the BarDataSeries

        private bool mIsDisposed = false;       // Are we disposed?
        private int mBeginUpdateCounter = 0;    // Used for nested update of the chart
        private DataProvider.DataSeriesUpdatedEventArgs mPendingUpdateEventArgs = null; // Used during data updates

        #endregion

        #region Construction/Disposal
        /// <summary>
        /// A collection of bars created by querying the L3 data server
        /// </summary>
        /// <param name="market"></param>
        /// <param name="args"></param>
        public BarDataSeries(MarketData.IMarket market, DataLoadArgs args, DataSource source)
        {
            mMarket = market;
            mSource = source;
            mArgs = args;

            // Initialise internals
            mData = new TreeSet<IBarDataPoint>(new DataPointComparer());
            mMarketModeData = new TreeSet<MarketModeChange>(new DataPointComparer());
            mSettlementData = new DataSeries<Settlement>();
            mOpenInterestData = new DataSeries<OpenInterest>();
            mTradeDays = new TreeSet<TradeDateDataPoint>(new DataPointComparer());
        }

        /// <summary>
        /// A private constructor, which we'll use to create a singleton for the static empty property
        /// </summary>
        static BarDataSeries()
        {
            // Empty is built with the private constructor and an empty market, so callers can hold
            // a series without checking for null.
            Empty = new BarDataSeries();

            // The shared DataDef uses the fixed name "BarDataSeries". The instance DataDefinition
            // below uses a name based on the args and a different last-but-one flag for the count
            // fields.
            DataDef = new DALLEDEX.T4Chart.DataProvider.DataDefinition("BarDataSeries", typeof(IBarDataPoint));
            DataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, Double>("OPEN", v => v.Open, false, "{0:N4}", true, true));
            DataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, Double>("HIGH", v => v.High, false, "{0:N4}", true, true));
            DataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, Double>("LOW", v => v.Low, false, "{0:N4}", true, true));
            DataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, Double>("CLOSE", v => v.Close, true, "{0:N4}", true, true));
            DataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, Double>("VOLUME", v => v.Volume, false, "{0:N0}", true, true));
            DataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, int>("VOLUMEATBID", v => v.VolumeAtBid, false, "{0:N0}", true, true));
            DataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, int>("VOLUMEATOFFER", v => v.VolumeAtOffer, false, "{0:N0}", true, true));
            DataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, int>("TRADES", v => v.Trades, false, "{0:N0}", true, true));
            DataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, int>("TRADESATBID", v => v.TradesAtBid, false, "{0:N0}", true, true));
            DataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, int>("TRADESATOFFER", v => v.TradesAtOffer, false, "{0:N0}", true, true));
        }

        /// <summary>
        /// A private constructor used to create the BarDataSeries singleton for the Empty property.
        /// 
        /// We do this so that the AxisCalculator and other classes that take a BarDataSeries instance don't 
        /// require a null check, particularly where we can return an empty collection from another method.
        /// This way we can use the singleton pattern to avoid requiring a null check. This assists the
        /// axis that shows the time ranges over the plot space, particularly, as well as our graph object model
        /// that searches for closest chart y values.
        /// </summary>
        private BarDataSeries()
        {
            mMarket = MarketData.EmptyMarket.Instance;
            mSource = DataSource.Unknown;
            mArgs = DataLoadArgs.Bar1Day;

            // Initialise internals
            mData = new TreeSet<IBarDataPoint>(new DataPointComparer());
            mMarketModeData = new TreeSet<MarketModeChange>(new DataPointComparer());
            mSettlementData = new DataSeries<Settlement>();
            mOpenInterestData = new DataSeries<OpenInterest>();
            mTradeDays = new TreeSet<TradeDateDataPoint>(new DataPointComparer());
        }

        /// <summary>
        /// Gets a single empty instance of the BarDataSeries class.
        /// 
        /// We do this so that the AxisCalculator and other classes that take a BarDataSeries instance don't 
        /// require a null check, particularly where we can return an empty collection from another method.
        /// This way we can use the singleton pattern to avoid requiring a null check. This assists the
        /// axis that shows the time ranges over the plot space, particularly, as well as our graph object model
        /// that searches for closest chart y values.
        /// </summary>
        public static readonly BarDataSeries Empty;

        public void Dispose()
        {
            //
            // Got an exception thrown from an event handler here because the Dispose() method was getting called twice.
            // This was due to different chart objects each disposing of the data series they passed in, which is the
            // correct thing to do. To prevent a repeat of this, we have set it now so that we discard multiple calls to
            // Dispose(), thereby avoiding this problem. 
            //
            // While initially I had a concern that the Dispose() call was being done incorrectly, this is now considered not
            // to be the case, since the objects have been designed to dispose of their own objects in their
            // own Dispose() implementations.
            //
            // The dispose methods may still need more work, as well, since the potential for memory leaking here must be 
            // considered. Events need to be unsubscribed in the disposal, references to plotable objects need to be removed
            // and so on. Also, the use of using() against charts can probably provide the solution, since these
            // interfere the need for naunced dispose code, I believe.
            //
            // Note - the need to dispose of the data series is because we could chnage the range which then
            // wises up a new data series. To avoid too much memory use, the old series needs to be destroyed
            // once it's no longer required. This might happen, as example, if we changed the time range 
            // selector between days/hours/minutes/seconds - as example, loading sone minutes data and then
            // switching to seconds means we need to recreate the whole series from scratch with different
            // data.
            //
            if (!mIsDisposed)
            {
                // The flag is set before unsubscribing, so any update raised during unsubscription
                // is ignored by OnDataUpdated.
                mIsDisposed = true;

                UnsubscribeAll();

                Tracing.DataTrace("BarDataSeries.Dispose(), [{0}], Disposed.", this);
            }
        }

        #endregion
        #region Public Properties

        public string GenerationID
        {
            get { return mGenerationID; }
        }

        /// <summary>
        /// Gets or sets and IBarAggregator instance used to aggregate live tick updates into
        /// new IBarDataPoint instances.
        /// </summary>
        public Aggregators.IAggregator Aggregator
        {
            get { return mBarAggregator; }
            set { mBarAggregator = value; }
        }

        public int Count
        {
            get { return mData.Count; }
        }

        public int MaxCapacity
        {
            get { return MaxBars; }
        }

        public IBarDataPoint this[int index]
        {
            get
            {
                return mData[index];
            }
        }

        public IBarDataPoint this[DateTime dt]
        {
            get
            {
                return mData.FindItem(dt);
            }
        }

        public bool HasModes
        {
            get { return mMarketModeData.Count > 0; }
        }

        public IEnumerable<MarketModeChange> Modes
        {
            get { return mMarketModeData; }
        }

        public DataSeries<Settlement> Settlements
        {
            get { return mSettlementData; }
        }

        public DataSeries<OpenInterest> OpenInterestValues
        {
            get { return mOpenInterestData; }
        }

        public DataLoadArgs Args
        {
            get { return mArgs; }
        }

        public MarketData.IMarket Market
        {
            get { return mMarket; }
        }

        public DataSource Source
        {
            get { return mSource; }
        }

        public bool IsEmpty
        {
            get { return mData.Count == 0; }
        }

        public DateTime LiveDataPoint
        {
            get
            {
                // With no bars the result is MinValue.
                IBarDataPoint pt = mData.GetLastItem();

                if (pt == null)
                    return DateTime.MinValue;
                else
                    return pt.Time;
            }
        }

        /// <summary>
        /// A very quick property that keeps track of the max/min ranges of whole series data.
        /// 
        /// We calculate this range by iteratign the series whenever we get an update, which is 
        /// slow enough on mass. This way we can calculate the appropriate y axis, for example, for series 
        /// plots whenever an axis is visible over the whole plot (which we detect by comparing the full 
        /// time range with the axis time range, just like the close axis does)
        /// </summary>
        public Range<double> SeriesValueRange
        {
            get { return mSeriesValueRange; }
        }

        public int SeriesMaxVolume
        {
            get { return mSeriesMaxVolume; }
        }

        /// <summary>
        /// Gets the full date/time range of data in the series, based on
        /// very quick property reads
        /// </summary>
        public TimeRange SeriesTimeRange
        {
            get
            {
                TimeRange seriesrange = TimeRange.Empty;

                if (Count > 0)
                {
                    IBarDataPoint bar_first = GetFirstBar();
                    IBarDataPoint bar_last = GetLastBar();

                    if (bar_first != null)
                    {
                        seriesrange = seriesrange.Expanded(bar_first.Time);
                    }

                    if (bar_last != null)
                    {
                        seriesrange = seriesrange.Expanded(bar_last.Time);
                    }
                }

                return seriesrange;
            }
        }

        public DateRange TradeDateRange
        {
            get
            {
                DateRange seriesrange = DateRange.Empty;

                if (Count > 0)
                {
                    IBarDataPoint bar_first = GetFirstBar();
                    IBarDataPoint bar_last = GetLastBar();

                    if (bar_first != null)
                    {
                        seriesrange = seriesrange.Expanded(bar_first.TradeDate);
                    }

                    if (bar_last != null)
                    {
                        seriesrange = seriesrange.Expanded(bar_last.TradeDate);
                    }
                }

                return seriesrange;
            }
        }

        public IEnumerable<TradeDateDataPoint> TradeDates
        {
            get
            {
                foreach (TradeDateDataPoint dp in mTradeDays)
                    yield return dp;
            }
        }
        #endregion
        #region Public Methods
        /// <summary>
        /// An Extended Data store that allows a caller (e.g. a renderer) to store
        /// extended data from an external source. 
        /// 
        /// We don't implement a map to this data, so it cannot be accessed from the 
        /// Map drawer
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public object GetExData(string key)
        {
            object data = null;

            if (mExData.TryGetValue(key, out data))
                return data;
            else
                return null;
        }

        /// <summary>
        /// Used to store data in ExData
        /// </summary>
        /// <param name="key"></param>
        /// <param name="data"></param>
        public void SetExData(string key, object data)
        {
            mExData[key] = data;
        }

        /// <summary>
        /// Tells the chart series that we are about to update it with lots of data changes 
        /// but we don't want to fire the update event until we've completed the update sessoin.
        /// </summary>
        public void BeingUpdate()
        {
            mBeginUpdateCounter++;
        }

        /// <summary>
        /// Tells the series that we have finished updating it. If we had a call to BeingUpdate
        /// without a corresponding call to EndUpdate(), then the update event will not be fired
        /// </summary>
        public void EndUpdate()
        {
            mBeginUpdateCounter--;

            // Unbalanced EndUpdate calls are clamped back to zero, so a later BeingUpdate still
            // starts a proper session.
            if (mBeginUpdateCounter < 0)
            {
                Tracing.ErrorTrace("BarDataSeries.EndUpdate(), [{0}], More calls have been to to EndUpdate() than to BeginUpdate()", this);
                mBeginUpdateCounter = 0;
            }

            // Pending args are raised only when the outermost EndUpdate is reached and there is
            // something to send.
            if (mBeginUpdateCounter == 0 && mPendingUpdateEventArgs != null)
            {
                OnDataUpdated(mPendingUpdateEventArgs.UpdateType, mPendingUpdateEventArgs.LiveUpdateTimeRange, mPendingUpdateEventArgs.HistoricalUpdateTradeDateRange);
            }
        }

        /// <summary>
        /// Clears any data that we have captured but not plotted so far. This allows us to
        /// put an update on hold but then not waste effort processing it if it turns out that
        /// we don't want it after all.
        /// </summary>
        public void Clear()
        {
            // Clear() leaves events, the aggregator and the extended data untouched.
            mData.Clear();
            mMarketModeData.Clear();
            mSettlementData.Clear();
            mOpenInterestData.Clear();
            mTradeDays.Clear();
            mTradeDateStart = DateTime.MinValue;
            mSeriesValueRange = new Range<double>();
            mSeriesMaxVolume = 0;

            // Live bars still queued are thrown away too, so a later flush does not bring back
            // data from before the clear.
            mUpdateQueue.Clear();
        }

        /// <summary>
        /// Queues a new live bar datapoint for adding to the series (by the next call to FlushUpdates())
        /// as a thread safe mechanism to update the series from a non-UI thread.
        /// </summary>
        /// <param name="pt"></param>
        public void QueueDataPoint(IBarDataPoint pt)
        {
            mUpdateQueue.Enqueue(pt);
        }

        /// <summary>
        /// Queues a new live bar datapoint for adding to the series (by the next call to FlushUpdates())
        /// as a thread safe mechanism to update the series from a non-UI thread.
        /// </summary>
        /// <param name="pt"></param>
        public void QueueDataPoint(DateTime time, DateTime closetime,
            double open, double high, double low, double close,
            int volume, int bidvolume, int offervolume,
            int tradecount, int tradesatbid, int tradesatoffer, DateTime tradedate, object tag, bool islive)
        {
            IBarDataPoint bar = BarDataPoint.CreateBar(time, closetime, open, high, low, close,volume,bidvolume, offervolume, tradecount, tradesatbid, tradesatoffer, tradedate, tag, islive);
            QueueDataPoint(bar);
        }

        /// <summary>
        /// Adds a data point to the chart directly instead of queueing it for adding to a chart
        /// as a thread safe operation.
        /// </summary>
        /// <param name="pt"></param>
        public void AddDataPoint(IBarDataPoint pt)
        {
            BufferedAddDataPoint(pt);
        }

        /// <summary>
        /// Bars are copied to a list first so the set is not changed while it is being walked. The
        /// end time is excluded because the range is IncStart.
        /// </summary>
        public void RemoveDataPoints(TimeRange rng)
        {
            List<IDataPoint> points = new List<IDataPoint>();

            foreach (IBarDataPoint pt in PointsBetween(rng, RangeType.IncStart))
                points.Add(pt);

            // The cached value range and maximum volume are not changed by this removal.
            foreach (IBarDataPoint pt in points)
                mData.Remove(pt);
        }

        /// <summary>
        /// Flushes any live updates to this series from the QueueDataPoint() method.
        /// Returns true if any live updates were processed.
        /// 
        /// Don't call this method when the chart is being updated from event handlers, since it explicitly
        /// raises a single update request for the chart.
        /// </summary>
        public bool FlushUpdates()
        {
            // The session brackets the whole flush, so all queued bars produce one merged
            // DataSourceUpdated event.
            BeingUpdate();
            try
            {
                // DequeueAll empties the queue in one step. Bars queued from another thread after
                // this point wait for the next flush.
                ICollection updates = mUpdateQueue.DequeueAll();

                if (updates != null && updates.Count > 0)
                {
                    foreach (IBarDataPoint pt in updates)
                    {
                        BufferedAddDataPoint(pt);
                    }

                    // Capacity is checked once after the whole batch has been added, not once per
                    // bar.
                    CheckCapacity();
                    // The finally block still runs EndUpdate before this return, so the merged
                    // event is raised after the method has decided to return true.
                    return true;
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("BarDataSeries.FlushUpdates(), Error: {0}", ex);
            }
            finally
            {
                EndUpdate();
            }

            // The method returns false both when the queue was empty and when adding a bar threw
            // an exception.
            return false;
        }

        /// <summary>
        /// A special method, used to send through a single data point update event to the chart
        /// without adding the data point to the data series. This is used to update the chart
        /// after the underlyig data has changed, such as when you update it from a library data 
        /// source update.
        /// </summary>
        /// <param name="pt"></param>
        public void DataPointUpdated(IBarDataPoint pt)
        {
            UpdateSeriesValues(pt);
            OnDataUpdated(pt.IsLive ? DataProvider.DataSeriesUpdateType.Live : DataProvider.DataSeriesUpdateType.Historical, 
                new TimeRange(pt.Time),
                new DateRange(pt.TradeDate));
        }

        /// <summary>
        /// Adds a new data point to the existing series, generating a single OnDataUpdated event
        /// to the chart for the new range of data only.
        /// </summary>
        /// <param name="pt"></param>
        /// <returns></returns>
        internal void BufferedAddDataPoint(IBarDataPoint pt)
        {
            // MinValue and MaxValue trade dates mean no trade date, so such bars are added without
            // touching the trade day list.
            if (pt.TradeDate != DateTime.MinValue && pt.TradeDate != DateTime.MaxValue)
            {
                // Record the first trade date we get in the series - no need to keep track after that.
                if (mTradeDateStart == DateTime.MinValue)
                {
                    mTradeDateStart = pt.TradeDate;
                }

                // Check we have this known trade days in the collection.
                TradeDateDataPoint dp = mTradeDays.FindItem(pt.TradeDate);

                // An existing trade day widens its time span to cover the new bar. A new trade day
                // starts with the bar's own time.
                if (dp != null)
                {
                    // Update the time range of the existing trade date, if necessary
                    dp.Expand(pt.Time);
                }
                else
                {
                    // Add the new one
                    dp = new TradeDateDataPoint(pt.TradeDate, pt.Time);
                    mTradeDays.Add(dp);
                }
            }

            // Contains works through DataPointComparer, so a bar with the same Time counts as
            // already present even when it is a different object.
            if (mData.Contains(pt))
            {
                IBarDataPoint existingPt = mData.FindItem(pt.Time);

                // If this is a consecutive day, continueous contract (e.g. futures), then see if 
                // we can merge this new block with the existing one.
                bool isMergable = mArgs.IsTimeBased && mArgs.BarInterval > BarInterval.OneDay;

                // Merging needs both bars to be historical and to have different close times. Two
                // bars with the same close time are taken as a resend and the newer bar replaces
                // the old one.
                if (isMergable && !existingPt.IsLive && !pt.IsLive && pt.CloseTime != existingPt.CloseTime)
                {
                    // Set up 'from' and 'to' which are from/to points by trade date. This will make sure that we keep
                    // the correct depth information and trade counts etc.
                    IBarDataPoint from = existingPt;
                    IBarDataPoint to = pt;

                    // The earlier trade date supplies the open, start time, trade date and tag,
                    // and the later one supplies the close and close time. This holds whichever of
                    // the two bars arrived first.
                    if (from.TradeDate > to.TradeDate)
                    {
                        from = pt;
                        to = existingPt;
                    }

                    // The existing bar is removed before the merged bar is added, because both
                    // share the same Time key in the ordered set.
                    mData.Remove(existingPt);

                    // High is the larger of the two highs and Low the smaller of the two lows,
                    // while volumes and trade counts are summed. For example, bars with volumes
                    // 1200 and 800 merge into one bar of 2000.
                    IBarDataPoint mergedBar = BarDataPoint.CreateBar(from.Time, to.CloseTime,
                        from.Open, Math.Max(from.High, to.High), Math.Min(from.Low, to.Low), to.Close,
                        from.Volume + to.Volume, from.VolumeAtBid + to.VolumeAtBid, from.VolumeAtOffer + to.VolumeAtOffer,
                        from.Trades + to.Trades, from.TradesAtBid + to.TradesAtBid, from.TradesAtOffer + to.TradesAtOffer, from.TradeDate, from.Tag, to.IsLive);

                    mData.Add(mergedBar);

                    UpdateSeriesValues(mergedBar);
                }
                else
                {
                    // Otherwise, simply atribute the new one and destroy the old
                    mData.Remove(existingPt);
                    mData.Add(pt);
                    UpdateSeriesValues(pt);
                }
            }
            else
            {
                mData.Add(pt);
                UpdateSeriesValues(pt);
            }

            // One event is raised for each added bar. Inside a BeingUpdate/EndUpdate pair these
            // events are merged in OnDataUpdated and sent once.
            OnDataUpdated(pt.IsLive ? DataProvider.DataSeriesUpdateType.Live : DataProvider.DataSeriesUpdateType.Historical,
                new TimeRange(pt.Time),
                new DateRange(pt.TradeDate));
        }

        /// <summary>
        /// Adds a single mode change
        /// </summary>
        /// <param name="settl"></param>
        public void AddModeChange(MarketModeChange mode)
        {
            // Sometimes the data server sends a dummy Unknown/Closed mode change with a zero timestamp for
            // time consistency. Ignore these when we see them.
            if (mode.Time == DateTime.MinValue && (mode.Mode == MarketMode.Unknown || mode.Mode == MarketMode.Closed))
                return;

            if (mode.Time == DateTime.MinValue)
            {
                Tracing.Trace("BarDataSeries.AddModeChange(), Market mode has an invalid timestamp: {0}", mode);
                return;
            }

            // The same time key replaces the old mode change instead of adding a duplicate to the
            // ordered set.
            if (mMarketModeData.Contains(mode))
            {
                mMarketModeData.Remove(mode);
            }

            mMarketModeData.Add(mode);
            OnDataUpdated(DataProvider.DataSeriesUpdateType.Unknown, new TimeRange(mode.Time), new DateRange(mode.TradeDate));
        }

        /// <summary>
        /// Adds a single settlement price.
        /// </summary>
        /// <param name="settl"></param>
        public void AddSettlement(Settlement settl)
        {
            mSettlementData.AddDataPoint(settl);
            OnDataUpdated(DataProvider.DataSeriesUpdateType.Unknown, new TimeRange(settl.Time), new DateRange(settl.TradeDate));
        }

        /// <summary>
        /// Adds a single open interest value
        /// </summary>
        /// <param name="settl"></param>
        public void AddOpenInterest(OpenInterest oi)
        {
            mOpenInterestData.AddDataPoint(oi);
            OnDataUpdated(DataProvider.DataSeriesUpdateType.Unknown, new TimeRange(oi.Time), new DateRange(oi.TradeDate));
        }

        /// <summary>
        /// Adds a live tick to the series, which may update the existing bar or create
        /// a new bar in the series.
        /// </summary>
        /// <param name="tick"></param>
        public void AddLiveTick(TickDataPoint tick)
        {
            if (mBarAggregator == null)
            {
                CreateAggregator();
            }

            // The aggregator may add or replace bars through this series, and the session folds
            // those changes into one event.
            BeingUpdate();

            try
            {
                //
                // Add the trade to the aggregator for aggregation. This operation is 
                // queued and performed sequentially, subject to the latency and reliability
                // of the underlying data feed.
                //

                BidOffer bid_offer = BidOffer.Unknown;

                if (tick.Side == TradeSide.Bid)
                    bid_offer = BidOffer.Bid;
                else if (tick.Side == TradeSide.Offer)
                    bid_offer = BidOffer.Offer;

                // Queueing.None is passed to the aggregator for this trade. Capacity is then
                // checked because the trade may have created a new bar.
                mBarAggregator.AddTrade(tick.Time, tick.Price, tick.Volume, bid_offer, tick.TradeDate, tick.Tag, tick.IsLive, Aggregators.Queueing.None);
                CheckCapacity();

                // Only the last bar is folded into the cached range. The trade may have extended
                // the high, low or volume of the current bar.
                IBarDataPoint last_pt = mData.GetLastItem();

                if (last_pt != null)
                {
                    UpdateSeriesValues(last_pt);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("BarDataSeries.AddLiveTick(), Error: {0}", ex);
            }
            finally
            {
                EndUpdate();
            }
        }

        /// <summary>
        /// Adds a live settlement to the series via the aggregator.
        /// </summary>
        /// <param name="settlement"></param>
        public void AddLiveSettlement(Settlement settlement)
        {
            // The aggregator is created on first use, in the same way as for live ticks.
            if (mBarAggregator == null)
            {
                CreateAggregator();
            }

            BeingUpdate();

            try
            {
                //
                // Add the settlement to the aggregator for aggregation. This operation is 
                // queued and performed sequentially, subject to the latency and reliability
                // of the underlying data feed.
                //
                mBarAggregator.AddSettlement(settlement, Aggregators.Queueing.None);

                IBarDataPoint last_pt = mData.GetLastItem();

                if (last_pt != null)
                {
                    UpdateSeriesValues(last_pt);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("BarDataSeries.AddLiveTick(), Error: {0}", ex);
            }
            finally
            {
                EndUpdate();
            }
        }


        /// <summary>
        /// Adds a single mode change
        /// </summary>
        /// <param name="settl"></param>
        public void AddLiveModeChange(MarketModeChange mode)
        {
            AddModeChange(mode);
        }

        /// <summary>
        /// Gets a count of the number of unique trade date items in the data set, if the chart
        /// is currently displaying a daily timebased bar, or if the data set had data for more
        /// than one trade day. Otherwise returns 0.
        /// </summary>
        public int CountTradeDates
        {
            get
            {
                return mTradeDays.Count;
            }
        }

        /// <summary>
        /// Gets the start index of the first relevant trade date in the series
        /// </summary>
        public int GetTradeDateStartIndex()
        {
            return mTradeDays.FindIndexOf(mTradeDateStart);
        }

        /// <summary>
        /// Gets the start index of the first trade date in the dataset.
        /// </summary>
        /// <returns></returns>
        public int GetTradeDateIndex(DateTime tradedate)
        {
            return mTradeDays.FindIndexOf(tradedate);
        }

        /// <summary>
        /// Get a list of trade days from the range given. Use this when the range is 
        /// open-ended, e.g. when the chart autosizes and renders whole of the data.
        /// </summary>
        /// <param name="start"></param>
        /// <param name="end"></param>
        /// <returns></returns>
        public TradeDateDataPoint[] GetTradeDaysBetween(TimeRange range)
        {
            //
            // Adjust the time range to be just the date part (ignore the time portion),
            // and also make sure that the end time is exclusive, because we want to
            // include all of the last trade day in our listing, and we would otherwise
            // fail to do so if the end time part was midnight at the start of the last
            // trade day.
            //
            range = new TimeRange(range.StartTime.Date, range.EndTime.AddDays(1.0));

            List<TradeDateDataPoint> list = new List<TradeDateDataPoint>(mTradeDays.FindRange(range.StartTime, range.EndTime));
            return list.ToArray();
        }


        /// <summary>
        /// Gets the current trade date, which is either tomorrow or the last bar in 
        /// a daily time-based chart.
        /// </summary>
        /// <returns></returns>
        public TradeDateDataPoint GetCurrentTradeDay()
        {
            return mTradeDays.GetLastItem();
        }


        /// <summary>
        /// Gets the nearest IBarDataPoint instance to the requested time. Usefull when
        /// starting slices of data at a certain time, when you want to 'snap to the nearest'
        /// time.
        /// </summary>
        /// <param name="time"></param>
        /// <returns></returns>
        public IBarDataPoint GetNearestBar(DateTime time)
        {
            return mData.FindClosestItem(time);
        }

        public IBarDataPoint GetPreceedingItem(DateTime dt)
        {
            return mData.FindPreviousItem(dt);
        }

        public IBarDataPoint GetClosestSmallerItem(DateTime dt)
        {
            return mData.FindClosestSmallerItem(dt);
        }

        public IBarDataPoint GetNextItem(DateTime dt)
        {
            return mData.FindNextItem(dt);
        }

        public IBarDataPoint GetLastBar()
        {
            return mData.GetLastItem();
        }

        public IBarDataPoint GetFirstBar()
        {
            return mData.GetFirstItem();
        }

        public IEnumerable<IBarDataPoint> PointsBetween(TimeRange range)
        {
            return mData.FindRange(range.StartTime, range.EndTime, RangeType.IncStartIncEnd);
        }

        public IEnumerable<IBarDataPoint> PointsBetween(TimeRange range, RangeType rangetype)
        {
            // Any range type other than IncStart is treated as including both start and end.
            RangeType runner_type = rangetype == RangeType.IncStart ? RangeType.IncStart : RangeType.IncStartIncEnd;
            return mData.FindRange(range.StartTime, range.EndTime, runner_type);
        }

        public IEnumerable<IDataPoint> ModesBetween(TimeRange range)
        {
            return mMarketModeData.FindRange(range.StartTime, range.EndTime, RangeType.IncStartIncEnd);
        }

        /// <summary>
        /// Gets the min/max range of values in the series within the given Time range. We include
        /// the open and close values as well as high and low. This method is very slow, should
        /// be used with care. 
        /// </summary>
        public Range<double> GetPriceRange(TimeRange range)
        {
            if (range.IsEmpty || mData.Count == 0)
                return new Range<double>();

            // When the range is exactly the full series span, the cached value is used instead of
            // scanning the bars.
            if (range.Equals(this.SeriesTimeRange))
                return mSeriesValueRange;

            // The variable named first becomes true once the first bar has been read. The loop
            // then compares against real values and not zero.
            bool first = false;
            double maxv = 0;
            double minv = 0;

            IEnumerable<IBarDataPoint> cx = mData.FindRange(range.StartTime, range.EndTime);

            foreach (IBarDataPoint pt in cx)
            {
                if (first)
                {
                    maxv = Math.Max(pt.High, maxv);
                    minv = Math.Min(pt.Low, minv);
                }
                else
                {
                    maxv = pt.High;
                    minv = pt.Low;

                    //
                    // 'first' is used to detect whether we are on the first bar, which means that we initialise the
                    // maxv anmd minv values to the high/low values of the first bar. 
                    //
                    // Initialising the max/min values to zero might sound reasonable, since we want to know the max/min
                    // for the whole data series in the range, but this doesn't work if the all values are above (or below)
                    // zero, because we then end up with a range that always has a minimum of zero, which is wrong.
                    // 
                    first = true;
                }
            }

            // A range that contains no bars gives an empty range, not the range 0 to 0.
            if (!first)
                return new Range<double>();

            return new Range<double>(minv, maxv);
        }

        /// <summary>
        /// Gets the maximum volume in the range. This is a very slow method that should be used
        /// with care.
        /// </summary>
        public int GetMaxVolume(TimeRange range)
        {
            if (range.IsEmpty || mData.Count == 0)
                return 0;

            if (range.Equals(this.SeriesTimeRange))
                return mSeriesMaxVolume;

            int maxvol = 0;

            foreach (IBarDataPoint pt in this.PointsBetween(range, RangeType.IncStartIncEnd))
            {
                maxvol = Math.Max(maxvol, pt.Volume);
            }

            return maxvol;
        }

        public TimeRange GetLivePlotRange()
        {
            if (mData.Count == 0)
                return new TimeRange();

            // past_last is the newest bar, and past_last_plus_1 is the bar just before it. The
            // live span runs from the previous bar to the newest one.
            IBarDataPoint past_last = mData.GetLastItem();
            IBarDataPoint past_last_plus_1 = mData.FindPreviousItem(past_last.Time);

            if (past_last == null)
                return new TimeRange();

            // With a single bar the span is zero-length, starting and ending at that bar's time.
            if (past_last_plus_1 == null)
                return new TimeRange(past_last.Time, past_last.Time);

            return new TimeRange(past_last_plus_1.Time, past_last.Time);
        }

        public int IndexOf(IBarDataPoint bar)
        {
            return mData.IndexOf(bar);
        }

        public int IndexOf(DateTime time)
        {
            return mData.FindIndexOf(time);
        }

        /// <summary>
        /// Gets a list of timespans that represent those times when the market is classed
        /// as closed. Some data servers will not send mode change messages for weekends
        /// or other closed periods that do not result in historical data messages between the
        /// open and close of markets, therefore we attempt to back-fill these ourselves by
        /// extrapolating across the gaps where we didn't receive mode messages.
        /// </summary>
        /// <returns></returns>
        public TimeRange[] GetMarketClosedPeriods()
        {
            ArrayList list = new ArrayList();

            MarketMode previous_mode = MarketMode.Open;
            DateTime closed_start = DateTime.MinValue;

            // Unknown modes are skipped, so they neither open nor close a closed period. Tracking
            // starts as if the market were open.
            foreach (MarketModeChange m in mMarketModeData)
            {
                if (m.Mode == MarketMode.Unknown)
                    continue;

                // A closed period starts at the first non-Open mode after an Open one and ends at
                // the next Open mode. A series that ends while closed adds no trailing period.
                if (m.Mode != MarketMode.Open && previous_mode == MarketMode.Open)
                {
                    closed_start = m.Time;
                }
                else if (m.Mode == MarketMode.Open && previous_mode != MarketMode.Open)
                {
                    list.Add(new TimeRange(closed_start, m.Time));
                }

                previous_mode = m.Mode;
            }

            return (TimeRange[])list.ToArray(typeof(TimeRange));
        }

        public void DumpToTrace()
        {
            foreach (IBarDataPoint pt in this)
            {
                Tracing.InfoTrace(pt.ToString());
            }
        }
        #endregion
        #region Private Methods

        private void OnDataUpdated(DataProvider.DataSeriesUpdateType updatetype, TimeRange liveupdaterange, DateRange histupdaterange)
        {
            // After Dispose, or when nobody is subscribed, nothing is buffered or raised. Updates
            // made in that state are lost rather than held back.
            if (!mIsDisposed && DataSourceUpdated != null)
            {
                try
                {
                    // While any update session is open, only the merged pending args are kept.
                    // EndUpdate raises them when the counter returns to zero.
                    if (mBeginUpdateCounter > 0)
                    {
                        // While we are updating the plot, we buffer the updates so that we
                        // keep track of all ranges of time data that has been affected by
                        // the update, which we can then use to update the plot appropriatly
                        if (mPendingUpdateEventArgs != null)
                        {
                            // Already have pending data points set to update, so we must merge these new
                            // updates with what we already have.
                            mPendingUpdateEventArgs = DataProvider.DataSeriesUpdatedEventArgs.MergeArgs(this.mPendingUpdateEventArgs,
                                new DataProvider.DataSeriesUpdatedEventArgs(updatetype, liveupdaterange, histupdaterange));
                        }
                        else
                        {
                            // No pending data updates, we can simply set the value
                            mPendingUpdateEventArgs = new DataProvider.DataSeriesUpdatedEventArgs(updatetype, liveupdaterange, histupdaterange);
                        }
                    }
                    else
                    {
                        // Update immediately
                        DataSourceUpdated(this, new DataProvider.DataSeriesUpdatedEventArgs(updatetype, liveupdaterange, histupdaterange));
                        // Clearing the pending args here stops a later EndUpdate from raising the
                        // same ranges a second time.
                        mPendingUpdateEventArgs = null;
                    }
                }
                catch (Exception ex)
                {
                    // An exception from a handler is logged and swallowed, so a failing subscriber
                    // cannot interrupt the add that raised the event.
                    Tracing.ErrorTrace("BarDataSeries.OnDataUpdated(), [{0}], DataSourceUpdated event handler caused an exception to be thrown: {1}", this, ex);
                }
            }
        }

        private void UnsubscribeAll()
        {
            // Signal the fact that we have been unsubscribed
            if (CheckSubscription != null)
            {
                try
                {
                    // Subscribers are told the series is Unsubscribed before the handlers are
                    // cleared, so each one gets this last notice.
                    CheckSubscription(this, new DataProvider.CheckSubscriptionEventArgs(this, DataProvider.DataSeriesSubscriptionType.Unsubscribed));
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("BarDataSeries.OnCheckSubscription(), [{0}], Event handler caused an unhandled exception to be thrown: {1}", this, ex);
                }
            }

            // Accept no more calls to the events, as they are no longer valid 
            // (a new data series reference will be set up if necessary)
            DataSourceUpdated = null;
            // Clearing the handlers drops references held by subscribers, so the series no longer
            // keeps them alive.
            CheckSubscription = null;
        }

        /// <summary>
        /// Called to check whether the series value range or volume has changed after adding data points,
        /// in the case of a value being removed or added from/to the series.
        /// </summary>
        private void UpdateSeriesValues(IBarDataPoint pt)
        {
            if (pt != null)
            {
                // An empty cache is seeded from this bar's low and high. After that the cache only
                // widens, because this path never shrinks it.
                if (mSeriesValueRange.IsEmpty)
                {
                    mSeriesValueRange = new Range<double>(pt.Low, pt.High);
                }
                else
                {
                    mSeriesValueRange = mSeriesValueRange.Expanded(new Range<double>(pt.Low, pt.High));
                }

                mSeriesMaxVolume = Math.Max(mSeriesMaxVolume, pt.Volume);
            }
            else
            {
                // A null argument asks for a full rebuild by scanning every bar. Callers use this
                // after removing bars, since removal can shrink the range.
                mSeriesValueRange = Range<double>.Empty;
                mSeriesMaxVolume = 0;

                foreach (IBarDataPoint tpt in this.mData)
                {
                    mSeriesValueRange = mSeriesValueRange.Expanded(new Range<double>(tpt.Low, tpt.High));
                    mSeriesMaxVolume = Math.Max(mSeriesMaxVolume, tpt.Volume);
                }
            }
        }

        /// <summary>
        /// After adding a bunch of bars to the series via the AddDataPoint() method, check if we've reached maximum capacity and remove
        /// some, updating available time ranges and flushing the y-axis range accordingly
        /// </summary>
        private void CheckCapacity()
        {
            Range<double> removed_value_range = Range<double>.Empty;
            int removed_max_volume = 0;

            // Trims from the oldest end until no more than MaxBars remain. A flush that overshoots
            // by 500 bars removes the 500 earliest bars, one per pass.
            while (Count > MaxCapacity)
            {
                IBarDataPoint bar = mData.GetFirstItem();
                mData.Remove(bar);

                removed_value_range = removed_value_range.Expanded(bar.High);
                removed_value_range = removed_value_range.Expanded(bar.Low);
                removed_max_volume = Math.Max(removed_max_volume, bar.Volume);
            }

            // If trimming emptied the series, the cached range and volume must be reset. Otherwise
            // the axis would keep a range for data that no longer exists.
            if (mData.Count > 0)
            {
                if (!removed_value_range.IsEmpty)
                {
                    // Trimming only drops old bars, so the cached range and max volume are rebuilt
                    // only when a removed bar reached their limits. A full rescan of up to 100000
                    // bars runs only in that case.
                    if (removed_max_volume >= mSeriesMaxVolume || removed_value_range.Start <= mSeriesValueRange.Start || removed_value_range.End >= mSeriesValueRange.End)
                    {
                        int before_max_vol = mSeriesMaxVolume;
                        Range<double> before_value_range = mSeriesValueRange;

                        mSeriesMaxVolume = 0;
                        mSeriesValueRange = Range<double>.Empty;

                        foreach (IBarDataPoint tpt in this.mData)
                        {
                            mSeriesMaxVolume = Math.Max(mSeriesMaxVolume, tpt.Volume);
                            mSeriesValueRange = mSeriesValueRange.Expanded(tpt.High);
                            mSeriesValueRange = mSeriesValueRange.Expanded(tpt.Low);
                        }

                        Tracing.DataTrace("BarDataSeries.CheckCapacity(), SERIES VALUES UPDATED. MaxVol: {0}/{1}, ValueRange: {2}/{3}",
                                before_max_vol,
                                mSeriesMaxVolume,
                                before_value_range,
                                mSeriesValueRange);
                    }
                }
            }
            else
            {
                mSeriesMaxVolume = 0;
                mSeriesValueRange = Range<double>.Empty;
            }
        }

        /// <summary>
        /// Iterator access
        /// </summary>
        /// <returns></returns>
        public IEnumerator GetEnumerator()
        {
            return mData.GetEnumerator();
        }

        #endregion

        #region Events

        public event EventHandler<DataProvider.DataSeriesUpdatedEventArgs> DataSourceUpdated;
        public event EventHandler<DataProvider.CheckSubscriptionEventArgs> CheckSubscription;

        /// <summary>
        /// Checks with the event handler whether the datasource is still part of a subscription
        /// or not. 
        /// </summary>
        /// <returns></returns>
        public DataProvider.DataSeriesSubscriptionType GetSubscriptionState()
        {
            if (CheckSubscription != null)
            {
                try
                {
                    DataProvider.CheckSubscriptionEventArgs args
                        = new DataProvider.CheckSubscriptionEventArgs(this, DataProvider.DataSeriesSubscriptionType.Subscribed);

                    CheckSubscription(this, args);

                    // A handler can change args.Subscription to report the real state. With no
                    // handler, or when a handler throws, the state is Unsubscribed.
                    return args.Subscription;
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("BarDataSeries.GetSubscriptionState(), [{0}], Event handler caused an unhandled exception to be thrown: {1}", this, ex);
                }
            }

            // Return not subscribed for safety
            return DataProvider.DataSeriesSubscriptionType.Unsubscribed;
        }
        #endregion
        #region IDataSource Interface

        public static readonly DALLEDEX.T4Chart.DataProvider.DataDefinition DataDef;
        private DALLEDEX.T4Chart.DataProvider.DataDefinition mDataDef;

        DALLEDEX.T4Chart.DataProvider.IDataSourceValue T4Chart.DataProvider.IDataSource.this[int index]
        {
            get { return this[index]; }
        }

        DALLEDEX.T4Chart.DataProvider.IDataSourceValue T4Chart.DataProvider.IDataSource.this[DateTime dt]
        {
            get { return this[dt]; }
        }

        TimeRange T4Chart.DataProvider.IDataSource.TimeRange
        {
            get { return SeriesTimeRange; }
        }

        DataProvider.IDataSourceValue T4Chart.DataProvider.IDataSource.GetFirstItem()
        {
            return mData.GetFirstItem();
        }

        DataProvider.IDataSourceValue T4Chart.DataProvider.IDataSource.GetLastItem()
        {
            return mData.GetLastItem();
        }

        DataProvider.IDataSourceValue T4Chart.DataProvider.IDataSource.GetNextItem(DateTime dt)
        {
            return mData.FindNextItem(dt);
        }

        DataProvider.IDataSourceValue T4Chart.DataProvider.IDataSource.GetPreceedingItem(DateTime dt)
        {
            return GetPreceedingItem(dt);
        }

        DataProvider.IDataSourceValue T4Chart.DataProvider.IDataSource.GetNearestItem(DateTime dt)
        {
            return GetNearestBar(dt);
        }

        IEnumerable T4Chart.DataProvider.IDataSource.GetPointsBetween(TimeRange range, RangeType rangetype)
        {
            return this.PointsBetween(range, rangetype);
        }


        public void PurgePointsFollowing(DateTime purgeTime)
        {
            IBarDataPoint last= mData.GetLastItem();
            bool purged = false;

            // Every bar whose start time is later than purgeTime is removed, newest first. A bar
            // starting exactly at purgeTime stays.
            while (last != null && last.Time > purgeTime)
            {
                mData.Remove(last);
                purged = true;

                last = mData.GetLastItem();
            }

            // Bars removed from the end can hold the series high, low or maximum volume, so the
            // cache is rebuilt from the bars that remain.
            if (purged)
            {
                mSeriesValueRange = Range<double>.Empty;
                UpdateSeriesValues(null);
            }
        }

        public DALLEDEX.T4Chart.DataProvider.DataDefinition DataDefinition
        {
            get
            {
                // The definition is built lazily on first use and cached for the life of the
                // series.
                if (mDataDef == null)
                {
                    mDataDef = new DALLEDEX.T4Chart.DataProvider.DataDefinition("BAR-" + this.mArgs.ShortDescr, typeof(IBarDataPoint));
                    mDataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, Double>("OPEN", v => v.Open, false, "{0:N4}", true, true));
                    mDataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, Double>("HIGH", v => v.High, false, "{0:N4}", true, true));
                    mDataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, Double>("LOW", v => v.Low, false, "{0:N4}", true, true));
                    mDataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, Double>("CLOSE", v => v.Close, true, "{0:N4}", true, true));
                    mDataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, int>("VOLUME", v => v.Volume, false, "{0:N0}", false, true));
                    mDataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, int>("VOLUMEATBID", v => v.VolumeAtBid, false, "{0:N0}", false, true));
                    mDataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, int>("VOLUMEATOFFER", v => v.VolumeAtOffer, false, "{0:N0}", false, true));
                    mDataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, int>("TRADES", v => v.Trades, false, "{0:N0}", false, true));
                    mDataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, int>("TRADESATBID", v => v.TradesAtBid, false, "{0:N0}", false, true));
                    mDataDef.AddDataField(new DataProvider.DataField<IBarDataPoint, int>("TRADESATOFFER", v => v.TradesAtOffer, false, "{0:N0}", false, true));
                }

                return mDataDef;
            }
        }

        public DALLEDEX.T4Chart.DataProvider.IDataSource Data
        {
            get { return this; }
        }

        #endregion

        #region Private Member Functions

        /// <summary>
        /// Gets an aggregator instance, which is a class that can take live tick data and create live bar
        /// data points. Primarily, it also applies correct time-based bar alignment, ih chart time mode
        /// </summary>
        private void CreateAggregator()
        {
            //
            // Bar Aggregator - used to aggregate live trade data to bars for the live charts
            //
            if (mBarAggregator == null)
            {
                // The aggregator is created only once and is given this series.
                mBarAggregator = Aggregators.Aggregator.CreateAggregator(this);
            }
        }

        #endregion

        public override string ToString()
        {
            return string.Format("Market: {0}, Args: {1}, GenerationID: {2}, Count: {3}, TradeDateRange: {4}",
                mMarket, mArgs, mGenerationID, Count, TradeDateRange);
        }
    }
}
