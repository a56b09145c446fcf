/*
 * Supplies a chart with one BarDataSeries. In standalone mode it wraps a series handed in
 * directly; in managed mode it fetches the series lazily from a ChartDataManager, for a market and
 * load arguments, on the first read of Data. A managed series has its update and
 * subscription-check events hooked. The provider re-raises those updates through its own
 * DataSourceUpdated and answers the subscription checks. Dropping the series during a check clears
 * mBarData, so the next Data read fetches again, and Dispose unhooks the managed series and
 * silences further events.
 */
using System;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;

namespace DALLEDEX.T4Chart.DataProvider
{
    /// <summary>
    /// Implements the ISeriesDataProvider interface using a BarDataSeries
    /// </summary>
    internal class BarDataProvider : IDataProvider
    {
        // Private Members
        private ChartDataManager mDataMgr = null;
        /// <summary>
        /// Defaults to the empty market so Market is non-null in standalone mode, where no market
        /// is passed.
        /// </summary>
        private IMarket mMarket = EmptyMarket.Instance;
        private DataLoadArgs mArgs;
        private BarDataSeries mBarData = null;        
        /// <summary>
        /// True only for the series-wrapping constructor. It stops Data from fetching and Dispose
        /// from unhooking, since a standalone series is never hooked.
        /// </summary>
        private bool mIsStandalone;

        /// <summary>
        /// Guards Dispose against running twice and stops updates from being forwarded afterwards.
        /// </summary>
        private bool mIsDisposed = false;
        
        // Public Events
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        
        // Constructors
        public BarDataProvider(BarDataSeries bardata)
        {
            // Args are read from the series itself, so the series passed in must not be null.
            mBarData = bardata;
            mArgs = bardata.Args;
            mIsStandalone = true;
        }

        public BarDataProvider(ChartDataManager datamgr, IMarket market, DataLoadArgs args)
        {
            // The series is not fetched here; Data does that on its first read.
            mDataMgr = datamgr;
            mMarket = market;
            mArgs = args;
            mIsStandalone = false;
        }

        public void Dispose()
        {
            if (!mIsDisposed)
            {
                mIsDisposed = true;
                // Only a managed series was ever hooked, so a standalone one is left as it is.
                if (!mIsStandalone && mBarData != null)
                {
                    Tracing.Trace("BarDataProvider.Dispose(), Unsubscribing from data series: [{0}]", mBarData);
                    mBarData.CheckSubscription -= new EventHandler<CheckSubscriptionEventArgs>(mBarData_CheckSubscription);
                    mBarData.DataSourceUpdated -= new EventHandler<DataSeriesUpdatedEventArgs>(mBarData_DataSeriesUpdated);
                    mBarData = null;
                }
            }
        }
        
        // Public Properties
        public DataLoadArgs Args
        {
            get { return mArgs; }
        }
        
        public IMarket Market
        {
            get { return mMarket; }
        }
        
        public bool IsStandalone
        {
            get { return mIsStandalone; }
        }
        
        /// <summary>
        /// A convenience property to get a typed BarStats seried rather than the IDataSource Data property
        /// </summary>
        public BarDataSeries BarData
        {
            // Goes through Data, so reading this property can trigger the lazy fetch.
            get { return Data as BarDataSeries; }
        }
        
        // Public Methods
        public DataDefinition DataDefinition
        {
            get
            {
                // Uses the loaded series' definition when there is one, and otherwise the static
                // bar definition, without triggering a fetch.
                if (mBarData != null)
                    return mBarData.DataDefinition;

                return BarDataSeries.DataDef;
            }
        }

        public IDataSource Data
        {
            get
            {
                // A standalone provider never fetches, and a managed one reuses the series it
                // already holds.
                if (mIsStandalone || mBarData != null)
                    return mBarData;

                if (mDataMgr != null)
                {
                    mBarData = mDataMgr.GetBarSeries(mMarket, mArgs);
                    if (mBarData != null)
                    {
                        // The events are hooked only here, so only a managed series ever reaches
                        // the handlers below.
                        mBarData.CheckSubscription += new EventHandler<CheckSubscriptionEventArgs>(mBarData_CheckSubscription);
                        mBarData.DataSourceUpdated += new EventHandler<DataSeriesUpdatedEventArgs>(mBarData_DataSeriesUpdated);
                        Tracing.InfoTrace("BarDataProvider.get_Data(), New BarDataSeries: [{0}]", mBarData);

                        // Force a data source updated event now, as the data has been updated regardless
                        // of whether or not we know about it.
                        mBarData_DataSeriesUpdated(mBarData, DataSeriesUpdatedEventArgs.Empty);
                    }
                }


                // When the manager has nothing yet, a new empty series with an unknown source is
                // returned each time and not kept, so the next read asks the manager again.
                if (mBarData == null)
                    return new BarDataSeries(mMarket, mArgs, DataSource.Unknown);
                return mBarData;
            }
        }

        // Private / Internal Methods
        private void OnDataSourceUpdated(object sender, DataSeriesUpdatedEventArgs e)
        {
            // Nothing is raised after Dispose. An exception from a subscriber is logged and
            // swallowed, so it does not propagate back into the series raising the update.
            if (!mIsDisposed && DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(sender, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("BarDataProvider.DataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        private void mBarData_DataSeriesUpdated(object sender, DataSeriesUpdatedEventArgs e)
        {
            OnDataSourceUpdated(sender, e);
        }

        private void mBarData_CheckSubscription(object sender, CheckSubscriptionEventArgs e)
        {
            BarDataSeries senderBarData = sender as BarDataSeries;
            // Four cases are checked in order. A sender from another generation than the held
            // series drops it, and an expected unsubscribe also drops it. A disposed or empty
            // provider answers unsubscribed, and otherwise it answers subscribed.
            if (senderBarData != null && mBarData != null && senderBarData.GenerationID != mBarData.GenerationID)
            {
                // This should never happen, but we need to handle it gracefully anyway.
                e.Subscription = DataSeriesSubscriptionType.Unsubscribed;
                Tracing.ErrorTrace("BarDataProvider.mBarData_CheckSubscription(), CheckSubscription for wrong data series. Dropping current subscription to attempt a graceful recovery.\r\n\r\n" +
                    "     Sender: {0}\r\n     Expected: {1}", senderBarData, mBarData);

                mBarData.CheckSubscription -= new EventHandler<CheckSubscriptionEventArgs>(mBarData_CheckSubscription);
                mBarData.DataSourceUpdated -= new EventHandler<DataSeriesUpdatedEventArgs>(mBarData_DataSeriesUpdated);
                // Clearing the field means the next Data read fetches a fresh series from the
                // manager.
                mBarData = null;

                // Also, force a DataSourceUpdated event to make the grid see the change immediately, rather than
                // waiting for weird happenstance to occur.
                OnDataSourceUpdated(sender, new DataSeriesUpdatedEventArgs(DataSeriesUpdateType.Cleared, TimeRange.Empty, DateRange.Empty));
            }
            else if (e.ExpectedSubscription == DataSeriesSubscriptionType.Unsubscribed)
            {
                Tracing.InfoTrace("BarDataProvider.mBarData_CheckSubscription(), Unsubscribing BarDataSeries: [{0}]", mBarData);
                mBarData.CheckSubscription -= new EventHandler<CheckSubscriptionEventArgs>(mBarData_CheckSubscription);
                mBarData.DataSourceUpdated -= new EventHandler<DataSeriesUpdatedEventArgs>(mBarData_DataSeriesUpdated);
                mBarData = null;

                // Also, force a DataSourceUpdated event to make the grid see the change immediately, rather than
                // waiting for weird happenstance to occur.
                OnDataSourceUpdated(sender, new DataSeriesUpdatedEventArgs(DataSeriesUpdateType.Cleared, TimeRange.Empty, DateRange.Empty));
            }
            else if (mIsDisposed || mBarData == null)
            {
                // The args start unsubscribed and only accept Subscribed, so this leaves this
                // handler's answer as unsubscribed.
                e.Subscription = DataSeriesSubscriptionType.Unsubscribed;
            }
            else
            {
                // One handler voting subscribed fixes the answer for the whole event, since the
                // setter ignores later Unsubscribed values.
                e.Subscription = DataSeriesSubscriptionType.Subscribed;
            }
        }
    }
}
