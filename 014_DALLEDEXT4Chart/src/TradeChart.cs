using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Printing;
using System.Linq;
using System.Windows.Forms;
using System.Xml;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.MarketProfile.ChartData;
using DALLEDEX.T4Chart.Orders;
using DALLEDEX.T4Chart.Orders.ProfitLoss;
using DALLEDEX.T4Chart.Printing;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.Studies.Definitions;
using DALLEDEX.T4Chart.UserObjects;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// The main price chart: a primary market (and optionally a secondary one) drawn as bars of
    /// the chart's BarInterval in a main ChartPanel, studies in further panels below it, one time
    /// scale for all panels, drawing tools, the working orders and fills of an order interface,
    /// and crosshair tracking. Data comes from the markets through a ChartDataManager, flushed on
    /// the UI thread by a timer. Orders are not sent here: the chart raises OrderSubmit,
    /// OrderRevise, OrderPull and PullAll for the host to act on.
    /// </summary>
    public partial class TradeChart : Control, IConfigHost, IOutputRenderer
    {
        private const int FlushInterval = 250;

        private readonly ChartProperties mChartProperties;
        private readonly DisplayProperties mDisplayProperties = new DisplayProperties(new EmptyThemeStyles());
        private readonly OrderDisplayOptions mOrderDisplayOptions = new OrderDisplayOptions();
        private readonly ChartPerformanceMetrics mMetrics = new ChartPerformanceMetrics();
        private readonly StudyCollection mStudyCollection;
        private readonly List<IStudy> mStudies = new List<IStudy>();
        private readonly List<ChartPanel> mPanels = new List<ChartPanel>();
        private readonly ProfitLossCalculator mProfitLoss = new ProfitLossCalculator();
        private readonly DataSeries<Fill> mFills = new DataSeries<Fill>();

        private ChartDataManager mDataMgr = new ChartDataManager();
        private TimeScale mTimeScale;
        private Timer mFlushTimer;
        private ChartPanel mMainPanel;

        private ProxyMarket mPrimaryMarket;
        private ProxyMarket mSecondaryMarket;
        private BarStudy mPrimaryBars;
        private BarStudy mSecondaryBars;
        private BarInterval mBarInterval = new BarInterval(ChartType.Bar, ChartInterval.Minute, 1, 0d);

        private IOrderInterface mOrderInterface;
        private PositionWorkingOrders mWorkingOrders;
        private PositionUpdateEventArgs mPositionState;

        private IMouseHandler mMouseCapture;
        private ChartTool mChartTool = ChartTool.Pointer;
        private DateTime mTrackTime = DateTime.MaxValue;
        private int mUpdateCount;
        private bool mTradingEnabled;

        public TradeChart()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.UserPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw, true);
            mChartProperties = new ChartProperties(this);
            mStudyCollection = new StudyCollection(this);
            mTimeScale = new TimeScale(this);
            mDataMgr.DataLoadComplete += DataMgr_DataLoadComplete;
            Scripting.ScriptRegistry.Instance.ScriptUpdated += ScriptRegistry_ScriptUpdated;

            mFlushTimer = new Timer();
            mFlushTimer.Interval = FlushInterval;
            mFlushTimer.Tick += (s, e) => OnUpdateTimer();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (mFlushTimer != null)
                {
                    mFlushTimer.Stop();
                    mFlushTimer.Dispose();
                    mFlushTimer = null;
                }
                SetOrderInterface(null);
                Scripting.ScriptRegistry.Instance.ScriptUpdated -= ScriptRegistry_ScriptUpdated;
                ClearStudies();
                if (mDataMgr != null)
                {
                    mDataMgr.DataLoadComplete -= DataMgr_DataLoadComplete;
                    mDataMgr.Dispose();
                    mDataMgr = null;
                }
            }
            base.Dispose(disposing);
        }

        #region Properties

        [Browsable(false)]
        internal ChartProperties ChartProperties { get { return mChartProperties; } }

        [Browsable(false)]
        public DisplayProperties DisplayProperties { get { return mDisplayProperties; } }

        [Browsable(false)]
        internal OrderDisplayOptions OrderDisplayOptions { get { return mOrderDisplayOptions; } }

        [Browsable(false)]
        internal ChartPerformanceMetrics Metrics { get { return mMetrics; } }

        internal ChartDataManager ChartDataManager { get { return mDataMgr; } }

        /// <summary>
        /// Every study of the chart, the bars included, in the order they were added.
        /// </summary>
        internal List<IStudy> ChartStudies { get { return mStudies; } }

        [Browsable(false)]
        public StudyCollection Studies { get { return mStudyCollection; } }

        internal BarStudy PrimaryBars { get { return mPrimaryBars; } }

        internal BarStudy SecondaryBars { get { return mSecondaryBars; } }

        [Browsable(false)]
        public IMarket PrimaryMarket { get { return mPrimaryMarket != null ? mPrimaryMarket.Market : null; } }

        [Browsable(false)]
        public IMarket SecondaryMarket { get { return mSecondaryMarket != null ? mSecondaryMarket.Market : null; } }

        /// <summary>
        /// The bar size of the primary bars.
        /// </summary>
        [Browsable(false)]
        public BarInterval BarInterval
        {
            get { return mPrimaryBars != null ? mPrimaryBars.BarInterval : mBarInterval; }
            set { ResetPrimaryChartingInterval(value); }
        }

        /// <summary>
        /// How the chart's bars are built: the primary bars' chart type, interval, session and
        /// settlement settings.
        /// </summary>
        [Browsable(false)]
        public DataLoadArgs DataLoadArgs
        {
            get
            {
                if (mPrimaryBars == null)
                    return new DataLoadArgs(mBarInterval.ChartType, mBarInterval, BarRange.Dynamic, false, SessionTimeRange.Empty, false, false, mBarInterval.ExConfg);
                var interval = mPrimaryBars.BarInterval;
                return new DataLoadArgs(mPrimaryBars.ChartType, interval, BarRange.Dynamic, mPrimaryBars.CloseWithSettlement,
                                        mPrimaryBars.SessionTimeRange ?? SessionTimeRange.Empty, mPrimaryBars.AlignToSession,
                                        mPrimaryBars.BreakOnTradingDay, interval.ExConfg);
            }
        }

        /// <summary>
        /// The drawing tool the next click in a panel uses (Pointer: select and drag).
        /// </summary>
        [Browsable(false)]
        public ChartTool ChartTool
        {
            get { return mChartTool; }
            set { mChartTool = value; }
        }

        /// <summary>
        /// Whether clicks in the order margins submit orders and order lines can be dragged.
        /// </summary>
        public bool TradingEnabled
        {
            get { return mTradingEnabled; }
            set
            {
                if (mTradingEnabled == value) return;
                mTradingEnabled = value;
                ResetPaintBuffers();
                Invalidate();
            }
        }

        /// <summary>
        /// The chart's "Crosshairs" setting, saved with the chart.
        /// </summary>
        public bool DrawCrosshairs
        {
            get { return mChartProperties.DrawCrosshairs; }
            set { mChartProperties.DrawCrosshairs = value; Invalidate(); }
        }

        /// <summary>
        /// True while the mouse is held over an order margin to submit.
        /// </summary>
        internal bool IsSubmitTracking { get; private set; }

        /// <summary>
        /// Whether drawing tools snap their times to bars.
        /// </summary>
        public bool SnapTimes { get; set; } = true;

        /// <summary>
        /// The time of the marker tool's last placement.
        /// </summary>
        internal DateTime MarkerTime { get; set; } = DateTime.MinValue;

        /// <summary>
        /// The name of the window showing the chart (part of DDE item names).
        /// </summary>
        public string WindowName { get; set; } = string.Empty;

        /// <summary>
        /// The host's title bar style, for hosts drawing their own title bar.
        /// </summary>
        public ITitlebarStyle TitlebarStyle { get; set; } = new EmptyTitlebarStyle();

        public string Description
        {
            get
            {
                var m = PrimaryMarket;
                return m == null ? string.Empty : string.Format("{0} {1}", m.Description, BarInterval.ToString(true));
            }
        }

        /// <summary>
        /// The markets and the interval, as exported to DDE.
        /// </summary>
        public string Description2
        {
            get
            {
                var primary = PrimaryMarket;
                var secondary = SecondaryMarket;
                string text = primary == null ? string.Empty : primary.Description;
                if (secondary != null)
                    text += " / " + secondary.Description;
                return string.Format("{0} ({1})", text, DataLoadArgs.ShortDescr);
            }
        }

        #endregion

        #region Events

        public event EventHandler<OrderSubmitEventArgs> OrderSubmit;
        public event EventHandler<OrderReviseEventArgs> OrderRevise;
        public event EventHandler<OrderPullEventArgs> OrderPull;
        public event EventHandler<OrderPullEventArgs> PullAll;
        public event ConfigurationRequestEventHandler ConfigurationRequest;
        public event EventHandler ChartConfigChanged;
        public event EventHandler GlobalSettingsChanged;
        public event EventHandler ReloadRequest;
        public event EventHandler SetDefaultWindow;
        public event EventHandler SaveCopy;
        public event EventHandler SecondaryMarketRequest;
        public event EventHandler ActiveMarketChanged;
        public event EventHandler MouseTrackPointChanged;

        private void Raise(EventHandler handler, string name)
        {
            if (handler == null) return;
            try
            {
                handler(this, EventArgs.Empty);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("TradeChart.{0}(), Event handler raised an exception: {1}", name, ex);
            }
        }

        internal void OnChartConfigChanged()
        {
            ResetPaintBuffers();
            Raise(ChartConfigChanged, "OnChartConfigChanged");
            Invalidate();
        }

        internal void OnGlobalSettingsChanged()
        {
            Raise(GlobalSettingsChanged, "OnGlobalSettingsChanged");
        }

        internal void OnSetDefaultWindow()
        {
            Raise(SetDefaultWindow, "OnSetDefaultWindow");
        }

        internal void OnSaveCopy()
        {
            Raise(SaveCopy, "OnSaveCopy");
        }

        internal void OnMouseTrackPointChanged(ChartPanel panel, DataPoint point)
        {
            mTrackTime = point != null ? point.Time : DateTime.MaxValue;
            foreach (var p in mPanels)
            {
                if (p == panel) continue;
                if (point == null)
                    p.ClearMouseTracking();
                else
                    p.SetMouseTrackPoint(point.Time, point.Value);
            }
            Raise(MouseTrackPointChanged, "OnMouseTrackPointChanged");
            Invalidate();
        }

        /// <summary>
        /// Asks the host for the configuration window of an object at a screen point.
        /// </summary>
        internal void OnConfigurationRequest(ConfigurationRequestEventArgs e)
        {
            try
            {
                ConfigurationRequest?.Invoke(this, e);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("TradeChart.OnConfigurationRequest(), Event handler raised an exception: {0}", ex);
            }
        }

        #endregion

        #region Markets and studies

        /// <summary>
        /// Shows a market: the primary bars of the current interval in the main panel (the
        /// studies the chart holds stay, recomputed on the new market's data).
        /// </summary>
        public void LoadChart(IMarket market)
        {
            if (market == null) throw new ArgumentNullException("market");

            mDataMgr.Clear();
            if (mPrimaryMarket == null)
                mPrimaryMarket = new ProxyMarket(market);
            else
                mPrimaryMarket.Market = market;

            if (mMainPanel == null)
            {
                mMainPanel = new ChartPanel(this);
                mPanels.Insert(0, mMainPanel);
            }

            if (mPrimaryBars == null)
            {
                mPrimaryBars = new BarStudy(mMainPanel, mBarInterval, mPrimaryMarket, null);
                AddStudy(mMainPanel, mPrimaryBars);
                mMainPanel.PrimaryStudy = mPrimaryBars;
            }

            mTimeScale.Reset(DataLoadArgs, HighResolutionDateTime.Now);
            mFlushTimer?.Start();
            RestoreStudies();
            ReloadChart("Market loaded.");
            Raise(ChartConfigChanged, "LoadChart");
            Raise(ActiveMarketChanged, "LoadChart");
        }

        /// <summary>
        /// Shows a second market's bars over the primary ones (null removes them).
        /// </summary>
        public void LoadSecondary(IMarket market)
        {
            if (market == null)
            {
                if (mSecondaryBars != null)
                {
                    RemoveStudy(mSecondaryBars);
                    mSecondaryBars = null;
                    mMainPanel.SecondaryStudy = null;
                }
                mSecondaryMarket = null;
                ResetPaintBuffers();
                Invalidate();
                return;
            }

            if (mMainPanel == null)
                throw new InvalidOperationException("The chart has no primary market.");

            if (mSecondaryMarket == null)
                mSecondaryMarket = new ProxyMarket(market);
            else
                mSecondaryMarket.Market = market;

            if (mSecondaryBars == null)
            {
                mSecondaryBars = new BarStudy(mMainPanel, BarInterval, mSecondaryMarket, null);
                AddStudy(mMainPanel, mSecondaryBars);
                mMainPanel.SecondaryStudy = mSecondaryBars;
            }
            ReloadChart("Secondary market loaded.");
        }

        /// <summary>
        /// Asks the host for a secondary market (the host answers with LoadSecondary).
        /// </summary>
        public void RequestSecondaryMarket()
        {
            Raise(SecondaryMarketRequest, "RequestSecondaryMarket");
        }

        internal IMarket GetMarket(StudyMarket market)
        {
            return market == StudyMarket.Secondary ? SecondaryMarket : PrimaryMarket;
        }

        internal StudyMarket GetStudyMarket(IMarket market)
        {
            var secondary = SecondaryMarket;
            if (market != null && secondary != null && (market == mSecondaryMarket || market.MarketID == secondary.MarketID))
                return StudyMarket.Secondary;
            return StudyMarket.Primary;
        }

        internal BarStudy GetBarStudy(StudyMarket market)
        {
            return market == StudyMarket.Secondary ? mSecondaryBars : mPrimaryBars;
        }

        internal BarDataSeries GetBarData(IMarket market, DataLoadArgs args)
        {
            if (market == null || mDataMgr == null) return null;
            var proxy = market as ProxyMarket;
            return mDataMgr.GetBarSeries(proxy != null ? proxy.Market : market, args);
        }

        internal BarDataSeries GetBarData(StudyMarket market, DataLoadArgs args)
        {
            return GetBarData(GetMarket(market), args);
        }

        internal BarDataSeries GetBarData(StudyMarket market)
        {
            return GetBarData(GetMarket(market), DataLoadArgs);
        }

        internal HostData GetProfileData(IMarket market, DateTime tradeDate)
        {
            var proxy = market as ProxyMarket;
            return mDataMgr.GetProfileData(proxy != null ? proxy.Market : market, tradeDate);
        }

        internal TimeScale GetTimeScale()
        {
            return mTimeScale;
        }

        internal string getMarketDescription()
        {
            var m = PrimaryMarket;
            return m != null ? m.Description : string.Empty;
        }

        /// <summary>
        /// A price in the display format of the primary or secondary market.
        /// </summary>
        internal string GetFormattedPrice(StudyMarket market, double price)
        {
            var m = GetMarket(market);
            return m != null ? m.PriceToDisplay(price) : price.ToString("N2");
        }

        /// <summary>
        /// Adds a study: overlays go in the main panel, separate studies in a new panel below.
        /// </summary>
        internal void AddStudy(IStudy study)
        {
            if (mMainPanel == null)
                throw new InvalidOperationException("The chart has no primary market.");
            ChartPanel panel = study.Panel ?? mMainPanel;
            if (!mPanels.Contains(panel))
                mPanels.Add(panel);
            AddStudy(panel, study);
            if (panel != mMainPanel && panel.PrimaryStudy == null)
                panel.PrimaryStudy = study;
            study.RecomputeStudy();
            ResetPaintBuffers();
            Invalidate();
        }

        private void AddStudy(ChartPanel panel, IStudy study)
        {
            if (!mStudies.Contains(study))
                mStudies.Add(study);
            panel.AddStudy(study);
        }

        /// <summary>
        /// Adds a built-in study by its id (the StudyAttribute's: "EMA", "RSI", "MACD" …):
        /// overlays go in the main panel, indicators and window studies in a panel of their own.
        /// Null when the id is unknown, disabled or needs a higher role than the chart's user has.
        /// </summary>
        public MarketStudy AddStudy(string studyId)
        {
            var def = StudyFactory.GetStudyDefinition(studyId);
            if (def == null)
            {
                Tracing.WarnTrace("TradeChart.AddStudy(), No study with the id {0}.", studyId);
                return null;
            }
            return CreateStudy(studyId, def.StudyType, Guid.NewGuid().ToString());
        }

        /// <summary>
        /// Adds a custom study computed by a script of the ScriptRegistry: an overlay script in
        /// the main panel, an indicator in a panel of its own.
        /// </summary>
        public MarketStudy AddStudy(ScriptedStudyDefinition script)
        {
            bool overlay = script.StudyType == StudyType.Overlay;
            // the custom studies take the script's id where the built-in ones take their own
            return CreateStudy(overlay ? "CUS" : "CUSind", script.StudyType, script.StudyID);
        }

        /// <summary>
        /// The built-in studies of the chart's study list (the StudyAttribute metadata) that the
        /// chart's user role allows.
        /// </summary>
        public static IEnumerable<IStudyDefinition> AvailableStudies
        {
            get { return StudyFactory.GetAvailableStudies().Where(d => d.BuiltIn && d.UserRole <= ChartSettings.UserRole); }
        }

        /// <summary>
        /// Creates a study of the factory's id (an overlay in the main panel, another type in a
        /// new panel) and adds it; id is the study's own id, or a custom study's script id.
        /// </summary>
        private MarketStudy CreateStudy(string studyId, StudyType type, string id)
        {
            if (mMainPanel == null)
                throw new InvalidOperationException("The chart has no primary market.");
            bool newPanel = type != StudyType.Overlay;
            var panel = newPanel ? new ChartPanel(this) : mMainPanel;
            var study = StudyFactory.CreateStudy(studyId, id, panel, BarInterval, mPrimaryMarket, ChartSettings.UserRole);
            if (study == null)
                return null;
            if (newPanel)
                mPanels.Add(panel);
            AddStudy(study);
            return new MarketStudy(this, study);
        }

        /// <summary>
        /// A script changed in the registry takes a new id: the chart's custom studies of the old
        /// id follow it and are computed again.
        /// </summary>
        private void ScriptRegistry_ScriptUpdated(object sender, Scripting.ScriptChangedEventArgs e)
        {
            foreach (var study in mStudies.OfType<CustomStudy>().Where(s => s.ScriptID == e.ScriptDefinition.StudyID).ToList())
            {
                study.ScriptID = e.UpdatedScriptDefinition.StudyID;
                study.RecomputeStudy();
            }
            Invalidate();
        }

        /// <summary>
        /// The StudyAttribute id of a built-in study; null for the bars, scripts and plug-ins.
        /// </summary>
        private static string GetStudyId(IStudy study)
        {
            var att = study.GetType().GetCustomAttributes(typeof(StudyAttribute), false);
            return att.Length == 1 ? ((StudyAttribute)att[0]).StudyID : null;
        }

        /// <summary>
        /// A panel of its own for a separate (oscillator-type) study.
        /// </summary>
        internal ChartPanel CreatePanel()
        {
            var panel = new ChartPanel(this);
            mPanels.Add(panel);
            return panel;
        }

        internal void RemoveStudy(IStudy study)
        {
            if (study == null) return;
            mStudies.Remove(study);
            foreach (var panel in mPanels.ToArray())
            {
                panel.RemoveStudy(study);
                if (panel != mMainPanel && panel.Studies.Count == 0)
                    mPanels.Remove(panel);
            }
            study.Dispose();
            ResetPaintBuffers();
            Invalidate();
        }

        /// <summary>
        /// Removes every study but the bars.
        /// </summary>
        public void ClearStudies()
        {
            foreach (var study in mStudies.ToArray())
            {
                if (study == mPrimaryBars || study == mSecondaryBars) continue;
                RemoveStudy(study);
            }
        }

        public void ClearDrawingTools()
        {
            foreach (var panel in mPanels)
                panel.ClearUserObjects();
            Invalidate();
        }

        /// <summary>
        /// Changes the bar size: every study is computed again on bars of the new interval.
        /// </summary>
        internal void ResetPrimaryChartingInterval(BarInterval interval)
        {
            if (interval == null) return;
            mBarInterval = interval;
            if (mPrimaryBars != null && !mPrimaryBars.BarInterval.Equals(interval))
                mPrimaryBars.SetInterval(interval);
            if (mSecondaryBars != null && !mSecondaryBars.BarInterval.Equals(interval))
                mSecondaryBars.SetInterval(interval);
            mTimeScale.Reset(DataLoadArgs, HighResolutionDateTime.Now);
            ReloadChart("Interval changed.");
        }

        /// <summary>
        /// Loads the data again and recomputes every study.
        /// </summary>
        internal void ReloadChart(string reason)
        {
            Tracing.InfoTrace("TradeChart.ReloadChart(), {0} Market: {1}, Interval: {2}", reason, getMarketDescription(), BarInterval);
            foreach (var study in mStudies)
                study.RecomputeStudy();
            CheckDataLoad();
            RefreshScales(true);
            ResetPaintBuffers();
            Invalidate();
        }

        #region Commands of the chart window's toolbar and hot keys

        /// <summary>
        /// The market the chart trades and the order events name: the primary market.
        /// </summary>
        public IMarket ActiveMarket { get { return PrimaryMarket; } }

        /// <summary>
        /// The markets loaded, primary first.
        /// </summary>
        public IList<IMarket> Markets
        {
            get
            {
                var markets = new List<IMarket>();
                if (PrimaryMarket != null) markets.Add(PrimaryMarket);
                if (SecondaryMarket != null) markets.Add(SecondaryMarket);
                return markets;
            }
        }

        /// <summary>
        /// The bar size as the window's title shows it, e.g. "5 Minutes", or "5 Minutes Renko"
        /// for a chart type other than bars.
        /// </summary>
        public string ChartIntervalDescription
        {
            get
            {
                string text = BarInterval.ToString(false);
                if (BarInterval.ChartType != ChartType.Bar)
                    text += " " + BarInterval.ChartType.GetEnumValueDescription();
                return text;
            }
        }

        public void ReloadChart()
        {
            ReloadChart("Reload requested.");
        }

        public void ToggleCrosshairs()
        {
            DrawCrosshairs = !DrawCrosshairs;
        }

        /// <summary>
        /// Global crosshairs are shared by every chart; the other charts hear of the change
        /// through GlobalSettingsChanged.
        /// </summary>
        public void ToggleGlobalCrosshairs()
        {
            mChartProperties.GlobalCrosshairs = !mChartProperties.GlobalCrosshairs;
            Invalidate();
        }

        public void ToggleTrading()
        {
            TradingEnabled = !TradingEnabled;
        }

        public void ToggleOrderDisplay()
        {
            mOrderDisplayOptions.DisplayOrders = !mOrderDisplayOptions.DisplayOrders;
            ResetPaintBuffers();
            Invalidate();
        }

        public void ToggleSummaries()
        {
            bool show = mMainPanel == null || !mMainPanel.DisplaySummaries;
            foreach (var panel in mPanels)
                panel.DisplaySummaries = show;
            ResetPaintBuffers();
            Invalidate();
        }

        /// <summary>
        /// Hides the price and time scales of every panel while any is shown; shows them all
        /// otherwise.
        /// </summary>
        public void ToggleAllScales()
        {
            bool show = !mPanels.Any(p => p.DisplayValueScale || p.DisplayTimeScale);
            foreach (var panel in mPanels)
            {
                panel.DisplayValueScale = show;
                panel.DisplayTimeScale = show;
            }
            ResetPaintBuffers();
            Invalidate();
        }

        public void TogglePriceValueScales()
        {
            bool show = mMainPanel == null || !mMainPanel.DisplayValueScale;
            foreach (var panel in mPanels)
                panel.DisplayValueScale = show;
            ResetPaintBuffers();
            Invalidate();
        }

        public void ToggleTimeScale()
        {
            bool show = mMainPanel == null || !mMainPanel.DisplayTimeScale;
            foreach (var panel in mPanels)
                panel.DisplayTimeScale = show;
            ResetPaintBuffers();
            Invalidate();
        }

        #endregion

        /// <summary>
        /// Asks for more history while the primary bars do not fill the visible time scale.
        /// </summary>
        internal void CheckDataLoad()
        {
            if (mDataMgr == null) return;
            foreach (var proxy in new[] { mPrimaryMarket, mSecondaryMarket })
            {
                if (proxy == null || proxy.Market == null) continue;
                var args = DataLoadArgs;
                var data = GetBarData(proxy.Market, args);
                if (data == null || mDataMgr.IsDataPending(proxy.Market, args)) continue;
                int needed = Math.Max(mTimeScale.PlotIntervals, 1) + mStudies.Max(s => Math.Max(0, s.PreceedingIntervals));
                if (data.Count < needed)
                {
                    DateTime from = args.AddIntervals(data.Count > 0 ? data[0].Time : HighResolutionDateTime.Now, -needed);
                    mDataMgr.RequestLoadNextTradeDate(proxy.Market, args, from);
                }
            }
        }

        private void DataMgr_DataLoadComplete(object sender, DataLoadEventArgs e)
        {
            // raised on a loader thread: the update timer takes the data on the UI thread
            Tracing.InfoTrace("TradeChart.DataLoadComplete(), Market: {0}", e.Market != null ? e.Market.Description : "");
        }

        /// <summary>
        /// Takes the data the loaders gathered and live trades, updates the studies, scales and
        /// paints.
        /// </summary>
        internal void OnUpdateTimer()
        {
            if (mDataMgr == null || mDataMgr.IsDisposed) return;
            bool newdata = false;
            try
            {
                newdata |= mDataMgr.FlushDataUpdates();
                var live = mDataMgr.FlushLiveTicks();
                newdata |= live.DateTimeFwd != DateTime.MaxValue;
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("TradeChart.OnUpdateTimer(), Error flushing data: {0}", ex);
            }

            if (newdata)
            {
                foreach (var panel in mPanels)
                    panel.UpdateStudies();
                RefreshScales(false);
                ResetPaintBuffers();
                Invalidate();
            }
            CheckDataLoad();
        }

        /// <summary>
        /// Sets the time scale to the bars and lets the panels fit their value scales.
        /// </summary>
        private void RefreshScales(bool reset)
        {
            var series = new List<BarDataSeries>();
            if (mPrimaryBars != null && mPrimaryBars.BarData != null) series.Add(mPrimaryBars.BarData);
            if (mSecondaryBars != null && mSecondaryBars.BarData != null) series.Add(mSecondaryBars.BarData);
            if (series.Count == 0) return;
            mTimeScale.SetToBarDataSeries(series, reset);
            foreach (var panel in mPanels)
                panel.AutoScaleValues();
        }

        internal void ResetScalePositions()
        {
            ResetScalePositions(ScaleReset.Both);
        }

        /// <summary>
        /// Value scales back to following the data, and/or the time scale back to the latest
        /// bars.
        /// </summary>
        internal void ResetScalePositions(ScaleReset reset)
        {
            if (reset != ScaleReset.TimeScale)
                foreach (var panel in mPanels)
                    panel.ResetAutoScale();
            if (reset != ScaleReset.ValueScales)
                mTimeScale.Reset(DataLoadArgs, HighResolutionDateTime.Now);
            RefreshScales(reset != ScaleReset.ValueScales);
            ResetPaintBuffers();
            Invalidate();
        }

        /// <summary>
        /// The primary market's net change as the summary shows it: "+1.25 (+0.52%)", either
        /// part as the chart properties choose; empty without a net change.
        /// </summary>
        internal string GetNetChangeDisplay()
        {
            var m = PrimaryMarket;
            if (m == null || !m.NetChange.HasValue) return string.Empty;
            var parts = new List<string>();
            double chg = m.NetChange.Value;
            if (mChartProperties.DisplayNetChange)
                parts.Add((chg > 0 ? "+" : chg < 0 ? "-" : "") + m.PriceToDisplay(Math.Abs(chg)));
            if (mChartProperties.DisplayNetChangePercent && m.NetChangePercent.HasValue)
            {
                string pct = m.NetChangePercent.Value.ToString("+0.00;-0.00;0.00") + "%";
                parts.Add(parts.Count > 0 ? "(" + pct + ")" : pct);
            }
            return string.Join(" ", parts);
        }

        internal void BeginUpdate()
        {
            mUpdateCount++;
        }

        internal void EndUpdate()
        {
            if (mUpdateCount > 0 && --mUpdateCount == 0)
                DoRefreshFull();
        }

        internal void DoRefreshFull()
        {
            if (mUpdateCount > 0) return;
            ResetPaintBuffers();
            Refresh();
        }

        internal void ResetPaintBuffers()
        {
            // the panels paint straight to the control's double buffer; nothing is kept
        }

        #endregion

        #region Orders

        /// <summary>
        /// The account's orders, fills and position in the primary market (null: none shown).
        /// </summary>
        public void SetOrderInterface(IOrderInterface orders)
        {
            if (mOrderInterface != null)
            {
                mOrderInterface.WorkingOrdersUpdated -= Orders_WorkingOrdersUpdated;
                mOrderInterface.OrderFilled -= Orders_OrderFilled;
                mOrderInterface.PositionUpdate -= Orders_PositionUpdate;
            }
            mOrderInterface = orders;
            mWorkingOrders = null;
            mPositionState = null;
            mFills.Clear();
            if (orders != null)
            {
                orders.WorkingOrdersUpdated += Orders_WorkingOrdersUpdated;
                orders.OrderFilled += Orders_OrderFilled;
                orders.PositionUpdate += Orders_PositionUpdate;
                if (!orders.IsInitialized)
                    orders.Initialize();
            }
            mProfitLoss.Reset(orders);
        }

        private void Orders_WorkingOrdersUpdated(object sender, OrderEventArgs e)
        {
            mWorkingOrders = e.WorkingOrders;
            BeginInvokeSafe(() => { foreach (var p in mPanels) p.OnOrdersUpdated(); Invalidate(); });
        }

        private void Orders_OrderFilled(object sender, OrderFillEventArgs e)
        {
            BeginInvokeSafe(() =>
            {
                mFills.AddDataPoint(new Fill(e));
                mProfitLoss.Reset(mOrderInterface);
                Invalidate();
            });
        }

        private void Orders_PositionUpdate(object sender, PositionUpdateEventArgs e)
        {
            mPositionState = e;
            BeginInvokeSafe(Invalidate);
        }

        private void BeginInvokeSafe(Action action)
        {
            if (IsDisposed) return;
            if (InvokeRequired && IsHandleCreated)
                BeginInvoke(action);
            else
                action();
        }

        internal PositionWorkingOrders GetWorkingOrders()
        {
            return mWorkingOrders;
        }

        internal PositionUpdateEventArgs GetPositionState()
        {
            return mPositionState;
        }

        internal DataSeries<Fill> GetFills()
        {
            return mFills;
        }

        internal ICollection<ProfitLossValue> GetMatches()
        {
            return mProfitLoss.ProfitValues;
        }

        /// <summary>
        /// Open profit and loss of the position, at the best bid and offer.
        /// </summary>
        internal double GetUPL()
        {
            if (mOrderInterface == null) return 0;
            return mOrderInterface.MarketDepth != null
                ? mProfitLoss.GetUPL(mOrderInterface.MarketDepth, UPLCalcType.BestBidOffer)
                : mOrderInterface.UPL;
        }

        private static Price? ToPrice(double? price)
        {
            if (!price.HasValue || double.IsNaN(price.Value)) return null;
            return new Price((decimal)price.Value);
        }

        private Rectangle PriceRect(RectangleF margin, int y)
        {
            return new Rectangle((int)margin.Left, y - 6, (int)margin.Width, 12);
        }

        /// <summary>
        /// A click in an order margin: the host is asked to submit a buy or sell at the price.
        /// </summary>
        internal void SubmitOrder(BuySell side, double price, RectangleF margin, int y)
        {
            if (!mTradingEnabled || PrimaryMarket == null) return;
            var e = new OrderSubmitEventArgs(PrimaryMarket, ToPrice(price), side, PointToScreenRect(PriceRect(margin, y)));
            try
            {
                OrderSubmit?.Invoke(this, e);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("TradeChart.SubmitOrder(), Event handler raised an exception: {0}", ex);
            }
        }

        /// <summary>
        /// An order line dragged to a new price: the host is asked to revise the orders at the
        /// old price; postRevise clears the drag preview once the host has acted.
        /// </summary>
        internal void ReviseOrders(double oldprice, double newprice, BuySell side, RectangleF margin, int y, Action postRevise)
        {
            if (!mTradingEnabled || PrimaryMarket == null)
            {
                postRevise?.Invoke();
                return;
            }
            var e = new OrderReviseEventArgs(PrimaryMarket, ToPrice(oldprice), ToPrice(newprice), side, PointToScreenRect(PriceRect(margin, y)), postRevise);
            try
            {
                if (OrderRevise != null)
                    OrderRevise(this, e);
                else
                    postRevise?.Invoke();
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("TradeChart.ReviseOrders(), Event handler raised an exception: {0}", ex);
            }
        }

        /// <summary>
        /// The pull handle of an order line: the host is asked to pull the orders at the price.
        /// </summary>
        internal void PullOrders(BuySell side, double price)
        {
            if (!mTradingEnabled || PrimaryMarket == null) return;
            try
            {
                OrderPull?.Invoke(this, new OrderPullEventArgs(PrimaryMarket, ToPrice(price), side));
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("TradeChart.PullOrders(), Event handler raised an exception: {0}", ex);
            }
        }

        /// <summary>
        /// Asks the host to pull every order on a side (Unknown: both sides).
        /// </summary>
        public void PullAllOrders(BuySell side)
        {
            if (PrimaryMarket == null) return;
            try
            {
                PullAll?.Invoke(this, new OrderPullEventArgs(PrimaryMarket, null, side));
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("TradeChart.PullAllOrders(), Event handler raised an exception: {0}", ex);
            }
        }

        private Rectangle PointToScreenRect(Rectangle r)
        {
            return IsHandleCreated ? RectangleToScreen(r) : r;
        }

        #endregion

        #region Mouse and keyboard

        internal void CaptureMouse(IMouseHandler handler)
        {
            mMouseCapture = handler;
            Capture = handler != null;
        }

        internal void ReleaseMouse()
        {
            mMouseCapture = null;
            Capture = false;
        }

        internal void ChartToolConsumed()
        {
            mChartTool = ChartTool.Pointer;
        }

        internal void ClearSelection()
        {
            ClearSelection(null);
        }

        /// <summary>
        /// Clears the selected drawing objects in every panel but one.
        /// </summary>
        internal void ClearSelection(ChartPanel except)
        {
            foreach (var panel in mPanels)
                if (panel != except)
                    panel.ClearSelection();
        }

        private ChartPanel PanelAt(Point pt)
        {
            foreach (var entry in PanelRects())
                if (entry.Value.Contains(pt))
                    return entry.Key;
            return null;
        }

        private IMouseHandler HandlerAt(Point pt)
        {
            return mMouseCapture ?? PanelAt(pt);
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            HandlerAt(e.Location)?.MouseMove(e);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            Focus();
            HandlerAt(e.Location)?.MouseDown(e);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            IsSubmitTracking = false;
            HandlerAt(e.Location)?.MouseUp(e);
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            foreach (var panel in mPanels)
                panel.MouseLeave(e);
            if (mTrackTime != DateTime.MaxValue)
                OnMouseTrackPointChanged(null, null);
        }

        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);
            mTimeScale.ZoomBy(e.Delta > 0 ? 1 : -1);
            RefreshScales(false);
            Invalidate();
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.KeyCode == Keys.Escape)
            {
                mMouseCapture?.Cancel();
                ReleaseMouse();
                foreach (var panel in mPanels)
                    panel.Cancel();
                ChartToolConsumed();
            }
            else if (e.KeyCode == Keys.Delete)
            {
                foreach (var panel in mPanels)
                    panel.DeleteSelected();
            }
            else
            {
                foreach (var panel in mPanels)
                    panel.KeyDown(e);
            }
            Invalidate();
        }

        #endregion

        #region Painting and output

        /// <summary>
        /// The main panel takes what the study panels leave: each study panel a quarter of the
        /// height, at most three quarters together.
        /// </summary>
        private List<KeyValuePair<ChartPanel, Rectangle>> PanelRects()
        {
            return PanelRects(ClientRectangle);
        }

        private List<KeyValuePair<ChartPanel, Rectangle>> PanelRects(Rectangle bounds)
        {
            var result = new List<KeyValuePair<ChartPanel, Rectangle>>();
            if (mPanels.Count == 0) return result;
            int others = mPanels.Count - 1;
            int otherHeight = others == 0 ? 0 : Math.Min(bounds.Height / 4, (bounds.Height * 3 / 4) / others);
            int mainHeight = bounds.Height - otherHeight * others;
            int y = bounds.Top;
            foreach (var panel in mPanels)
            {
                int h = panel == mMainPanel ? mainHeight : otherHeight;
                result.Add(new KeyValuePair<ChartPanel, Rectangle>(panel, new Rectangle(bounds.Left, y, bounds.Width, h)));
                y += h;
            }
            return result;
        }

        protected override void OnPaintBackground(PaintEventArgs e)
        {
            using (var brush = new SolidBrush(mDisplayProperties.BackColor))
                e.Graphics.FillRectangle(brush, ClientRectangle);
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            PaintChart(e.Graphics, ClientRectangle);
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            ResetPaintBuffers();
            Invalidate();
        }

        private void PaintChart(Graphics g, Rectangle bounds)
        {
            try
            {
                if (mPrimaryBars == null || mPanels.Count == 0)
                {
                    PaintNoData(g, bounds);
                    return;
                }

                TimeRange plotrange = mTimeScale.GetPlotTimeRange();
                var bars = mPrimaryBars.BarData;
                IBarDataPoint lastbar = bars != null ? bars.GetLastBar() : null;
                var rects = PanelRects(bounds);
                // every panel's plot area spans the same columns, so the time scale fits them all
                float left = float.MinValue, right = float.MaxValue;
                foreach (var entry in rects)
                {
                    entry.Key.Width = entry.Value.Width;
                    entry.Key.Height = entry.Value.Height;
                    var layout = entry.Key.ComputeLayout();
                    if (layout == null) continue;
                    left = Math.Max(left, layout.BoundingRect.Left);
                    right = Math.Min(right, layout.BoundingRect.Right);
                }
                if (left < right)
                    foreach (var entry in rects)
                        entry.Key.FixLayout(left, right);

                // the time scale spans the main panel's plot area; the value scales then fit the
                // bars the time scale shows
                if (left < right && mMainPanel.PlotRectangle.Width > 0)
                    mTimeScale.PlotRange = new Range<float>(mMainPanel.PlotRectangle.Left, mMainPanel.PlotRectangle.Right);
                foreach (var entry in rects)
                    entry.Key.AutoScaleValues();

                using (var gc = new GraphicsCache())
                {
                    // the buffered layers (grid, scales, completed bars), then the live ones (the last
                    // bar, orders, fills) over them
                    foreach (var entry in rects)
                    {
                        entry.Key.Paint(g, gc, false, entry.Value, plotrange, mTrackTime, BarInterval, lastbar);
                        entry.Key.Paint(g, gc, true, entry.Value, plotrange, mTrackTime, BarInterval, lastbar);
                    }
                }
                if (bars == null || bars.Count == 0)
                    PaintNoData(g, bounds);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("TradeChart.PaintChart(), Error: {0}", ex);
            }
        }

        private void PaintNoData(Graphics g, Rectangle bounds)
        {
            string text = PrimaryMarket == null ? "No market" : "Loading data...";
            using (var brush = new SolidBrush(mDisplayProperties.ForeColor))
            using (var fmt = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center })
                g.DrawString(text, Font, brush, bounds, fmt);
        }

        void IOutputRenderer.RenderToDevice(PaintEventArgs p)
        {
            using (var brush = new SolidBrush(mDisplayProperties.BackColor))
                p.Graphics.FillRectangle(brush, p.ClipRectangle);
            PaintChart(p.Graphics, p.ClipRectangle);
        }

        Size IOutputRenderer.RenderSize
        {
            get { return ClientSize; }
        }

        /// <summary>
        /// The chart as a bitmap of its size.
        /// </summary>
        public Bitmap GetImage()
        {
            var bmp = new Bitmap(Math.Max(1, ClientSize.Width), Math.Max(1, ClientSize.Height), PixelFormat.Format32bppArgb);
            using (var g = Graphics.FromImage(bmp))
                ((IOutputRenderer)this).RenderToDevice(new PaintEventArgs(g, new Rectangle(Point.Empty, bmp.Size)));
            return bmp;
        }

        public void CopyImageToClipboard()
        {
            try
            {
                using (var img = GetImage())
                    Clipboard.SetDataObject(new Bitmap(img), true);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("TradeChart.CopyImageToClipboard(), Error: {0}", ex);
            }
        }

        public PrintDocument GetPrintDocument()
        {
            return new ChartPrintDocument(this);
        }

        #endregion

        #region IConfigHost

        private Action<List<ConfigParameter>> mGetAdditionalConfigParameters;

        public event EventHandler<ConfigChangedEventArgs> ConfigurationChanged;

        public ConfigContext ConfigContext { get { return ChartSettings.ConfigContext; } }

        /// <summary>
        /// The chart's properties, its display properties and each study's settings, then what
        /// the host adds (GetAdditionalConfigurationParameters).
        /// </summary>
        public IEnumerable<ConfigParameter> GetConfigurationParameters()
        {
            var items = new List<ConfigParameter>();
            int groupId = 0;
            items.AddRange(ConfigUtil.GetObjectConfigParameters(this, mChartProperties, groupId++, false, ConfigContext));
            items.AddRange(ConfigUtil.GetObjectConfigParameters(this, mDisplayProperties, groupId++, false, ConfigContext));
            foreach (var study in mStudies)
            {
                items.AddRange(ConfigUtil.GetObjectConfigParameters(this, study, groupId++, false, ConfigContext));
                var ex = study as IConfigurableEx;
                if (ex != null)
                    items.AddRange(ex.GetExConfigParameters(groupId - 1));
            }
            mGetAdditionalConfigParameters?.Invoke(items);
            return items;
        }

        public void GetAdditionalConfigurationParameters(Action<List<ConfigParameter>> getparams)
        {
            mGetAdditionalConfigParameters = getparams;
        }

        public void PostConfig(PostConfigArgs e)
        {
            ReloadChart("Configuration changed.");
        }

        public void RaiseConfigChanged()
        {
            OnChartConfigChanged();
            try
            {
                ConfigurationChanged?.Invoke(this, new ConfigChangedEventArgs());
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("TradeChart.RaiseConfigChanged(), Event handler raised an exception: {0}", ex);
            }
        }

        #endregion

        #region Settings

        /// <summary>
        /// Writes the chart's properties, its interval and its studies' settings.
        /// </summary>
        public void SaveSettings(XmlNode node)
        {
            if (node == null) return;
            var doc = node.OwnerDocument ?? (XmlDocument)node;
            var props = doc.CreateElement("ChartProperties");
            node.AppendChild(props);
            ConfigUtil.SaveConfigSettings(mChartProperties, props, false, false, ChartSettings.ConfigContext, true);

            var display = doc.CreateElement("DisplayProperties");
            node.AppendChild(display);
            ConfigUtil.SaveConfigSettings(mDisplayProperties, display, false, false, ChartSettings.ConfigContext, true);

            var interval = doc.CreateElement("BarInterval");
            interval.SetAttribute("ChartType", BarInterval.ChartType.ToString());
            interval.SetAttribute("Interval", BarInterval.Interval.ToString());
            interval.SetAttribute("Period", BarInterval.Period.ToString());
            node.AppendChild(interval);

            // the built-in studies with their panels (0 is the main panel) and their settings;
            // the bars' settings under PrimaryBars
            var studies = doc.CreateElement("Studies");
            node.AppendChild(studies);
            if (mPrimaryBars != null)
            {
                var bars = doc.CreateElement("PrimaryBars");
                studies.AppendChild(bars);
                ConfigUtil.SaveConfigSettings(mPrimaryBars, bars, false, false, ChartSettings.ConfigContext, true);
            }
            foreach (var study in mStudies)
            {
                if (study == mPrimaryBars || study == mSecondaryBars) continue;
                string id = GetStudyId(study);
                if (id == null)
                {
                    Tracing.InfoTrace("TradeChart.SaveSettings(), Study {0} is not a built-in study and is not saved.", study.GetType().Name);
                    continue;
                }
                var element = doc.CreateElement("Study");
                element.SetAttribute("id", id);
                element.SetAttribute("panel", Math.Max(0, mPanels.IndexOf(study.Panel)).ToString());
                studies.AppendChild(element);
                ConfigUtil.SaveConfigSettings(study, element, false, true, ChartSettings.ConfigContext, true);
            }

            // each panel's settings (scales, summaries …)
            for (int i = 0; i < mPanels.Count; i++)
            {
                var element = doc.CreateElement("Panel");
                element.SetAttribute("index", i.ToString());
                ConfigUtil.SaveConfigSettings(mPanels[i], element, false, true, ChartSettings.ConfigContext, true);
                if (element.HasChildNodes)
                    studies.AppendChild(element);
            }

            // the drawing tools that are finished: their anchors (time in ticks, offset, value)
            // and settings
            var tools = doc.CreateElement("DrawingTools");
            studies.AppendChild(tools);
            for (int i = 0; i < mPanels.Count; i++)
            {
                foreach (var uo in mPanels[i].GetUserObjects())
                {
                    if (!uo.IsComplete || !Enum.IsDefined(typeof(ChartTool), uo.Type) || uo.Points == null)
                        continue;
                    var element = doc.CreateElement("Tool");
                    element.SetAttribute("type", uo.Type.ToString());
                    element.SetAttribute("panel", i.ToString());
                    element.SetAttribute("market", uo.Market.ToString());
                    foreach (var pt in uo.Points)
                    {
                        var point = doc.CreateElement("Point");
                        point.SetAttribute("time", pt.Time.Ticks.ToString(System.Globalization.CultureInfo.InvariantCulture));
                        point.SetAttribute("offset", pt.Offset.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
                        point.SetAttribute("value", pt.Value.ToString("R", System.Globalization.CultureInfo.InvariantCulture));
                        element.AppendChild(point);
                    }
                    tools.AppendChild(element);
                    ConfigUtil.SaveConfigSettings(uo, element, false, true, ChartSettings.ConfigContext, true);
                }
            }
        }

        /// <summary>
        /// Reads what SaveSettings wrote.
        /// </summary>
        public void LoadSettings(XmlNode node)
        {
            if (node == null) return;
            var props = node.SelectSingleNode("ChartProperties");
            if (props != null)
                ConfigUtil.RestoreConfigSettings(mChartProperties, props, false, ChartSettings.ConfigContext);
            var display = node.SelectSingleNode("DisplayProperties");
            if (display != null)
                ConfigUtil.RestoreConfigSettings(mDisplayProperties, display, false, ChartSettings.ConfigContext);
            var interval = node.SelectSingleNode("BarInterval") as XmlElement;
            if (interval != null)
            {
                ChartType type;
                ChartInterval unit;
                int period;
                if (Enum.TryParse(interval.GetAttribute("ChartType"), out type) &&
                    Enum.TryParse(interval.GetAttribute("Interval"), out unit) &&
                    int.TryParse(interval.GetAttribute("Period"), out period))
                    ResetPrimaryChartingInterval(new BarInterval(type, unit, period, 0d));
            }

            // the studies need the market's bars: kept until LoadChart when there are none yet
            mPendingStudies = node.SelectSingleNode("Studies");
            if (mMainPanel != null)
                RestoreStudies();
        }

        private XmlNode mPendingStudies;

        /// <summary>
        /// One drawing tool SaveSettings wrote, in its panel (by the saved panel numbers, as the
        /// studies put them back).
        /// </summary>
        private void RestoreDrawingTool(XmlElement element, Dictionary<int, ChartPanel> panels)
        {
            var inv = System.Globalization.CultureInfo.InvariantCulture;
            ChartTool tool;
            StudyMarket market;
            int index;
            ChartPanel panel;
            if (!Enum.TryParse(element.GetAttribute("type"), out tool) ||
                !Enum.TryParse(element.GetAttribute("market"), out market) ||
                !int.TryParse(element.GetAttribute("panel"), out index) ||
                !panels.TryGetValue(index, out panel))
            {
                Tracing.WarnTrace("TradeChart.RestoreDrawingTool(), Skipped: {0}", element.OuterXml);
                return;
            }
            var points = new List<AnchorPoint>();
            foreach (XmlElement point in element.SelectNodes("Point"))
            {
                long ticks;
                float offset;
                double value;
                if (!long.TryParse(point.GetAttribute("time"), System.Globalization.NumberStyles.Integer, inv, out ticks) ||
                    !float.TryParse(point.GetAttribute("offset"), System.Globalization.NumberStyles.Float, inv, out offset) ||
                    !double.TryParse(point.GetAttribute("value"), System.Globalization.NumberStyles.Float, inv, out value))
                {
                    Tracing.WarnTrace("TradeChart.RestoreDrawingTool(), Bad point: {0}", point.OuterXml);
                    return;
                }
                points.Add(new AnchorPoint(new DateTime(ticks), offset, value));
            }
            var uo = UserObject.CreateUserObject(tool, panel, market, points.ToArray(), false);
            if (uo == null)
            {
                Tracing.WarnTrace("TradeChart.RestoreDrawingTool(), The tool {0} cannot be created.", tool);
                return;
            }
            ConfigUtil.RestoreConfigSettings(uo, element, true, ChartSettings.ConfigContext);
            panel.AddUserObject(uo);
        }

        /// <summary>
        /// Puts back the studies SaveSettings wrote, in place of those the chart has.
        /// </summary>
        private void RestoreStudies()
        {
            var node = mPendingStudies;
            mPendingStudies = null;
            if (node == null) return;
            try
            {
                ClearStudies();
                ClearDrawingTools();
                var bars = node.SelectSingleNode("PrimaryBars");
                if (bars != null && mPrimaryBars != null)
                    ConfigUtil.RestoreConfigSettings(mPrimaryBars, bars, false, ChartSettings.ConfigContext);
                var panels = new Dictionary<int, ChartPanel> { { 0, mMainPanel } };
                foreach (XmlElement element in node.SelectNodes("Study"))
                {
                    int index;
                    if (!int.TryParse(element.GetAttribute("panel"), out index)) index = 0;
                    ChartPanel panel;
                    bool newPanel = !panels.TryGetValue(index, out panel);
                    if (newPanel)
                        panel = new ChartPanel(this);
                    var study = StudyFactory.CreateStudy(element.GetAttribute("id"), Guid.NewGuid().ToString(), panel, BarInterval, mPrimaryMarket, ChartSettings.UserRole);
                    if (study == null)
                    {
                        Tracing.WarnTrace("TradeChart.RestoreStudies(), The study {0} cannot be created.", element.GetAttribute("id"));
                        continue;
                    }
                    if (newPanel)
                    {
                        panels[index] = panel;
                        mPanels.Add(panel);
                    }
                    ConfigUtil.RestoreConfigSettings(study, element, true, ChartSettings.ConfigContext);
                    AddStudy(study);
                }

                foreach (XmlElement element in node.SelectNodes("Panel"))
                {
                    int index;
                    ChartPanel panel;
                    if (int.TryParse(element.GetAttribute("index"), out index) && panels.TryGetValue(index, out panel))
                        ConfigUtil.RestoreConfigSettings(panel, element, true, ChartSettings.ConfigContext);
                }

                foreach (XmlElement element in node.SelectNodes("DrawingTools/Tool"))
                    RestoreDrawingTool(element, panels);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("TradeChart.RestoreStudies(), Error: {0}", ex);
            }
        }

        #endregion
    }
}
