/*
 * Holds one market's server data as four collections, each grouping points by trade date in a
 * sorted dictionary, so enumeration runs in date order whatever order the dates arrived in. A
 * caller may first announce a trade date with AddTradeDate, choosing a compressible series or a
 * plain list. AddDataPoint then appends to that date's series, creating a list series if none
 * exists, and widens the collection's time range. Optimize finalizes all four collections, and
 * each collection finalizes every series it holds.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace DALLEDEX.T4Chart.ChartData.Collections.ServerData
{
    /// <summary>
    /// What the server sent for one market and data type, kept by trade date: bars or trades,
    /// market mode changes, settlements and open interest. A trade date added as compressible
    /// keeps its points compressed once the collection is finalized.
    /// </summary>
    internal sealed class ServerData
    {
        /// <summary>
        /// The one description is passed to all four collections, and each collection hands it to
        /// every compressible series it creates.
        /// </summary>
        public ServerData(ChartDataType dataType, string description)
        {
            DataType = dataType;
            Description = description;
            Bars = new ServerDataCollection(description);
            Modes = new ServerDataCollection(description);
            Settlements = new ServerDataCollection(description);
            OpenInterestValues = new ServerDataCollection(description);
        }

        public ChartDataType DataType { get; }
        public string Description { get; }

        public IServerDataCollection Bars { get; }
        public IServerDataCollection Modes { get; }
        public IServerDataCollection Settlements { get; }
        public IServerDataCollection OpenInterestValues { get; }

        /// <summary>
        /// Finalizes (compresses) every collection.
        /// </summary>
        public void Optimize()
        {
            Bars.FinalizeCollection();
            Modes.FinalizeCollection();
            Settlements.FinalizeCollection();
            OpenInterestValues.FinalizeCollection();
        }
    }

    /// <summary>
    /// Points by trade date, enumerated in trade-date order.
    /// </summary>
    internal sealed class ServerDataCollection : IServerDataCollection
    {
        /// <summary>
        /// Keyed by trade date, so GetEnumerator yields dates in ascending order even when they
        /// were added out of order.
        /// </summary>
        private readonly SortedDictionary<DateTime, ITradeDateSeries> mSeries = new SortedDictionary<DateTime, ITradeDateSeries>();
        private readonly string mDescription;
        /// <summary>
        /// Only AddDataPoint changes this range, and it is never narrowed.
        /// </summary>
        private TimeRange mTimeRange = TimeRange.Empty;

        public ServerDataCollection(string description)
        {
            mDescription = description;
        }

        /// <summary>
        /// A plain list series whose FinalizeSeries does nothing, so its points stay exactly as
        /// added.
        /// </summary>
        private sealed class ListSeries : ITradeDateSeries
        {
            private readonly List<IDataPoint> mPoints = new List<IDataPoint>();

            public ListSeries(DateTime tradedate) { TradeDate = tradedate; }
            public DateTime TradeDate { get; }
            public void AddDataPoint(IDataPoint pt) { mPoints.Add(pt); }
            public void FinalizeSeries() { }
            public IEnumerable<IDataPoint> DataPoints { get { return mPoints; } }
            public void Dispose() { mPoints.Clear(); }
        }

        public void AddTradeDate(DateTime tradedate, bool cancompress, int estcapacity)
        {
            // Announcing a date again disposes the old series and starts an empty one, so points
            // already added for that date are dropped.
            ITradeDateSeries old;
            if (mSeries.TryGetValue(tradedate, out old))
                old.Dispose();
            mSeries[tradedate] = cancompress ? (ITradeDateSeries)new TradeDateSeriesC(tradedate, mDescription, estcapacity)
                                             : new ListSeries(tradedate);
        }

        public void AddDataPoint(DateTime tradedate, IDataPoint pt)
        {
            ITradeDateSeries series;
            // A point for a date that was never announced gets a list series, so that date is
            // never compressible.
            if (!mSeries.TryGetValue(tradedate, out series))
            {
                series = new ListSeries(tradedate);
                mSeries[tradedate] = series;
            }
            series.AddDataPoint(pt);
            // The range grows to take in this point's time.
            mTimeRange = mTimeRange.Expanded(pt.Time);
        }

        public TimeRange DataPointTimeRange
        {
            get { return mTimeRange; }
        }

        public void FinalizeCollection()
        {
            foreach (var series in mSeries.Values)
                series.FinalizeSeries();
        }

        public IEnumerator<IDataPoint> GetEnumerator()
        {
            // Lazily flattens the series in trade-date order, with each date's points in that
            // series' own order.
            return mSeries.Values.SelectMany(s => s.DataPoints).GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
