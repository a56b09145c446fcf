using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using System.Reflection;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.DataProvider;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Defines an abtract base class for a study used in a chart
    /// </summary>
    internal abstract class Study : IStudy, IDisposable, IComputed
    {
        #region private data members
        
        private string                  mId;
        private string                  mCustomLabel                = string.Empty;
        private readonly ProxyMarket    mMarket;
        private ChartPanel              mPanel;
        private BarInterval             mInterval;
        private BarDataProvider         mDataProvider               = null;
        private List<IObjectRegion>     mObjectRegions              = new List<IObjectRegion>();
        private StudyUpdateType         mUpdateRequired             = StudyUpdateType.None;
		private bool					mIsDisposed 				= false;
        #endregion


        /* construction */    
        #region constructor/destuctor
        
        public event EventHandler<DataSeriesUpdatedEventArgs> UnderlyingDataUpdated;
        
        /// <summary>
        /// constructs a study tied to a chart panel
        /// </summary>
        /// <param name="panel">host chart panel</param>
        /// <param name="market">market</param>
        /// <param name="defaultLabel">default study instance lable</param>
        /// <param name="interval">bar interval</param>
        protected Study (ChartPanel panel, BarInterval interval, IMarket market, string restoreID, string defaultLabel)
            : base ()
        {
			// Used only as the tag on the trace written when the market is not already a
			// ProxyMarket.
			const string FUNC = "Study.Study()";
			
			// A restore ID keeps the identity of a study reloaded from saved settings; otherwise
			// each instance gets a fresh GUID, so two new studies never share an ID.
			if (!string.IsNullOrEmpty (restoreID))
				mId = restoreID;
			else mId = Guid.NewGuid ().ToString ();
			
			mCustomLabel = defaultLabel;
			mPanel		= panel;
			mInterval 	= interval;
			
			// The study always subscribes to events on a ProxyMarket, so any other IMarket is
			// wrapped in one and the mismatch is traced. A null market leaves mMarket null, and
			// the event hookup below then throws.
			mMarket = market as ProxyMarket;
			if (mMarket == null && market != null)
			{
				mMarket = new ProxyMarket ();
				mMarket.Market = market;
				Tracing.ErrorTrace("{0}, Market passed is of type [{1}], was expecting a ProxyMarket wrapper.", 
				                     new object [] { FUNC, market.GetType().Name });
			}
			mMarket.MarketChanged += mMarket_MarketChanged;
			mMarket.MarketReady += mMarket_MarketReady;
			
			// Without a panel there is no chart to reach a ChartDataManager through, so no
			// provider is made here; the BarDataProvider property builds one later on demand.
			if (mPanel != null)
			{
				mDataProvider = new BarDataProvider (mPanel.Chart.ChartDataManager, mMarket, Args);
				mDataProvider.DataSourceUpdated += mDataProvider_DataSeriesUpdated;
			}
			
			// DefaultPosition is abstract and is read here from the base constructor, before the
			// derived constructor has run, so overrides must not depend on derived fields.
			if (mPanel != null && this.DefaultPosition == StudyPosition.Separate)
			{
				// Suppress the time scale for any panel that has a separate, 
				// oscillator-type, study in it.
				panel.DisplayTimeScale = false;
			}
        }

        /// <summary>
        /// constructs a study from studies repository
        /// </summary>
        protected Study (BarDataSeries series)
        {
            // A repository study has no panel and is bound directly to one series, so its provider
            // is standalone and the Args checks in BarDataProvider skip it.
            mId = Guid.NewGuid().ToString();
            mPanel = null;
            mInterval = series.Args.BarInterval;
            mMarket = new ProxyMarket ();
            mDataProvider = new BarDataProvider (series);
			mDataProvider.DataSourceUpdated += mDataProvider_DataSeriesUpdated;
        }
        
        /// <summary>
        /// Dispose of study
        /// </summary>
        public virtual void Dispose ()
        {
        	// Repeat calls are no-ops. After disposal BarDataProvider returns null, so BarData
        	// falls back to an empty series instead of rebuilding a provider.
        	if (!mIsDisposed)
        	{
		        mIsDisposed = true;
		        if (mDataProvider != null)
		        {
		        	// Unhook before disposing so a late notification from the old provider cannot
		        	// mark this study for update.
		        	mDataProvider.DataSourceUpdated -= mDataProvider_DataSeriesUpdated;
		        	mDataProvider.Dispose ();
		        	mDataProvider = null;
		        }
        	}
        }        
        #endregion
        
        /// <summary>
        /// A market change drops the provider and cached hit regions before derived classes react,
        /// so they never see data for the old market.
        /// </summary>
        void mMarket_MarketChanged (object sender, EventArgs e)
        {
			ResetStudy ();	// Clear any data that may have been cached in the provider, etc.
			OnMarketChanged ();
        }
        
        void mMarket_MarketReady (object sender, EventArgs e)
        {
            ResetStudy ();  // Clear any data that may have been cached in the provider, etc.
            OnMarketChanged ();
        }
        
        /// <summary>
        /// A pending ReCompute is never downgraded. If live trades arrive after a history reload,
        /// the flag stays ReCompute until UpdateStudy or RecomputeStudy clears it back to None.
        /// </summary>
        void mDataProvider_DataSeriesUpdated (object sender, DataSeriesUpdatedEventArgs e)
        {
			// Any and all updates notifications will require a recompute
			// in some form or other.
			// If the last update notification indicates that all that happened 
			// was live data came in, then we can simply update the study, 
			// otherwise we will need to recompute.
            if (e.UpdateType == DataSeriesUpdateType.NewLiveTrades &&
            	this.mUpdateRequired != StudyUpdateType.ReCompute)
            	this.mUpdateRequired = StudyUpdateType.Update;
            else this.mUpdateRequired = StudyUpdateType.ReCompute;
            
			// Notify interested parties
			try
			{
	            // Listener exceptions are traced and swallowed so that the provider's notification
	            // loop keeps running.
	            if (this.UnderlyingDataUpdated != null)
	            	this.UnderlyingDataUpdated(this, e);
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("Study.mDataProvider_DataSeriesUpdated(), Event handler raised an unhandled exception: {0}", ex);
			}
        }
        
        /// <summary>
        /// public method to force recomputation
        /// of study parameters
        /// </summary>
        public void Recompute ()
        {
            // This only sets the flag; the work happens on the next UpdateStudy call.
            MarkNeedsRecompute ();
        }
        
        public virtual StudyUpdateType UpdateRequired
        {
        	get { return mUpdateRequired; }
        }
		
        #region public accessors
        
        /// <summary>
        /// Host chart panel
        /// </summary>
        /// <value>
        /// hosting <c>ChartPanel</c>
        /// </value>
        /// <remarks>
        /// returns the panel hosting this study.
        /// </remarks>
        [PropertyConfigAttribute.RecurseAttribute (false)]
        public ChartPanel Panel
        {
            get { return mPanel; }
        }


        /// <summary>
        /// Get host market
        /// </summary>
        /// <value>
        /// market associated with this study
        /// </value>
        public IMarket Market
        {
            get { return mMarket; }
        }


        /// <summary>
        /// Get host chart
        /// </summary>
        /// <value>
        /// chart associated with this study
        /// </value>
        public TradeChart Chart
        {
            get {
                if (mPanel != null)
                    return mPanel.Chart;
                else return null;
            }
        }
        
        /// <summary>
        /// Gets/sets the instance label of this study, this is the instance label displayed in 
        /// the chart and should have the parameters of the study.
        /// <example>20 Simple Moving Average</example>
        /// </summary>
        /// <value>
        /// The description/caption of this study instance
        /// </value>
        public string CustomLabel
        {
            get { return mCustomLabel; }
            set { mCustomLabel = value; }
        }

        /// <summary>
        /// identifier of the study
        /// </summary>
        public abstract string Id { get; }

        /// <summary>
        /// name of study as added to chart
        /// </summary>
        public abstract string StudyName { get; }

        /// <summary>
        /// default position of study in chart
        /// </summary>
        public abstract StudyPosition DefaultPosition { get; }

        public void SetInterval(BarInterval intvl)
        {
            mInterval = intvl;
        }
        #endregion

        /* study utilities */
        #region public study utilities

        public abstract   IValueScale    CreateValueScale    ();
        public abstract   Range<Double>  GetScaleValueRange  (TimeRange range);
        public abstract   TimeRange      GetTimeRange        ();

        /// <summary>
        /// clear and restart a study
        /// from its initial state
        /// </summary>
        public void ResetStudy ()
        {
            // The provider is disposed without unhooking its event, and a new one is created
            // lazily by the BarDataProvider property with the current market and Args.
            if (mDataProvider != null)
            {
                mDataProvider.Dispose();
                mDataProvider = null;
            }
            // Hit regions belong to the last paint; they are cleared so HitTest cannot match
            // shapes drawn from discarded data.
            mObjectRegions.Clear ();
            OnResetStudy ();
        }

        /// <summary>
        /// Update study with new input data
        /// </summary>
        public void UpdateStudy ()
        {
			// UpdateStudy is the single entry point: ReCompute goes to a full pass, and both None
			// and Update go to the light incremental OnUpdateStudy.
			if (UpdateRequired == StudyUpdateType.ReCompute)
			{
				RecomputeStudy ();
			}
			else
			{
				try
				{
		            OnUpdateStudy ();
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace ("Study.UpdateStudy(), Error: {0}", ex);
				}
				finally
				{
					// The flag is cleared even if the derived update throws, so a failing study is
					// not retried on every call until new data marks it again.
					mUpdateRequired = StudyUpdateType.None;
				}
			}
        }
		
		/// <summary>
		/// Recomputes the study
		/// </summary>
		public void RecomputeStudy ()
		{
			try
			{
				OnRecomputeStudy ();
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace ("Study.RecomputeStudy(), Error: {0}", ex);
			}
			finally
			{
				// The flag is cleared here too, so a failed recompute is only redone after another
				// data notification or MarkNeedsRecompute.
				mUpdateRequired = StudyUpdateType.None;
			}
		}

        /// <summary>
        /// preceeding intervals
        /// required in input data buffer
        /// to perform correct study computation
        /// </summary>
        public abstract int PreceedingIntervals { get; }
        
        #endregion


        /* paint routines */
        #region paint

        /// <summary>
        /// Paint study values
        /// </summary>
        /// <param name="p">paint arguments</param>
        public abstract void Paint (PaintArgs p);
        #endregion


        /* utilities */
        #region implementation specific utilities

        /// <summary>
        /// reset
        /// resets some abstract data and calls abstract function to let derived class restart computation
        /// </summary>
        protected abstract void OnResetStudy ();
        /// <summary>
        /// update
        /// get chart data and call abstract function to let derived class update computation
        /// </summary>
        protected abstract void OnUpdateStudy ();
        /// <summary>
        /// recompute
        /// Recalculate the data for the entire chart.
        /// This is necessary if the configuration of the study
        /// changes.
        /// </summary>
        protected abstract void OnRecomputeStudy();
        
        
        /// <summary>
        /// Unique instance identifier
        /// </summary>
        protected string UniqueId { get { return mId; } }
        protected void MarkNeedsRecompute ()
        {
            this.mUpdateRequired = StudyUpdateType.ReCompute;
        }

        /// <summary>
        /// Lazily builds or rebuilds the provider. When this study is not disposed, the result is
        /// never null; after disposal it is always null.
        /// </summary>
        protected internal BarDataProvider BarDataProvider
        {
        	get
        	{
        		if (!this.mIsDisposed)
        		{
            		// If for some reason the data provider object is no longer available,
        			// create a new one.  THen, just in case the chart properties changed
        			// underneath us, recheck if the one we are using is still appropriate.
		            if (this.mDataProvider == null)
		            {
		                // Chart is null for a study with no panel, so a panel-less study whose
		                // provider was reset throws here.
		                mDataProvider = new BarDataProvider (Chart.ChartDataManager, Market, Args);
		                mDataProvider.DataSourceUpdated += mDataProvider_DataSeriesUpdated;
		            }
		            else if (!this.mDataProvider.IsStandalone)
		            {
		            	// The Args might have changed under from underneath us,
		            	// we need to check that anyway, if they do, then create
		            	// a new provider.
		            	BarDataSeries dataSeries = mDataProvider.BarData;
		            	// A cached provider is replaced when it has no series, follows another
		            	// market, or was loaded with Args that no longer match, for example after
		            	// the chart interval or chart type changed.
		            	// (Reading the series can start its loader, whose market raises MarketReady:
		            	// the study is then reset and its provider gone; a new one is made below.)
		            	if (this.mDataProvider != null &&
		            	    ((null == dataSeries || dataSeries.Market.MarketID != mMarket.MarketID) ||
		            	    !dataSeries.Args.Equals (this.Args)))
		            	{
			            	this.mDataProvider.DataSourceUpdated -= mDataProvider_DataSeriesUpdated;
		            		this.mDataProvider.Dispose ();
		            		this.mDataProvider = null;
		            		
			            	mDataProvider = new BarDataProvider (Chart.ChartDataManager, Market, Args);
			               	mDataProvider.DataSourceUpdated += mDataProvider_DataSeriesUpdated;
		            	}
		            }
				return mDataProvider ?? BarDataProvider;
        		}
        		else return null;
        	}
        }

        #endregion

        protected string GetMarketDescription()
        {
			return Market.Description;
        }
        
        #region helpers
        protected string GetFormattedPrice(double tickprice)
        {
            return Market.PriceToDisplay(tickprice);
        }

        protected string GetFormattedPrice(Price price)
        {
            return Price.ToDisplay(Market, price.RoundToNearest(Market));
        }

        protected void OnConfigChanged()
        {
            if (mPanel != null && mPanel.Chart != null)
                mPanel.Chart.OnChartConfigChanged();
        }

        protected void ClearHitCache ()
        {
        	mObjectRegions.Clear ();
        }

        #endregion

        public void RegisterObjectRegion(IObjectRegion reg)
        {
            mObjectRegions.Add(reg);
        }

        #region data helpers

        /// <summary>
        /// The study loads the chart's DataLoadArgs unless its own interval differs, in which case
        /// only the BarInterval is swapped.
        /// </summary>
        public DataLoadArgs Args
        {
            get
            {
                // by default, compute
                // studies with the data
                // series of the chart
                DataLoadArgs args = Chart.DataLoadArgs;
                // For PointAndFigure and Renko charts, non-bar studies ignore their own interval
                // and use the chart's args unchanged.
                if (!(this is BarStudy) && 
                    (args.ChartType == ChartType.PointAndFigure || 
                     args.ChartType == ChartType.Renko))
                {
                    // Always study the most granular options on special tick bar types.
                    return args;
                }
                else if (!mInterval.Equals ( args.BarInterval ))
                {
                    return args.With(barInterval: mInterval);
                }
                else return args;
            }
        }

        /// <summary>
        /// bar interval at which
        /// study is computed
        /// </summary>
        public BarInterval BarInterval
        {
            get 
			{ 
                // This mirrors the rule in Args, so the reported interval matches the one the data
                // is actually loaded with.
                if (!(this is BarStudy) && 
                    (this.Chart.BarInterval.Interval == ChartInterval.PointAndFigure || 
                     this.Chart.BarInterval.Interval == ChartInterval.Renko))
                {
                    // Always study the most granular options on special tick bar types.
                    return this.Chart.BarInterval;
                }
                else
                {
                    return mInterval; 
                }
            }
            
            set
            {
            	// Assigning the same interval does nothing, so no recompute or config-change event
            	// fires.
            	if (mInterval != value)
            	{
                	if (mPanel != null)
                	{
		                // A finer interval than the chart's is not allowed and is raised to the
		                // chart interval. For example, 1-minute on a 5-minute chart becomes
		                // 5-minute. A BarStudy is exempt because it drives the chart interval
		                // itself.
		                if (!(this is BarStudy) && value.CompareTo(mPanel.Chart.BarInterval) < 0)
		                {
		                    // Cannot have a barinterval finer than chart's!
		                    Tracing.ErrorTrace ("Study.set_BarInterval(), [{0}], bar interval {1} is smaller the chart bar interval {2}. Using chart bar interval instead.", GetType ().Name, value, mPanel.Chart.BarInterval);
		                    value = mPanel.Chart.BarInterval;
		                }
		                // A BarStudy does not store the value here. It resets the chart's primary
		                // interval, and that path is expected to feed the interval back.
		                if (this is BarStudy)
		                	mPanel.Chart.ResetPrimaryChartingInterval (value);
		                else
		                {
                        // Only the Standard role may give a study its own interval. Other roles
                        // get a trace, and mInterval stays unchanged.
                        if (ChartSettings.UserRole != UserRole.Standard)
                        {
                            Tracing.ErrorTrace("Study.BarInterval_set(), Attempted to set custom interval on study {0}. Not allowed for current charting user role.", GetType().Name);
                        }
                        else
                        {
                            mInterval = value;
                            // The recompute comes before CheckDataLoad, so that call sees the new
                            // interval's data needs before repainting.
                            OnRecomputeStudy();
                            mPanel.Chart.CheckDataLoad();
                            mPanel.Chart.Refresh ();
                        }
		                }
		                // This also fires when the role check refused the change.
		                this.mPanel.Chart.OnChartConfigChanged ();
                	}
                	else Tracing.ErrorTrace ("Cannot change interval of a standalone study.");
            	}
            }
        }
        #region public helper accessors
        /// <summary>
        /// Data series
        /// </summary>
        public BarDataSeries BarData
        {
            get 
			{
                BarDataProvider provider = this.BarDataProvider;
                if (null == provider)
                {
                    // A disposed study gets a fresh empty series on every call, so callers need
                    // not check for null.
                    return new BarDataSeries (this.Market, this.Args, DataSource.Unknown);
                }
                else
                {
	                BarDataSeries series = provider.BarData;
	                return series;
                }
            }
        }
        #endregion
        #endregion

        /// <summary>
        /// Unique identifier of this study that doesn't change between sessions
        /// </summary>
        public virtual string MetaID
        {
            // The empty string is the default for studies that define no persistent ID.
            get { return ""; }
        }
		
        public bool HitTest(Point pt)
        {
            // This returns true on the first region hit. With no registered regions it is always
            // false.
            foreach (IObjectRegion reg in mObjectRegions)
            {
                if (reg.HitTest(pt.X, pt.Y))
                    return true;
            }
            return false;
        }

        protected bool IsPropertyRestricted(string propertyname)
        {
            // An unknown property name is treated as unrestricted.
            PropertyInfo prop = this.GetType().GetProperty(propertyname);
            if (prop == null)
            {
                // Should this be an error?  After all, user should not be
                // even seeing this value unless it's a part of the display already.
                return false;
            }

            // Only the first RequiresRoleAttribute is used. Restriction is an ordering comparison,
            // so any role that ranks at or above the required one passes.
            object[] attrs = prop.GetCustomAttributes(typeof(RequiresRoleAttribute), false);
            if (attrs.Length > 0)
            {
                RequiresRoleAttribute role = attrs[0] as RequiresRoleAttribute;
                if (ChartSettings.UserRole < role.UserRole)
                {
                    return true;
                }
            }
            return false;
        }

        protected bool IsPropertyFiltered(string propertyname)
        {
			if (Chart != null && 
                (Chart.BarInterval.Interval == ChartInterval.PointAndFigure || 
                 Chart.BarInterval.Interval == ChartInterval.Renko))
			{
				// If the interval is not the master control,
				// then it won't matter for these custom study types.
         		return (propertyname == "BarSize" || propertyname == "BarInterval");
			}
			else return false;
        }

        protected bool IsPropertyEnabled(string propertyname)
        {
            return !IsPropertyRestricted(propertyname);
        }

        /// <summary>
        /// Returns 1 for rising and -1 for falling. The default of 1 covers a Renko bar that has no
        /// neighbours.
        /// </summary>
        protected int GetRisingOrFallingColor (ChartType bartype, RisingFallingBasis basis, IBarDataPoint pt)
        {
        	int rf = 1;
        	if (bartype == ChartType.Renko)
        	{
                // Renko bars are compared by High against the previous brick. The first brick is
                // compared with the next one instead, so it takes the same direction as the brick
                // after it.
                IBarDataPoint prev = this.BarData.GetPreceedingItem(pt.Time);
                if (prev == null)
                {
                    IBarDataPoint next = this.BarData.GetNextItem(pt.Time);
                    if (next == null)
                    { } // No bar before or after this one, so keep RF = 1
                    else rf = (pt.High < next.High) ? 1 : -1;
                }
                else rf = (pt.High < prev.High) ? -1 : 1;
        	}
        	else
        	{
	        	if (basis == RisingFallingBasis.CloseVsPrevClose)
	        	{
					IBarDataPoint prev = this.BarData.GetPreceedingItem(pt.Time);
					// The first bar has no previous close, so it falls back to comparing its close
					// with its open.
					if (prev != null)
					{
						rf = (pt.Close >= prev.Close) ? 1 : -1;
					}
					else rf = (pt.Close >= pt.Open) ? 1 : -1;
	        	}
	        	else rf = (pt.Close >= pt.Open) ? 1 : -1;
        	}
			return rf;
        }

        protected CandlestickType GetRisingOrFallingCandle (ChartType bartype, RisingFallingBasis basis, IBarDataPoint pt)
        {
        	if (basis == RisingFallingBasis.CloseVsPrevClose)
        	{
				IBarDataPoint prev = this.BarData.GetPreceedingItem(pt.Time);
				if (prev != null)
				{
					// Rising closes map to CandlestickType.Rising here, matching
					// GetRisingOrFallingColor.
					return (pt.Close >= prev.Close) ? CandlestickType.Rising : CandlestickType.Falling;
				}
				else return (pt.Close >= pt.Open) ? CandlestickType.Rising : CandlestickType.Falling;
        	}
        	else return (pt.Close >= pt.Open) ? CandlestickType.Rising : CandlestickType.Falling;
        }

        /// <summary>
        /// A study can have a Bar interval independent from the chart's
        /// if the study's computation requirements differ from the chart's.
        /// If the study can operate within a chart's interval, set it false,
        /// so that no bars are omitted because of the study presence.
        /// </summary>
        public virtual bool IndependentBarInterval
        {
            get { return false; }
        }
		
        /// <summary>
        /// Determines if the study needs additional historical data because its
        /// calculation methods require a certain number of preceeding intervals.
        /// They only need to be loaded if the chart doesn't provide the required
        /// intervals.
        /// Studies in separate panels can handle this by setting and resetting some
        /// controls on the panel, a chart panel would have ben created to show it,
        /// possibly with only one study in it, so it is legit to expect controls to 
        /// show and hide on the panel.
        /// Studies on the main chart that need additional data can set a custom bool
        /// flag that the chart can inspect to let the study rescue itself, this avoids
        /// hiding parts of the chart without notifying the user of it.
        /// </summary>
        public virtual bool NeedsAdditionalData()
        {
			// If the amount of bars required is greater than the amount of bars loaded,
			// then this study needs more data.
			return (this.BarData.Count < this.PreceedingIntervals);
        }
        
        #region Market events
        /// <summary>
        /// Defers notification of Market change to derived classes
        /// </summary>
        protected virtual void OnMarketChanged()
        { 
        }
        #endregion
        
        #region Summaries
        /// <summary>
        /// Returns one summary object for this study at the time specified
        /// </summary>
        /// <param name="time">
        /// DateTime specifies where on the x-axis we are up to
        /// </param>
        /// <returns>
        /// One Summary item
        /// </returns>
        protected virtual Summary GetSummary (DateTime time)
        {
            return Summary.Empty;
        }
        /// <summary>
        /// Returns one summary object for this study at the time specified
        /// </summary>
        /// <param name="time">
        /// DateTime specifies where we are up to on the x-axis
        /// </param>
        /// <param name="value">
        /// Optional y-value specifies where we are up to on the y-axis
        /// </param>
        /// <returns>
        /// Summary for the time/value specified
        /// </returns>
        protected virtual Summary GetSummary (DateTime time, double? value)
        {
            // By default the y-value is ignored and the time-only summary is used.
            return GetSummary(time);
        }
        /// <summary>
        /// Returns a list of summaries specified at the time supplied
        /// If the value is passed then show insert a vertical summary section
        /// All separate oscillators and stucies on separate panels get a specified value
        /// </summary>
        /// <param name="time">
        /// Where on the x-axis?
        /// </param>
        /// <param name="value">
        /// Optional y axis value that will be shown, if value is null then not shown
        /// </param>
        /// <returns>
        /// List of summaries to shown
        /// </returns>
        public virtual List<Summary> GetSummaries (DateTime time, double? value, bool forceNoVertical)
        {
            // The base always returns exactly one entry and ignores forceNoVertical; overrides may
            // add vertical sections.
            var list = new List<Summary> ();
            list.Add (GetSummary (time, value));
            return list;
        }
        /// <summary>
        /// Gets notification text for the current study/indicator
        /// In most cases this will not be any
        /// </summary>
        /// <returns></returns>
        public virtual IEnumerable<Summary> GetNotifications ()
        {
            // This is an empty sequence rather than null, so callers can enumerate it directly.
            yield break;
        }
        #endregion
    }
}
