/*
 * Presents a base data source as a band. Each base point becomes a BandValue whose top and bottom
 * lie above and below a base field value. The offset is either a multiple of a band field, read
 * from the same point or from a second source at the same time, or a fixed distance. Navigation,
 * counts, ranges and enumeration are delegated to the base source, and each returned point is
 * converted on the way out. Update and subscription-check events from the underlying sources are
 * re-raised with the wrapper as sender, and the wrapper also serves as its own data provider with
 * TOP and BOT fields.
 */
using System;
using System.Collections;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.Studies.Plugin;

namespace DALLEDEX.T4Chart.DataProvider.Specialized
{
    /// <summary>
    /// Implements the IDataSource and IDataSourceValue interfaces to return a Band
    /// </summary>
    internal class BandDataSourceWrapper : IDataSource, IEnumerable, IDisposable, IDataProvider
    {
        #region Internal BandValue type definition
        /// <summary>
        /// One band point. Value reports the top line, while the interface's Value returns the
        /// BandValue itself, so field readers can reach both lines.
        /// </summary>
        public class BandValue : IDataSourceValue, IDataPoint
        {
            // Members / Constructor
            private readonly DateTime mTime;
            public readonly double TopValue;
            public readonly double BottomValue;
            public BandValue(DateTime time, double top, double bottom)
            {
                mTime = time;
                TopValue = top;
                BottomValue = bottom;
            }

            // Public Interface
            public double Value
            {
                get { return TopValue; }
            }

            public DateTime Time
            {
                get { return mTime; }
            }

            object IDataSourceValue.Value
            {
                get { return this; }
            }

        }
        #endregion

        #region BandDataSourceEnumerator type definition
        /// <summary>
        /// Adapts the base source's enumerator, converting each item into a new BandValue every
        /// time Current is read.
        /// </summary>
        private class BandDataSourceEnumerator : IEnumerator
        {
            private BandDataSourceWrapper mOwner;
            private IEnumerator mEnumerator;

            public BandDataSourceEnumerator(BandDataSourceWrapper owner, IEnumerator enumerator)
            {
                mOwner = owner;
                mEnumerator = enumerator;
            }

            public object Current
            {
                get
                {
                    // NOTE: Can't use ?? here because enumeration values come back as DataPoint objects 
                    // and not IDataSourceObjects, which causes a compilation error (cannot determine
                    // result of type);
                    IDataSourceValue dsval = mEnumerator.Current as IDataSourceValue;
                    // An item that is not an IDataSourceValue becomes null here, and GetBandValue
                    // turns that into a null band point.
                    return mOwner.GetBandValue(dsval);
                }
            }

            public bool MoveNext()
            {
                return mEnumerator.MoveNext();
            }

            public void Reset()
            {
                mEnumerator.Reset();
            }
        }
        #endregion

        // Members
        private IDataSource mBaseSource;
        private DataField mBaseField;
        /// <summary>
        /// Null unless the two-source constructor was used; in that case the band field is read
        /// from this source at the base point's time.
        /// </summary>
        private IDataSource mBandSource;
        private DataField mBandField;
        /// <summary>
        /// Scales the band field's value, and it is 0 in the fixed-distance mode.
        /// </summary>
        private double mMultiplier;
        /// <summary>
        /// Used only when there is no band field.
        /// </summary>
        private double mFixedDist = 0;
        private bool mIsTickPrice;
        private bool mIsDisposed = false;
        /// <summary>
        /// Built on first use by DataDefinition and then kept.
        /// </summary>
        private DataDefinition DD;

        // Constructors
        public BandDataSourceWrapper(IDataSource src, DataField basefield, DataField bandfield, double multiplier, bool istickprice)
        {
            // Single-source mode: the band field is read from the same base point as the base
            // field.
            mBaseSource = src;
            mBaseField = basefield;
            mBandSource = null;
            mBandField = bandfield;
            mMultiplier = multiplier;
            mIsTickPrice = istickprice;
            
            // The wrapper stays hooked to the source until Dispose.
            mBaseSource.DataSourceUpdated += new EventHandler<DataSeriesUpdatedEventArgs>(mSource_DataSourceUpdated);
            mBaseSource.CheckSubscription += new EventHandler<CheckSubscriptionEventArgs>(mSource_OnCheckSubscription);
        }

        public BandDataSourceWrapper(IDataSource baseSrc, DataField basefield, IDataSource bandSrc, DataField bandfield, double multiplier, bool istickprice)
        {
            mBaseSource = baseSrc;
            mBaseField = basefield;
            mBandSource = bandSrc;
            mBandField = bandfield;
            mMultiplier = multiplier;
            mIsTickPrice = istickprice;

            mBaseSource.DataSourceUpdated += new EventHandler<DataSeriesUpdatedEventArgs>(mSource_DataSourceUpdated);
            mBaseSource.CheckSubscription += new EventHandler<CheckSubscriptionEventArgs>(mSource_OnCheckSubscription);
            // Both sources are hooked, so updates from either one are re-raised by the wrapper.
            mBandSource.DataSourceUpdated += new EventHandler<DataSeriesUpdatedEventArgs>(mSource_DataSourceUpdated);
            mBandSource.CheckSubscription += new EventHandler<CheckSubscriptionEventArgs>(mSource_OnCheckSubscription);
        }

        public BandDataSourceWrapper(IDataSource src, DataField basefield, double fixeddist, bool istickprice)
        {
            mBaseSource = src;
            mBaseField = basefield;
            mBandSource = null;
            mBandField = null;
            // Fixed-distance mode: the top and bottom lines sit fixeddist above and below the base
            // value.
            mFixedDist = fixeddist;
            mMultiplier = 0;
            mIsTickPrice = istickprice;

            mBaseSource.DataSourceUpdated += new EventHandler<DataSeriesUpdatedEventArgs>(mSource_DataSourceUpdated);
            mBaseSource.CheckSubscription += new EventHandler<CheckSubscriptionEventArgs>(mSource_OnCheckSubscription);
        }

        public void Dispose()
        {
            // Runs once, and the band source is only unhooked when one was given.
            if (!mIsDisposed)
            {
                mIsDisposed = true;
                mBaseSource.DataSourceUpdated -= new EventHandler<DataSeriesUpdatedEventArgs>(mSource_DataSourceUpdated);
                mBaseSource.CheckSubscription -= new EventHandler<CheckSubscriptionEventArgs>(mSource_OnCheckSubscription);
                if (mBandSource != null)
                {
                    mBandSource.DataSourceUpdated -= new EventHandler<DataSeriesUpdatedEventArgs>(mSource_DataSourceUpdated);
                    mBandSource.CheckSubscription -= new EventHandler<CheckSubscriptionEventArgs>(mSource_OnCheckSubscription);
                }
            }
        }

        // Private / Internal Methods
        private void mSource_DataSourceUpdated(object sender, DataSeriesUpdatedEventArgs e)
        {
            // Re-raises the update with the wrapper as sender and the original arguments; nothing
            // is raised after Dispose.
            if (!mIsDisposed && DataSourceUpdated != null)
            {
                DataSourceUpdated(this, e);
            }
        }

        private void mSource_OnCheckSubscription(object sender, CheckSubscriptionEventArgs e)
        {
            if (CheckSubscription != null)
            {
                // The same args object is passed on, so a subscriber of the wrapper that answers
                // Subscribed also answers the underlying source's check.
                CheckSubscription(this, e);
            }
        }

        /// <summary>
        /// Returns the subscription state of the underlying data source (i.e. whether it's being watched for state changes by an external component)
        /// </summary>
        /// <returns></returns>
        public DataSeriesSubscriptionType GetSubscriptionState()
        {
            // Asks the wrapper's subscribers while expecting a subscribed answer. Because the args
            // accept only Subscribed, any single handler saying so decides the result. With no
            // handlers, or when a handler throws (even after another handler voted subscribed),
            // the answer is Unsubscribed.
            if (CheckSubscription != null)
            {
                try
                {
                    CheckSubscriptionEventArgs args = new CheckSubscriptionEventArgs(this, DataSeriesSubscriptionType.Subscribed);
                    CheckSubscription(this, args);
                    return args.Subscription;
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("BandDataSourceWrapper.GetSubscriptionState(), [{0}], Event handler caused an unhandled exception to be thrown: {1}", this, ex);
                }
            }

            return DataSeriesSubscriptionType.Unsubscribed;
        }

        #region IDataSource & IEnumerable members

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        public event EventHandler<CheckSubscriptionEventArgs> CheckSubscription;

        public int Count
        {
            // Count and TimeRange are the base source's, since each base point maps to one band
            // point.
            get { return mBaseSource.Count; }
        }

        public IDataSourceValue this[int index]
        {
            get
            {
                // A null base point gives a null band point.
                IDataSourceValue bandbase = mBaseSource[index];
                return GetBandValue(bandbase);
            }
        }

        public IDataSourceValue this[DateTime dt]
        {
            get
            {
                IDataSourceValue bandbase = mBaseSource[dt];
                return GetBandValue(bandbase);
            }
        }

        public TimeRange TimeRange
        {
            get { return mBaseSource.TimeRange; }
        }

        public IDataSourceValue GetFirstItem()
        {
            IDataSourceValue dsval = mBaseSource.GetFirstItem();
            return GetBandValue(dsval);
        }

        public IDataSourceValue GetLastItem()
        {
            IDataSourceValue dsval = mBaseSource.GetLastItem();
            return GetBandValue(dsval);
        }

        public IDataSourceValue GetNextItem(DateTime dt)
        {
            IDataSourceValue dsval = mBaseSource.GetNextItem(dt);
            return GetBandValue(dsval);
        }

        public IDataSourceValue GetPreceedingItem(DateTime dt)
        {
            IDataSourceValue dsval = mBaseSource.GetPreceedingItem(dt);
            return GetBandValue(dsval);
        }

        public IDataSourceValue GetNearestItem(DateTime dt)
        {
            IDataSourceValue dsval = mBaseSource.GetNearestItem(dt);
            return GetBandValue(dsval);
        }

        public IEnumerable GetPointsBetween(TimeRange range, RangeType rangetype)
        {
            // Conversion is lazy: each point is turned into a band value only as the range is
            // enumerated.
            return new ChartData.DataPointRange(new BandDataSourceEnumerator(this, mBaseSource.GetPointsBetween(range, rangetype).GetEnumerator()));
        }

        public void PurgePointsFollowing(DateTime purgeTime)
        {
            // Only the base source is purged; the band source is left untouched.
            mBaseSource.PurgePointsFollowing(purgeTime);
            return;
        }

        /// <summary>
        /// With a band field, a base of 100, a band value of 2 and a multiplier of 1.5 give a top
        /// of 103 and a bottom of 97. With a fixed distance of 0.25, a base of 100 gives 100.25 and
        /// 99.75. Both fields must yield a boxed double, which DataField produces for int, float,
        /// decimal, Price and double results.
        /// </summary>
        private BandValue GetBandValue(IDataSourceValue dsval)
        {
            if (dsval != null)
            {
                IDataSourceValue bandval;
                // The second source is looked up by the base point's time.
                if (mBandSource != null)
                    bandval = mBandSource[dsval.Time];
                else
                    bandval = dsval;

                if (mBandField != null)
                {
                    double basev = (double)mBaseField.GetFieldValue(dsval);
                    double bandv = (double)mBandField.GetFieldValue(bandval);
                    BandValue val = new BandValue(dsval.Time, (basev + (mMultiplier * bandv)), (basev - (mMultiplier * bandv)));
                    return val;
                }
                else
                {
                    double basev = (double)mBaseField.GetFieldValue(dsval);
                    BandValue val = new BandValue(dsval.Time, (basev + mFixedDist), (basev - mFixedDist));
                    return val;
                }
            }
            return null;
        }

        public IEnumerator GetEnumerator()
        {
            return new BandDataSourceEnumerator(this, mBaseSource.GetEnumerator());
        }

        #endregion

        #region IDataProvider members

        public DataDefinition DataDefinition
        {
            get
            {
                // Built once, so the tick-price flag is captured at the first read.
                if (DD == null)
                {
                    DD = new DataDefinition("$Band", typeof(BandValue));
                    // Both fields are marked primary, and the definition keeps the last one added,
                    // so BOT ends up as PrimaryField.
                    DD.AddDataField(new DataField<BandValue, double>("TOP", (v) => v.TopValue, true, "", mIsTickPrice));
                    DD.AddDataField(new DataField<BandValue, double>("BOT", (v) => v.BottomValue, true, "", mIsTickPrice));
                }
                
                return DD;
            }
        }

        public IDataSource Data
        {
            // The wrapper is its own data, so the provider and the source are the same object.
            get { return this; }
        }

        #endregion
    }
}
