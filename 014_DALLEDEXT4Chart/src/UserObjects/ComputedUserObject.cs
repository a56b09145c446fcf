/*
 * Base class for drawing tools whose output is computed from the chart's bar data. It owns a
 * BarDataProvider built from the chart data manager, the market resolved from Market and the
 * chart's DataLoadArgs, and it listens to that provider's DataSourceUpdated event. Live-trade
 * updates go to Update, and all other updates go to the abstract OnRecompute that subclasses
 * implement. The BarDataProvider getter builds the provider on first use and rebuilds it when the
 * chart's market or load args stop matching its data, so subclasses should read data through
 * BarDataProvider or BarData rather than the field.
 */
using DALLEDEX.T4Chart.Studies;

namespace DALLEDEX.T4Chart.UserObjects;

/// <summary>
///     Abstract implementation of a standard user drawing tool.
/// </summary>
internal abstract class ComputedUserObject : UserObject, IComputed
{
    private DataProvider.BarDataProvider mDataProvider;

    /// <summary>
    /// Only the ReCompute value changes routing in mDataProvider_DataSeriesUpdated: while it holds
    /// ReCompute, live trades trigger OnRecompute instead of Update.
    /// </summary>
    private StudyUpdateType mUpdateRequired = StudyUpdateType.None;

    public ComputedUserObject()
    {
    }

    /// <summary>
    ///     Instantiate a new computed user object.
    /// </summary>
    public ComputedUserObject(ChartPanel panel, StudyMarket market, AnchorPoint startpt, AnchorPoint endpt,
        IObjectHandle handle)
        : base(panel, market, startpt, endpt, handle)
    {
        // Without a panel the provider stays null here, and the BarDataProvider getter creates it
        // on first access.
        if (Panel != null)
        {
            mDataProvider = new DataProvider.BarDataProvider(Panel.Chart.ChartDataManager,
                Panel.Chart.GetMarket(Market), Args);

            mDataProvider.DataSourceUpdated += mDataProvider_DataSeriesUpdated;
        }
    }

    /// <summary>
    ///     Instantiate a new computed user object.
    /// </summary>
    public ComputedUserObject(ChartPanel panel, StudyMarket market, AnchorPoint[] points, IObjectHandle handle)
        : base(panel, market, points, handle)
    {
        if (Panel != null)
        {
            mDataProvider = new DataProvider.BarDataProvider(Panel.Chart.ChartDataManager,
                Panel.Chart.GetMarket(Market), Args);

            mDataProvider.DataSourceUpdated += mDataProvider_DataSeriesUpdated;
        }
    }

    /// <summary>
    ///     Clean up the user object.
    /// </summary>
    public override void Dispose()
    {
        base.Dispose();
        // The event is unhooked and the provider itself is disposed.
        if (mDataProvider != null)
        {
            mDataProvider.DataSourceUpdated -= mDataProvider_DataSeriesUpdated;
            mDataProvider.Dispose();
            mDataProvider = null;
        }
    }

    public MarketData.IMarket GetMarket()
    {
        return Panel.Chart.GetMarket(Market);
    }

    public DataLoadArgs Args => Panel.Chart.DataLoadArgs;

    protected internal DataProvider.BarDataProvider BarDataProvider
    {
        get
        {
            // A disposed object gets null, so the getter never builds a new provider after
            // Dispose; BarData then falls back to an empty series.
            if (IsDisposed)
            {
                return null;
            }

            if (mDataProvider == null)
            {
                mDataProvider = new DataProvider.BarDataProvider(Chart.ChartDataManager,
                    Panel.Chart.GetMarket(Market), Args);

                mDataProvider.DataSourceUpdated += mDataProvider_DataSeriesUpdated;
            }
            else if (!mDataProvider.IsStandalone)
            {
                // If the market or the data load args don't match, need a new data provider
                var barData = mDataProvider.BarData;
                // A standalone provider is kept as it is. Any other provider is replaced when it
                // has no data yet, when its market ID differs from the chart's current market for
                // Market, or when its load args are not equal to the chart's.
                if (barData == null || barData.Market.MarketID != Panel.Chart.GetMarket(Market).MarketID ||
                    !barData.Args.Equals(Args))
                {
                    // The old provider is unhooked and disposed before the replacement subscribes,
                    // so the field's provider is the only one left wired to this handler.
                    mDataProvider.DataSourceUpdated -= mDataProvider_DataSeriesUpdated;
                    mDataProvider.Dispose();
                    mDataProvider = null;

                    mDataProvider = new DataProvider.BarDataProvider(Chart.ChartDataManager,
                        Panel.Chart.GetMarket(Market), Args);

                    mDataProvider.DataSourceUpdated += mDataProvider_DataSeriesUpdated;
                }
            }

            return mDataProvider;
        }
    }

    protected ChartData.BarDataSeries BarData
    {
        get
        {
            var dAS = BarDataProvider;
            if (dAS == null)
            {
                // With no provider, an empty series for the chart's market and load args, marked
                // DataSource.Unknown, is returned instead of null.
                return new ChartData.BarDataSeries(Panel.Chart.GetMarket(Market), Panel.Chart.DataLoadArgs,
                    DataSource.Unknown);
            }

            var result = dAS.BarData;

            return result;
        }
    }

    private void mDataProvider_DataSeriesUpdated(object sender, DataProvider.DataSeriesUpdatedEventArgs e)
    {
        // Only NewLiveTrades takes the incremental Update path, and only while no full recompute
        // is pending; every other update type goes to OnRecompute.
        if (e.UpdateType == DataProvider.DataSeriesUpdateType.NewLiveTrades &&
            !(mUpdateRequired == StudyUpdateType.ReCompute))
        {
            Update();
        }
        else
        {
            OnRecompute();
        }
    }

    public virtual bool NeedsAdditionalData()
    {
        return false;
    }

    /// <summary>
    /// Runs the subclass computation directly and does not check or rebuild the provider first.
    /// </summary>
    public void Recompute()
    {
        OnRecompute();
    }

    protected abstract void OnRecompute();
}
