/*
 * Adapts the chart's own data for the plug-in SDK. PluginDataSeries wraps a plug-in DataSeries as
 * an IDataSource and forwards each call to it, wrapping returned points in PluginDataPoint.
 * PluginBarDataSnapshot copies bars, market states, settlements and trade dates into lists once,
 * at construction, so plug-in code reads fixed data even while the source series keeps changing.
 * PluginChartDataArgs turns load arguments into the SDK's interval and period.
 */
using System;
using System.Collections.Generic;

using DALLEDEX.Plugin;
using DALLEDEX.Plugin.Chart;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.Util;

using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;
using DataPoint = DALLEDEX.Plugin.Chart.DataPoint;
using DataSeries = DALLEDEX.Plugin.Chart.DataSeries;
using ITradeDate = DALLEDEX.Plugin.Chart.ITradeDate;

namespace DALLEDEX.T4Chart.Studies.Plugin
{
    /// <summary>
    /// A fake datasource to recieve data from our own DataSeries
    /// </summary>
    internal class PluginDataSeries<T> : IDataSource
        where T : DataPoint
    {
        /// <summary>
        /// Every member below reads from or writes through this series.
        /// </summary>
        private DataSeries mPluginData;

        public PluginDataSeries( DataSeries pluginData )
        {
            mPluginData = pluginData;
        }

        public int Count => mPluginData.Count;
        /// <summary>
        /// Always reports the empty range; it is not computed from the wrapped points.
        /// </summary>
        public Range<double> SeriesValueRange => Range<double>.Empty;

        public TimeRange SeriesTimeRange => mPluginData.SeriesTimeRange;

        public void RemoveDataPoint( T pt ) => mPluginData.RemoveDataPoint( pt );
        public void Clear() => mPluginData.Clear();

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        public event EventHandler<CheckSubscriptionEventArgs> CheckSubscription;

        /// <summary>
        /// Handlers receive one shared args object that starts as Subscribed, so any handler may
        /// lower it. With no handler, or if a handler throws, the result is Unsubscribed; the
        /// exception is logged, not rethrown.
        /// </summary>
        public DataSeriesSubscriptionType GetSubscriptionState()
        {
            var handler = CheckSubscription;
            if ( handler != null )
            {
                try
                {
                    var args = new CheckSubscriptionEventArgs( this, DataSeriesSubscriptionType.Subscribed );

                    handler( this, args );

                    return args.Subscription;
                }
                catch ( Exception e )
                {
                    global::Tracing.ErrorTrace( "DataSeries.GetSubscriptionState(), [{0}], Event handler caused an unhandled exception to be thrown: {1}", this, e );
                }
            }

            return DataSeriesSubscriptionType.Unsubscribed;
        }

        /// <summary>
        /// The as-cast gives null for any item that is not a DataPoint, and Of wraps whatever it is
        /// given, null included.
        /// </summary>
        public IDataSourceValue this[int index]
            => PluginDataPoint.Of( mPluginData[index] as DataPoint );

        public IDataSourceValue this[ DateTime dt ] => PluginDataPoint.Of( mPluginData[dt] as DataPoint );

        public TimeRange TimeRange => mPluginData.SeriesTimeRange;

        public IDataSourceValue GetFirstItem() => PluginDataPoint.Of( mPluginData.GetFirstItem() as DataPoint );
        public IDataSourceValue GetLastItem() => PluginDataPoint.Of( mPluginData.GetLastItem() as DataPoint );
        public IDataSourceValue GetNextItem(DateTime dt) => PluginDataPoint.Of( mPluginData.GetNextItem( dt ) as DataPoint );
        public IDataSourceValue GetPreceedingItem(DateTime dt) => PluginDataPoint.Of( mPluginData.GetPreceedingItem( dt ) as DataPoint );
        public IDataSourceValue GetNearestItem( DateTime dt) => PluginDataPoint.Of( mPluginData.GetNearestItem( dt ) as DataPoint );

        /// <summary>
        /// This is an iterator, so the wrapped series is read only when the caller enumerates, and
        /// each point gets a fresh wrapper.
        /// </summary>
        public System.Collections.IEnumerable GetPointsBetween( TimeRange range, RangeType rangetype)
        {
            foreach ( var pt in mPluginData.PointsBetween( range, rangetype ) )
            {
                yield return PluginDataPoint.Of( pt as DataPoint );
            }
        }

        /// <summary>
        /// Leaves the wrapped series untouched; Clear and PurgePointsFollowing are the only members
        /// that change it.
        /// </summary>
        public void Dispose()
        {

        }

        public void PurgePointsFollowing( DateTime purgeTime ) => mPluginData.PurgePointsFollowing( purgeTime );

        /// <summary>
        /// The cast throws InvalidCastException for an item that is not a T. The non-generic
        /// enumerator below yields the raw items, unwrapped, unlike the indexers.
        /// </summary>
        public IEnumerator<T> GetEnumerator()
        {
            foreach ( var dp in mPluginData )
            {
                yield return (T)dp;
            }
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return mPluginData.GetEnumerator();
        }
    }

    internal class PluginBarDataPoint : DALLEDEX.Plugin.Chart.IBarDataPoint
    {
        private DALLEDEX.T4Chart.ChartData.IBarDataPoint mBar;

        /// <summary>
        /// A LiveBarDataPoint is passed through BarDataPoint.CreateBar, so this wrapper keeps that
        /// result instead of the live object; other bars are kept by reference.
        /// </summary>
        public PluginBarDataPoint( DALLEDEX.T4Chart.ChartData.IBarDataPoint bar )
        {
            if ( bar is LiveBarDataPoint )
            {
                this.mBar = DALLEDEX.T4Chart.ChartData.BarDataPoint.CreateBar( bar );
            }
            else
            {
                this.mBar = bar;
            }
        }

        public DateTime TradeDate => mBar.TradeDate;
        public DateTime Time => mBar.Time;
        public DateTime CloseTime => mBar.CloseTime;

        /// <summary>
        /// Converting double to decimal throws OverflowException for NaN, infinity or out-of-range
        /// values, so a bad price fails here when it is read.
        /// </summary>
        public decimal Open => (decimal)mBar.Open;
        public decimal High => (decimal)mBar.High;
        public decimal Low => (decimal)mBar.Low;
        public decimal Close => (decimal)mBar.Close;

        public int Volume => mBar.Volume;
        public int VolumeAtBid => mBar.VolumeAtBid;
        public int VolumeAtOffer => mBar.VolumeAtOffer;

        public int Trades => mBar.Trades;
        public int TradesAtBid => mBar.TradesAtBid;
        public int TradesAtOffer => mBar.TradesAtOffer;

        public bool IsLive => mBar.IsLive;
    }

    /// <summary>
    /// Copies a snapshot of barData upon construction, used to prevent the closure from being recalculated.
    /// </summary>
    internal class PluginBarDataSnapshot : IBarDataSeries
    {
        /// <summary>
        /// Filled only in the constructor and never changed afterwards, so Count and the indexer
        /// stay fixed.
        /// </summary>
        private List<PluginBarDataPoint> mBarData = new List<PluginBarDataPoint>();

        private PluginDataSnapshot<IMarketState> mMarketStates = new PluginDataSnapshot<IMarketState>();
        private PluginDataSnapshot<IMarketSettlement> mSettlements = new PluginDataSnapshot<IMarketSettlement>();
        private PluginDataSnapshot<ITradeDate> mTradeDates = new PluginDataSnapshot<ITradeDate>();

        /// <summary>
        /// Each source collection is enumerated once, and each item is wrapped. Later changes to
        /// the series, such as new bars or settlements, are not seen by this snapshot.
        /// </summary>
        public PluginBarDataSnapshot( DALLEDEX.T4Chart.ChartData.BarDataSeries series )
        {
            this.Market = new PluginMarketDefinition( series.Market );

            // The market's minimum increment is cast to decimal here, once, so it keeps the value
            // it had at snapshot time.
            this.PriceIncrement = (decimal)series.Market.MinPriceIncrement;

            // Bars are added in enumeration order, so index i here is the i-th bar of the series
            // when the snapshot was taken.
            foreach ( DALLEDEX.T4Chart.ChartData.IBarDataPoint bar in series )
            {
                mBarData.Add( new PluginBarDataPoint( bar ) );
            }

            foreach ( var mode in series.Modes )
            {
                mMarketStates.Items.Add( new PluginMarketState( mode ) );
            }

            foreach ( var sett in series.Settlements )
            {
                mSettlements.Items.Add( new PluginMarketSettlement( sett ) );
            }

            foreach ( var date in series.TradeDates )
            {
                mTradeDates.Items.Add( new PluginMarketTradeDate( date ) );
            }
        }

        public DALLEDEX.Plugin.Chart.IBarDataPoint this[ int index ] => mBarData[index];
        public int Count => mBarData.Count;

        public decimal PriceIncrement { get; }

        public IDataSeries<IMarketState> MarketStates => mMarketStates;
        public IDataSeries<IMarketSettlement> MarketSettlements => mSettlements;
        public IDataSeries<ITradeDate> TradeDates => mTradeDates;

        public DALLEDEX.Plugin.IMarket Market { get; }

        public IEnumerator<DALLEDEX.Plugin.Chart.IBarDataPoint> GetEnumerator()
        {
            return mBarData.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return mBarData.GetEnumerator();
        }
    }

    /// <summary>
    /// This is the datasource for our plugin studys
    /// </summary>
    internal class PluginDataPoint : IDataSourceValue, IDataPoint
    {
        /// <summary>
        /// A public, writable field. The Value and Time members read through it on every call, so
        /// replacing it changes what this wrapper reports.
        /// </summary>
        public DataPoint DataPoint;

        public static PluginDataPoint Of(DataPoint pluginDataPoint)
            => new PluginDataPoint( pluginDataPoint );

        public PluginDataPoint( DataPoint pluginDatapoint )
        {
            this.DataPoint = pluginDatapoint;
        }

        /// <summary>
        /// The explicit interface member returns the same double as Value, boxed as an object.
        /// </summary>
        object IDataSourceValue.Value => DataPoint.Value;
        public double Value => DataPoint.Value;
        public DateTime Time => DataPoint.Time;
    }

    internal class PluginDataSnapshot<T> : IDataSeries<T>
    {
        /// <summary>
        /// Writable only through this list. Callers holding the IDataSeries view have just Count,
        /// the indexer and enumeration.
        /// </summary>
        public List<T> Items { get; } = new List<T>();

        public int Count => Items.Count;

        public T this[int index] => Items[index];

        public System.Collections.Generic.IEnumerator<T> GetEnumerator()
        {
            return Items.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return Items.GetEnumerator();
        }
    }

    internal class PluginChartDataArgs : IChartDataArgs
    {
        DataLoadArgs Args { get; }

        public PluginChartDataArgs( DataLoadArgs args )
        {
            this.Args = args;
        }

        /// <summary>
        /// Only the interval kind is converted; the period is passed through separately below.
        /// </summary>
        public DALLEDEX.Plugin.BarInterval BarInterval => ToPluginInterval(Args.BarInterval.Interval);

        /// <summary>
        /// The plug-in SDK's interval of the same name; months and years are reported as weeks,
        /// Renko and Point and Figure bars as ticks.
        /// </summary>
        private static DALLEDEX.Plugin.BarInterval ToPluginInterval(ChartInterval interval)
        {
            DALLEDEX.Plugin.BarInterval result;
            // Matches by enum member name. For example, a chart interval named Minute becomes the
            // plug-in member named Minute, if one exists.
            if (Enum.TryParse(interval.ToString(), out result))
                return result;
            // When no name matches, the enum's numeric order decides. An interval ordered at or
            // after Week becomes Week, and any earlier one becomes Tick.
            return interval >= ChartInterval.Week ? DALLEDEX.Plugin.BarInterval.Week : DALLEDEX.Plugin.BarInterval.Tick;
        }
        /// <summary>
        /// The period is passed through unchanged, even when the interval above fell back to Week
        /// or Tick.
        /// </summary>
        public int BarPeriod => Args.BarInterval.Period;
    }
}
