/*
 * A Windows Forms control that draws a list of markets side by side on a shared category axis, one
 * category per market, in one or more stacked chart panels that all show the selected comparison.
 * SetMarkets reuses, subscribes and releases market objects. SetupCharts then rebuilds the
 * categories, the panel comparisons and the cached per-market bar providers. A 100 ms Windows
 * Forms timer pulls buffered historic and live data from the data manager and repaints only when
 * something changed. Painting goes through an off-screen bitmap that RefreshLayout measures
 * against and DoRefresh marks stale. Settings round-trip through XML, with each comparison's
 * options cached by comparison ID so they survive switching between comparisons.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.Xml;
using System.ComponentModel;

using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.ComparativeChart.Studies;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.ComparativeChart.Chart;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.WinAPI;

namespace DALLEDEX.T4Chart.ComparativeChart
{
    /// <summary>
    /// Implements IConfigHost so a configuration UI can list and apply the settings of the
    /// comparisons, panels, chart properties, 3D options and category axis as one flat set.
    /// </summary>
    [System.CLSCompliant(false)]
    public class ComparativeChart : Control, IConfigHost
    {
        /// <summary>
        /// Builds the chart in dependency order: paint styles, the optional user level from app
        /// settings, chart properties, data manager, flush timer, category axis, and one default
        /// panel showing the NetChgPctComparison definition. The timer is created but not started
        /// here; SetMarkets or LoadDemo start it.
        /// </summary>
        public ComparativeChart()
        {
            if (!DesignMode)
            {
                // UserPaint together with AllPaintingInWmPaint sends all drawing through OnPaint
                // and the back buffer, and ResizeRedraw invalidates the whole control whenever its
                // size changes.
                SetStyle(ControlStyles.UserPaint |
                         ControlStyles.ResizeRedraw |
                         ControlStyles.AllPaintingInWmPaint, true);
            }

            // A missing key keeps the field's Basic default; a value Enum.Parse cannot map to a
            // ConfigUserLevel member throws, and the catch falls back to Basic.
            try
            {
                if (System.Configuration.ConfigurationManager.AppSettings["ChartConfigUserLevel"] != null)
                {
                    string level = System.Configuration.ConfigurationManager.AppSettings["ChartConfigUserLevel"];
                    mConfigUserLevel = (ConfigUserLevel)Enum.Parse(typeof(ConfigUserLevel), level);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ComparativeChart(), Error parsing ConfigUserLevel from the system configuration. Using the default value 'Basic' : {0}", ex);
                mConfigUserLevel = ConfigUserLevel.Basic;
            }

            // Created before anything else because ComparisonType, BarInterval, layout and
            // painting all read or forward to these properties.
            mChartProperties = new ChartProperties(this);

            mDataMgr = new ChartDataManager();
            mFlushTimer = new System.Windows.Forms.Timer();
            // Each tick runs OnUpdateTimer, which is the only path here that moves new data into
            // the panels.
            mFlushTimer.Tick += new EventHandler(mFlushTimer_Tick);
            mFlushTimer.Interval = mFlushTimerInterval;

            mCategoryAxis = new CategoryAxis();
            // Any scale change on the axis, such as scrolling or zooming, forces a full relayout
            // and repaint.
            mCategoryAxis.ScaleChanged += new EventHandler(mCategoryAxis_ScaleChanged);

            mCurrentComparison = Studies.Comparison.GetDefinition(typeof(NetChgPctComparison));

            // Every panel shares this one category axis and 3D option set, so all panels line up
            // on the same categories.
            ChartPanel panel = new ChartPanel(this, mCategoryAxis, mView3DOptions);
            panel.SetComparison(mCurrentComparison);

            mPanels.Add(panel);

            mBarArgs = DataLoadArgs.Bar1Day;
        }

        /// <summary>
        /// Runs base disposal first, then a once-only release guarded by mDisposed. The timer is
        /// stopped and unhooked before the data manager goes, so no queued tick reaches a disposed
        /// manager. Errors while releasing are traced, not rethrown.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);

            if (!mDisposed)
            {
                if (mFlushTimer != null)
                {
                    mFlushTimer.Stop();
                    mFlushTimer.Tick -= new EventHandler( mFlushTimer_Tick );
                    mFlushTimer.Dispose();
                    mFlushTimer = null;
                }

                try
                {
                    if (mDataMgr != null)
                    {
                        mDataMgr.Dispose();
                        mDataMgr = null;
                    }

                    // Every held market is disposed, including reused ones, and the list is
                    // emptied so a later call finds nothing to release.
                    foreach (IMarket market in mMarkets)
                    {
                        market.Dispose();
                    }
                    mMarkets.Clear();
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("ComparativeChart.Dispose(), Error: {0}", ex.ToString());
                }
            }

            // Set on both the disposing and the finalizer path, so a second Dispose call skips the
            // release block.
            mDisposed = true;
        }

        #region HighlightData event and handler
        /// <summary>
        /// Raised by HighlightDataPoint only when the highlight text differs from the last one
        /// reported.
        /// </summary>
        public event EventHandler<HighlightEventArgs> HighlightData;

        /// <summary>
        /// Subscriber exceptions are traced and swallowed so a failing handler cannot break the
        /// mouse-move path that raises this event.
        /// </summary>
        private void OnHighlightData(HighlightEventArgs e)
        {
            try
            {
                if (HighlightData != null)
                {
                    HighlightData(this, e);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ComparativeChart.OnHighlightData(), HighlightData event handler raised an unhandled exception: {0}", ex);
            }
        }
        #endregion

        #region ConfigChanged event and handler
        /// <summary>
        /// Raised after settings load, after SetupCharts and when the configuration host reports a
        /// change.
        /// </summary>
        public event EventHandler<ConfigChangedEventArgs> ConfigurationChanged;

        /// <summary>
        /// Flattens the object tree into one list. Each panel adds its comparison, then itself, and
        /// each object gets the next value of a running index. Example with two panels: comparison
        /// 0, panel 1, comparison 2, panel 3, then chart properties 4, 3D options 5 and category
        /// axis 6.
        /// </summary>
        IEnumerable<ConfigParameter> IConfigHost.GetConfigurationParameters()
        {
            // we will concatenate all parameters to objects as we don't support a true (tree-based) configuration tree (yet)
            var parameters = new List<ConfigParameter>();

            int spi = 0;
            foreach (ChartPanel panel in mPanels)
            {
                parameters.AddRange(
                    ConfigUtil.GetObjectConfigParameters(this, panel.Comparison, spi++, false, ChartSettings.ConfigContext));

                parameters.AddRange(
                    ConfigUtil.GetObjectConfigParameters(this, panel, spi++, false, ChartSettings.ConfigContext));
            }

            parameters.AddRange(ConfigUtil.GetObjectConfigParameters(this, mChartProperties, spi++, false, ChartSettings.ConfigContext));
            parameters.AddRange(ConfigUtil.GetObjectConfigParameters(this, mView3DOptions, spi++, false, ChartSettings.ConfigContext));
            parameters.AddRange(ConfigUtil.GetObjectConfigParameters(this, mCategoryAxis, spi++, false, ChartSettings.ConfigContext));

            return parameters;
        }

        ConfigContext IConfigHost.ConfigContext
        {
            get
            {
                return ChartSettings.ConfigContext;
            }
        }

        void IConfigHost.RaiseConfigChanged()
        {
            OnChartConfigChanged();
        }

        /// <summary>
        /// After the configuration UI applies settings, a full refresh recomputes the layout and
        /// redraws the buffer.
        /// </summary>
        void IConfigHost.PostConfig(PostConfigArgs e)
        {
            DoRefresh(false);
        }

        /// <summary>
        /// Handler exceptions are traced and swallowed, matching OnHighlightData.
        /// </summary>
        internal void OnChartConfigChanged()
        {
            if (ConfigurationChanged != null)
            {
                try
                {
                    ConfigurationChanged(this, ConfigChangedEventArgs.Empty);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("ComparativeChart.OnChartConfigChanged(), ConfigurationChanged event handler raised an unhandled exception: {0}", ex);
                }
            }
        }
        #endregion

        /// <summary>
        /// Setting a comparison reruns SetupCharts. That stores the outgoing comparison's settings
        /// from panel 0 and applies any cached settings for the new one.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public ComparisonDef Comparison
        {
            get { return mCurrentComparison; }
            set 
            {
                mCurrentComparison = value; 
                SetupCharts();
            }
        }
 
        /// <summary>
        /// Stored on the chart properties; this control keeps no copy of it.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public ComparisonType ComparisonType
        {
            get { return mChartProperties.ComparisonType; }
            set { mChartProperties.ComparisonType = value; }
        }

        /// <summary>
        /// The getter reads the active load args, while the setter writes to the chart properties.
        /// The load args change only when HistoricBarInterval receives a different interval, which
        /// also rebuilds the charts.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public BarInterval BarInterval
        {
            get { return mBarArgs.BarInterval; }
            set { mChartProperties.BarInterval = value; }
        }

        /// <summary>
        /// Replaces any earlier image for the same mode. OnPaint draws the image in the top-right
        /// corner of each market's category slot, and no repaint is triggered here.
        /// </summary>
        public void SetMarketModeImage(MarketMode mode, Image img)
        {
            mMarketModeImages[mode] = img;
        }

        /// <summary>
        /// The Standard user role passes true, which is the flag Comparison.GetAvailableComparisons
        /// uses to select its list.
        /// </summary>
        public ICollection<ComparisonDef> GetAvailableComparisons()
        {
            return Studies.Comparison.GetAvailableComparisons(ChartSettings.UserRole == UserRole.Standard);
        }

        /// <summary>
        /// Returns a copy, so callers can reorder or edit the list without touching the chart's own
        /// markets.
        /// </summary>
        public List<IMarket> GetMarkets()
        {
            return new List<IMarket>(mMarkets);
        }

        /// <summary>
        /// Replaces the displayed markets. Markets already held are reused by MarketID and keep
        /// their subscriptions. New markets are hooked, subscribed and initialized. Markets no
        /// longer listed are cleared from the data manager, unhooked and disposed. Null entries
        /// become the shared EmptyMarket placeholder. The list is capped at MaxMarkets.
        /// </summary>
        public void SetMarkets(IList<IMarket> markets)
        {
            //
            // if the markets don't change, don't update the chart
            //
            if (mMarkets.Count == markets.Count)
            {
                bool dirty = false;
                for (int i = 0; i < markets.Count; i++)
                {
                    if (mMarkets[i].MarketID != (markets[i] ?? EmptyMarket.Instance).MarketID)
                    {
                        dirty = true;
                        break;
                    }
                }

                if (!dirty)
                {
                    // no changes
                    return;
                }
            }

            // The axis is cleared here and rebuilt from the new market list when SetupCharts runs
            // below.
            mCategoryAxis.Clear();

            // Dispose sets the data manager to null, so a chart that is reused after disposal gets
            // a fresh one.
            if (mDataMgr == null)
            {
                mDataMgr = new ChartDataManager();
            }

            // The old markets act as a pool. A matched entry is removed from the pool so it is
            // reused at most once. With new [A, A], the first A takes the old object and the
            // second A is subscribed as a new market.
            var oldmarkets = new List<IMarket>(mMarkets);
            mMarkets.Clear();

            // MaxMarkets of 0 or less means no cap. With MaxMarkets 5 and 8 markets given, only
            // the first 5 are kept, and the other 3 are never subscribed.
            int maxmarkets = mChartProperties.MaxMarkets > 0 ? mChartProperties.MaxMarkets : int.MaxValue;
            for (int i = 0; i < Math.Min(maxmarkets, markets.Count); i++)
            {
                IMarket newmkt = markets[i];
                IMarket mkt = null;

                if (newmkt != null)
                {
                    for (int j = 0; j < oldmarkets.Count; j++)
                    {
                        var market = oldmarkets[j];
                        if (market.MarketID == newmkt.MarketID)
                        {
                            mkt = market;
                            oldmarkets.RemoveAt(j);
                            break;
                        }
                    }
                }
                else
                {
                    // The placeholder is never subscribed or initialized, and CheckDataLoad skips
                    // it.
                    mkt = EmptyMarket.Instance;
                }

                if (mkt == null)
                {
                    mkt = newmkt;
                    // The details handler is hooked before subscribing and initializing, so
                    // updates raised during those calls are already counted.
                    mkt.MarketDetailsUpdate += new EventHandler(imkt_MarketDetailsUpdate);

                    mkt.SubscribeToMarketData();
                    mkt.Initialize();

                    mMarkets.Add(mkt);
                }
                else
                {
                    mMarkets.Add(mkt);
                }
            }

            // Whatever is left in the pool is no longer displayed, so its cached data, event hook
            // and resources are all released.
            foreach (var market in oldmarkets)
            {
                mDataMgr.ClearMarket(market);
                market.MarketDetailsUpdate -= new EventHandler(imkt_MarketDetailsUpdate);
                market.Dispose();
            }

            // Rebuilds the categories and panel data from the new market order before the repaint
            // below.
            SetupCharts();
            // The flush timer only has work to do while at least one market is shown.
            if (mMarkets.Count > 0 && !mFlushTimerActive)
            {
                if (mFlushTimer != null)
                {
                    mFlushTimer.Start();
                }
            }
            else if (mMarkets.Count == 0 && mFlushTimerActive)
            {
                if (mFlushTimer != null)
                {
                    mFlushTimer.Stop();
                }
            }
            DoRefresh(false);
        }

        /// <summary>
        /// Replaces all markets with ten DummyMarket instances that trade on their own. Unlike
        /// SetMarkets, the panels reload data directly and SetupCharts is not run, so the category
        /// names are not rebuilt. The timer is started without a null check, so this expects an
        /// undisposed chart.
        /// </summary>
        public void LoadDemo()
        {
            if (mDataMgr == null)
            {
                mDataMgr = new ChartDataManager();
            }

            // dispose any markets
            foreach (IMarket market in mMarkets)
            {
                mDataMgr.ClearMarket(market);
                market.MarketDetailsUpdate -= new EventHandler(imkt_MarketDetailsUpdate);
                market.Dispose();
            }
            mMarkets.Clear();

            // Each dummy market is hooked before subscribing, as in SetMarkets, so its detail
            // updates drive the timer's live-data repaint.
            for (int i = 0; i < 10; i++)
            {
                var mkt = new DALLEDEX.T4Chart.MarketData.Dummy.DummyMarket();
                mkt.AutoTrading = true;

                mkt.MarketDetailsUpdate += new EventHandler(imkt_MarketDetailsUpdate);
                mkt.SubscribeToMarketData();
                mkt.Initialize();
                mMarkets.Add(mkt);
            }

            foreach (ChartPanel panel in mPanels)
            {
                panel.ReloadData(mMarkets);
            }

            mFlushTimer.Start();
            DoRefresh(false);
        }

        /// <summary>
        /// Stops the timer and releases every market, then repaints. The panels and axis are left
        /// unchanged, and the data manager is used without a null check.
        /// </summary>
        public void Clear()
        {
            if (mFlushTimer != null)
            {
                mFlushTimer.Stop();
            }

            foreach (IMarket market in mMarkets)
            {
                mDataMgr.ClearMarket(market);
                market.MarketDetailsUpdate -= new EventHandler(imkt_MarketDetailsUpdate);
                market.Dispose();
            }
            mMarkets.Clear();

            DoRefresh(false);
        }

        /// <summary>
        /// Writes a CChart element containing the chart properties, a Comparisons element with the
        /// active ID and one Comparison element per cached comparison, and optional CatAxis, V3D
        /// and Panel elements. Markets are not written. The live comparison is cached first so
        /// unsaved edits are included. Errors are traced, and any partial output is not appended.
        /// </summary>
        public void SaveChartSettings(XmlNode xmlParentNode)
        {
            try
            {
                // this will capture the settings only, but not the root markets
                // the market settings will be saved on the workspace currently
                XmlElement xmlChartSettings = xmlParentNode.OwnerDocument.CreateElement("CChart");
                ConfigUtil.SaveConfigSettings(mChartProperties, xmlChartSettings, false, false, ChartSettings.ConfigContext, true);

                XmlElement xmlCompSettings = xmlParentNode.OwnerDocument.CreateElement("Comparisons");
                xmlChartSettings.AppendChild(xmlCompSettings);
                xmlCompSettings.SetAttribute("active", mCurrentComparison.ID);

                SaveCurrentComparisonSettings();

                SaveCurrentComparisonSettings();
                
                // save all comparison settings
                foreach (string compID in mCachedComparisonSettings.Keys)
                {
                    XmlDocument settings = mCachedComparisonSettings[compID];
                    // ImportNode is needed because each cached Comparison element belongs to its
                    // own XmlDocument; FirstChild is that Comparison root element.
                    xmlCompSettings.AppendChild(xmlCompSettings.OwnerDocument.ImportNode(settings.FirstChild, true));
                }

                XmlElement xmlCatAxis = xmlChartSettings.OwnerDocument.CreateElement("CatAxis");
                ConfigUtil.SaveConfigSettings(mCategoryAxis, xmlCatAxis, false, false, ChartSettings.ConfigContext, true);
                // Empty sub-elements are left out, so an axis with nothing saved adds no CatAxis
                // node.
                if (xmlCatAxis.Attributes.Count > 0 || xmlCatAxis.ChildNodes.Count > 0)
                {
                    xmlChartSettings.AppendChild(xmlCatAxis);
                }

                XmlElement xmlView3D = xmlChartSettings.OwnerDocument.CreateElement("V3D");
                ConfigUtil.SaveConfigSettings(mView3DOptions, xmlView3D, false, false, ChartSettings.ConfigContext, true);
                if (xmlView3D.Attributes.Count > 0 || xmlView3D.ChildNodes.Count > 0)
                {
                    xmlChartSettings.AppendChild(xmlView3D);
                }

                foreach (ChartPanel panel in mPanels)
                {
                    XmlElement xmlPanel = xmlChartSettings.OwnerDocument.CreateElement("Panel");
                    ConfigUtil.SaveConfigSettings(panel, xmlPanel, false, false, ChartSettings.ConfigContext, true);
                    if (xmlPanel.Attributes.Count > 0 || xmlPanel.ChildNodes.Count > 0)
                    {
                        xmlChartSettings.AppendChild(xmlPanel);
                    }
                }

                // Comparisons is always appended above, so on a normal run CChart has at least one
                // child and is always added to the parent.
                if (xmlChartSettings.Attributes.Count > 0 || xmlChartSettings.ChildNodes.Count > 0)
                {
                    xmlParentNode.AppendChild(xmlChartSettings);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ComparativeChart.SaveChartSetting(), Error: {0}", ex);
            }
        }

        /// <summary>
        /// Expects the parent node that SaveChartSettings wrote into, not the CChart element
        /// itself. It restores properties, the active comparison, the cached per-comparison XML,
        /// the axis, the 3D options and the panels, then applies everything through SetupCharts.
        /// The change event and refresh run even when the restore throws part-way.
        /// </summary>
        public void LoadChartSettings(XmlNode xmlChartSettings)
        {
            if (xmlChartSettings == null)
                return;

            try
            {
                XmlNode xmlCompSettings = xmlChartSettings.SelectSingleNode("child::CChart");
                if (xmlCompSettings != null)
                {
                    ConfigUtil.RestoreConfigSettings(mChartProperties, xmlCompSettings, false, ChartSettings.ConfigContext);

                    // Cached settings from earlier comparisons are dropped, so only the
                    // comparisons in this XML keep custom options.
                    mCachedComparisonSettings.Clear();

                    var xmlComparisons = xmlCompSettings.SelectSingleNode("child::Comparisons");
                    // A CChart without a Comparisons child makes this lookup throw, and the catch
                    // below ends the restore at this point.
                    if (xmlComparisons.Attributes["active"] != null)
                    {
                        var comparison = Studies.Comparison.GetComparisonDef(
                            xmlComparisons.Attributes["active"].Value, 
                            ChartSettings.UserRole == UserRole.Standard);

                        // sometimes we expose less features for standard mode
                        if (comparison != null)
                        {
                            // An ID the current role cannot use, or an unknown ID, returns null
                            // and falls back to the default NetChgPctComparison definition.
                            mCurrentComparison = comparison;
                        }
                        else
                        {
                            mCurrentComparison = Studies.Comparison.GetDefinition(typeof(NetChgPctComparison));
                        }
                    }

                    // restore all comparison settings
                    foreach (XmlElement xmlComp in xmlComparisons.ChildNodes)
                    {
                        // Each element is copied into its own document, rooted at the Comparison
                        // element, which is the shape SaveCurrentComparisonSettings produces and
                        // RestoreCurrentComparisonSettings reads. An element without an id
                        // attribute throws here.
                        XmlDocument settings = new XmlDocument();
                        settings.AppendChild(settings.ImportNode(xmlComp, true));
                        string compID = xmlComp.Attributes["id"].Value;
                        mCachedComparisonSettings[compID] = settings;
                    }

                    var xmlCatAxis = xmlCompSettings.SelectSingleNode("child::CatAxis");
                    ConfigUtil.RestoreConfigSettings(mCategoryAxis, xmlCatAxis, false, ChartSettings.ConfigContext);

                    var xmlView3D = xmlCompSettings.SelectSingleNode("child::V3D");
                    ConfigUtil.RestoreConfigSettings(mView3DOptions, xmlView3D, false, ChartSettings.ConfigContext);

                    // Panels are recreated from the XML with the shared axis and 3D options; their
                    // comparisons are assigned later by SetupCharts.
                    mPanels.Clear();
                    foreach (XmlNode xmlPanel in xmlCompSettings.SelectNodes("child::Panel"))
                    {
                        ChartPanel panel = new ChartPanel(this, mCategoryAxis, mView3DOptions);
                        ConfigUtil.RestoreConfigSettings(panel, xmlPanel, false, ChartSettings.ConfigContext);
                        mPanels.Add(panel);
                    }
                }

                // At least one panel must exist, because the comparison cache code always works
                // through mPanels[0].
                if (mPanels.Count == 0)
                {
                    ChartPanel panel = new ChartPanel(this, mCategoryAxis, mView3DOptions);
                    mPanels.Add(panel);
                }

                SetupCharts();

                // Every role other than Standard is switched to the Current comparison type after
                // loading.
                if (ChartSettings.UserRole != UserRole.Standard)
                {
                    mChartProperties.ComparisonType = ComparisonType.Current;
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ComparativeChart.LoadChartSettings(), Error: {0}", ex);
            }

            OnChartConfigChanged();
            DoRefresh(false);
        }

        #region Interface Methods
        /// <summary>
        /// On the category axis, the category index maps straight to mMarkets because SetupCharts
        /// adds categories in market order. Elsewhere, the first panel whose hit test passes
        /// chooses the market. Returns null for disposed or empty charts and for misses, and can
        /// return the EmptyMarket placeholder.
        /// </summary>
        public DALLEDEX.T4Chart.MarketData.IMarket GetMarketAtPoint(Point pt)
        {
            if (IsDisposed || mMarkets.Count == 0)
            {
                return null;
            }

            if (mCategoryAxisRect.Contains(pt))
            {
                int catidx = mCategoryAxis.GetPositionCategoryIndex(pt.X);
                if (catidx >= 0 && catidx < mMarkets.Count)
                {
                    return mMarkets[catidx];
                }
            }
            else
            {
                ChartPanel hitpanel = null;
                foreach (ChartPanel panel in mPanels)
                {
                    if (panel.HitTest(pt.X, pt.Y))
                    {
                        hitpanel = panel;
                        break;
                    }
                }

                if (hitpanel != null)
                {
                    return hitpanel.GetHighlightedMarket(pt);
                }
            }

            return null;
        }
        #endregion

        #region Overrides
        /// <summary>
        /// Routes the public Refresh through DoRefresh(false), so an outside refresh also
        /// recomputes the layout and redraws the buffer.
        /// </summary>
        public override void Refresh()
        {
            DoRefresh(false);
        }

        /// <summary>
        /// At runtime nothing is drawn here, because OnPaint covers the client area from the back
        /// buffer, which avoids a background flash; design mode only fills with the workspace
        /// color.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs e)
        {
            if (DesignMode)
            {
                e.Graphics.Clear(SystemColors.AppWorkspace);
            }
        }

        /// <summary>
        /// Redraws the back buffer in layers when it is not current: background and border,
        /// category axis, market mode icons, then the panels. It then copies only the invalid
        /// region to the screen. Any render error is traced, and the screen keeps whatever was
        /// there.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            try
            {
                bool preserveBuffer = mBackBufferCurrent;
                if (preserveBuffer && mBackBuffer != null)
                {
                    bool bResetHighlightState = true;
                    if (bResetHighlightState)
                    {
                        ResetPaintBuffers();
                        preserveBuffer = false;
                    }
                }

                if (mBackBuffer == null)
                {
                    // Created lazily at the current client size, taking its resolution from the
                    // screen Graphics. A zero-sized client makes the Bitmap constructor throw,
                    // which the outer catch traces.
                    mBackBuffer = new Bitmap(this.ClientSize.Width, this.ClientSize.Height, e.Graphics);
                    // This Graphics stays with the bitmap and is also what RefreshLayout measures
                    // with; RefreshLayout does nothing while it is null.
                    mBackBufferGraphics = Graphics.FromImage(mBackBuffer);
                    preserveBuffer = false;
                }

                if (!preserveBuffer)
                {
                    mBackBufferGraphics.Clear(mChartProperties.ControlBackgroundColor);
                    // The border is drawn in the background color, so it only clears the edge
                    // pixels.
                    ControlPaint.DrawBorder(mBackBufferGraphics, ClientRectangle, 
                        mChartProperties.ControlBackgroundColor, ButtonBorderStyle.Solid);
                }

                if (!preserveBuffer)
                {
                    mCategoryAxis.Paint(mBackBufferGraphics, mCategoryAxisRect, Font, mChartProperties);

                    //
                    // draw mode icons
                    //
                    #region Mode icons
                    GraphicsState gsave = mBackBufferGraphics.Save();
                    try
                    {
                        mBackBufferGraphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality;
                        for (int i = 0; i < mMarkets.Count; i++)
                        {
                            IMarket mkt = mMarkets[i];

                            MarketMode mode = mkt.MarketMode;
                            Image img = null;
                            if (mMarketModeImages.TryGetValue(mode, out img))
                            {
                                // Icon size is a third of the category width, clamped to 8 to 14
                                // pixels. Width 30 gives 10, width 60 gives 14 instead of 20, and
                                // width 18 gives 8 instead of 6.
                                float size = Math.Max(8, Math.Min(mCategoryAxis.IntervalSize / 3f, 14));

                                // The icon's right edge sits 5 pixels inside the right end of slot
                                // i and its top 2 pixels below the axis top. With position 100,
                                // width 30 and size 10, the rectangle spans x 115 to 125.
                                float x = mCategoryAxis.GetCategoryPosition(i) + mCategoryAxis.IntervalSize - 5;
                                float y = mCategoryAxisRect.Top + 2;
                                var iconrect = new RectangleF(x - size, y, size, size);

                                mBackBufferGraphics.DrawImage(img, iconrect);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace("ComparativeChart.OnPaint(), Error rendering market mode: {0}", ex);
                    }
                    finally
                    {
                        // Restores the saved state so the pixel offset change does not affect the
                        // panel painting that follows.
                        mBackBufferGraphics.Restore(gsave);
                    }
                    #endregion

                    //
                    // draw panels
                    //
                    foreach (ChartPanel panel in mPanels)
                    {
                        panel.Paint(mBackBufferGraphics, mChartProperties);
                    }
                }

                // Only the clip rectangle is copied. Source and destination share coordinates
                // because the buffer is the same size as the client or larger. (gdi32's BitBlt,
                // faster on Windows, is not there under Mono.)
                e.Graphics.DrawImage(mBackBuffer, e.ClipRectangle, e.ClipRectangle, GraphicsUnit.Pixel);

                // Marks the buffer as matching the current data and layout until DoRefresh(false),
                // ResetPaintBuffers or a resize clears the flag.
                mBackBufferCurrent = true;
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ComparativeChart.OnPaint(), Render error: {0}", ex);
            }
        }

        /// <summary>
        /// Marks the buffer stale. The bitmap is replaced only when the control grows, and a shrink
        /// keeps the larger bitmap, which OnPaint copies from in shared coordinates. The layout is
        /// then recomputed for the new client rectangle and the control repainted.
        /// </summary>
        protected override void OnSizeChanged(EventArgs e)
        {
            ResetPaintBuffers();

            if (mBackBuffer != null &&
                (mBackBuffer.Width < this.ClientSize.Width || mBackBuffer.Height < this.ClientSize.Height))
            {
                // dispose if size has increased
                mBackBufferGraphics.Dispose();
                mBackBufferGraphics = null;
                mBackBuffer.Dispose();
                mBackBuffer = null;
            }

            base.OnSizeChanged(e);

            RefreshLayout();
            DoRefresh(false);
        }

        /// <summary>
        /// Focuses the chart so it receives wheel input. A captured handler gets the press.
        /// Otherwise a HistBars panel under the cursor gets a 3D handler, left button for Angle and
        /// right button for Depth. A press on the category axis may replace that handler with a
        /// scroller, and a press elsewhere is passed to the hit panel.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            this.Focus();

            if (mMouseTarget != null)
            {
                mMouseTarget.MouseDown(e);
            }
            else
            {
                Point mousept = new Point(e.X, e.Y);
                // The high bit of GetAsyncKeyState is set while the key is physically down.
                bool ctrl = (User32.GetAsyncKeyState(Keys.ControlKey) & 0x8000) != 0;
                bool shift = (User32.GetAsyncKeyState(Keys.ShiftKey) & 0x8000) != 0;
                bool alt = (User32.GetAsyncKeyState(Keys.Menu) & 0x8000) != 0;

                ChartPanel hitpanel = null;
                foreach (ChartPanel panel in mPanels)
                {
                    if (panel.HitTest(mousept.X, mousept.Y))
                    {
                        hitpanel = panel;
                        break;
                    }
                }

                if (hitpanel != null && hitpanel.ComparisonType == ComparisonType.HistBars)
                {
                    if (e.Button == MouseButtons.Left)
                    {
                        mMouseTarget = new Angle3DMouseHandler(this, hitpanel.PanelRect, mousept, Angle3DMouseHandler.MouseMode.Angle);
                    }
                    else if (e.Button == MouseButtons.Right)
                    {
                        mMouseTarget = new Angle3DMouseHandler(this, hitpanel.PanelRect, mousept, Angle3DMouseHandler.MouseMode.Depth);
                    }
                }

                if (mCategoryAxisRect.Contains(mousept))
                {
                    Tracing.InfoTrace("ComparativeChart.OnMOuseDown(), Mouse targeting category axis, zoom: {0}", e.Button == MouseButtons.Right);

                    if (mCategoryAxis.AxisScrollerParams != null)
                    {
                        bool right = e.Button == MouseButtons.Right;
                        // The right button is passed as the zoom flag, matching the trace above
                        // and the horizontal scale cursor set below.
                        mMouseTarget = CategoryAxis.Scroller.CreateScroller(mCategoryAxis.AxisScrollerParams, 
                            new Point(e.X, e.Y), right);

                        if (right)
                        {
                            ChangeCursor(ChartCursors.HScaleAdj);
                        }
                    }
                }
                else if (hitpanel != null)
                {
                    hitpanel.MouseDown(e);
                }
            }
        }

        /// <summary>
        /// Releases the captured handler. A 3D handler that never activated also raises the base
        /// MouseUp, so a plain click still reaches MouseUp subscribers; other captured releases do
        /// not raise it.
        /// </summary>
        protected override void OnMouseUp(MouseEventArgs e)
        {
            if (mMouseTarget != null)
            {
                if (mMouseTarget is Angle3DMouseHandler)
                {
                    var h = mMouseTarget as Angle3DMouseHandler;
                    if (!h.Activated)
                    {
                        base.OnMouseUp(e);
                    }
                }

                Tracing.InfoTrace("ComparativeChart.OnMouseUp(), Releasing target: {0}", mMouseTarget);

                mMouseTarget.MouseUp(e);
                mMouseTarget = null;
            }
            else
            {
                base.OnMouseUp(e);
            }
        }

        /// <summary>
        /// A captured handler consumes every move and no MouseMove event is raised. Otherwise
        /// hovering the axis highlights a market, and hovering a panel highlights whatever data
        /// point that panel reports, or clears the highlight on a miss.
        /// </summary>
        protected override void OnMouseMove(MouseEventArgs e)
        {
            if (mMouseTarget != null)
            {
                mMouseTarget.MouseMove(e);
            }
            else
            {
                base.OnMouseMove(e);
                Point mousept = new Point(e.X, e.Y);

                if (mCategoryAxisRect.Contains(mousept))
                {
                    int catidx = mCategoryAxis.GetPositionCategoryIndex(mousept.X);
                    // In Current mode the category index picks a market across all series, with
                    // series -1. In HistBars mode the same index is passed as the series with
                    // category 0.
                    if (mChartProperties.ComparisonType == ComparisonType.Current)
                    {
                        HighlightDataPoint(-1, catidx);
                    }
                    else if (mChartProperties.ComparisonType == ComparisonType.HistBars)
                    {
                        HighlightDataPoint(catidx, 0);
                    }
                }
                else
                {
                    foreach (ChartPanel panel in mPanels)
                    {
                        if (panel.HitTest(mousept.X, mousept.Y))
                        {
                            panel.MouseMove(e);

                            int seridx;
                            int catidx;
                            if (panel.GetHitData(mousept, out seridx, out catidx))
                            {
                                HighlightDataPoint(seridx, catidx);
                            }
                            else
                            {
                                HighlightDataPoint(-1, -1);
                            }
                            // Only the first panel that passes the hit test handles the move.
                            break;
                        }
                    }
                }

            }
        }

        /// <summary>
        /// Over a HistBars panel, each wheel event changes DepthSpacing by exactly 1 in the wheel's
        /// direction, whatever the size of the delta, so a delta of 240 still adds only 1.
        /// RefreshLayout divides the spacing by 100, so one step changes it by 0.01 bar widths per
        /// history step.
        /// </summary>
        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);

            Point mousept = new Point(e.X, e.Y);
            bool ctrl = (User32.GetAsyncKeyState(Keys.ControlKey) & 0x8000) != 0;
            bool shift = (User32.GetAsyncKeyState(Keys.ShiftKey) & 0x8000) != 0;
            bool alt = (User32.GetAsyncKeyState(Keys.Menu) & 0x8000) != 0;

            ChartPanel hitpanel = null;
            foreach (ChartPanel panel in mPanels)
            {
                if (panel.HitTest(mousept.X, mousept.Y))
                {
                    hitpanel = panel;
                    break;
                }
            }

            if (hitpanel != null && hitpanel.ComparisonType == ComparisonType.HistBars && e.Delta != 0)
            {
                int amount = e.Delta > 0 ? 1 : -1;
                mView3DOptions.DepthSpacing += amount;
                DoRefresh(false);
            }
        }

        /// <summary>
        /// Leaving the control clears every panel's highlight.
        /// </summary>
        protected override void OnMouseLeave(EventArgs e)
        {
            HighlightDataPoint(-1, -1);
        }
        #endregion

        #region Event handlers
        /// <summary>
        /// Marked obsolete as an error, so any code that references these members fails to compile;
        /// the timer path below does this work instead.
        /// </summary>
        [Obsolete("The comparison chart has too many markets for this to work efficiently. Just check the load on the flush timer.", true)]
        void mDataMgr_DataLoadComplete(object sender, DataLoadEventArgs e)
        {
            if (Disposing)
            {
                return;
            }
        }

        [Obsolete("The comparison chart has too many markets for this to work efficiently. Just check the load on the flush timer.", true)]
        private void OnEndDataLoad()
        {
            try
            {
                if (mDataMgr == null || mDataMgr.IsDisposed)
                {
                    Tracing.InfoTrace("ComparativeChart.OnEndDataLoad(), Data manager is disposed.");
                    return;
                }

                bool newdata = mDataMgr.FlushDataUpdates();
                Tracing.InfoTrace("ComparativeChart.OnEndDataLoad(), NewData: {0}", newdata);

                if (newdata)
                {
                    foreach (ChartPanel panel in mPanels)
                    {
                        panel.RefreshData();
                    }

                    DoRefresh(true);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ComparativeChart.OnEndDataLoad(), Error: {0}", ex);
            }

            CheckDataLoad();
        }

        /// <summary>
        /// Ticks can arrive after the handle is gone or the data manager is released, and both
        /// cases are ignored.
        /// </summary>
        private void mFlushTimer_Tick(object sender, EventArgs e)
        {
            // when the timer is disabled, the ticks can still be queued
            if (!Created)
            {
                return;
            }

            if (mDataMgr == null || mDataMgr.IsDisposed)
            {
                return;
            }

            if (mFlushTimer != null)
            {
                OnUpdateTimer();
            }
        }

        /// <summary>
        /// Runs in two phases. First it flushes buffered historic data into the panels and requests
        /// more history where needed. Then it flushes live ticks when the data manager asks for it
        /// or when market details changed since the last tick. At most one full repaint follows.
        /// </summary>
        private void OnUpdateTimer()
        {
            if (mDataMgr == null || mDataMgr.IsDisposed)
            {
                Tracing.InfoTrace("ComparativeChart.OnUpdateTimer(), Data manager is disposed.");
                return;
            }

            bool newdata = false;
            bool newdatamem = false;

            #region Load up historic data from the cache
            try
            {
                // When the flush reports new data, every panel rebuilds its data from the bar
                // series before the repaint below.
                newdata |= mDataMgr.FlushDataUpdates();
                if (newdata)
                {
                    foreach (ChartPanel panel in mPanels)
                    {
                        panel.RefreshData();
                    }
                    newdatamem = true;
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ComparativeChart.OnEndDataLoad(), Error: {0}", ex);
            }
            #endregion

            // Checked every tick, so markets that are still short of history get new load requests
            // once their pending loads finish.
            CheckDataLoad();

            // The counters hand changes from the market threads to this timer. With flushed at 5
            // and updates at 8, lastupdate is 5 and flushed becomes 8, so a repaint follows. On
            // the next tick with no updates both values are 8, and live ticks flush only if
            // NeedsFlush is set.
            long lastupdate = mMarketDetailsFlushed;
            // Interlocked.Read keeps the 64-bit read atomic in 32-bit processes, where a plain
            // long read can tear.
            System.Threading.Interlocked.Exchange(ref mMarketDetailsFlushed, System.Threading.Interlocked.Read(ref mMarketDetailsUpdate));

            // if there have been details updates since the last flush, the flush with force a repaint
            // to reflect new price and volume updates
            if (mDataMgr.NeedsFlush || lastupdate != mMarketDetailsFlushed)
            {
                #region Paint the live tick updates
                // using 'now' might not work well if the timezone of the tick stream 
                // and the machine clock are off
                var flushresult = mDataMgr.FlushLiveTicks();
                bool flushed = (flushresult.DateTimeFwd != DateTime.MaxValue);
                bool flushdebug = true;

                // UpdateData, unlike RefreshData above, is the live-tick update for each panel.
                foreach (ChartPanel panel in mPanels)
                {
                    panel.UpdateData();
                }

                newdatamem = true;
                #endregion
            }

            if (newdatamem)
            {
                DoRefresh(false);
            }
        }

        private void mAnimationTimer_Tick(object sender, EventArgs e)
        {
            Tracing.InfoTrace("ComparativeChart.mAnimationTimer_Tick(), NOT IMPLEMENTED.");
        }

        private void ContextMenu_Popup(object sender, EventArgs e)
        {
            Tracing.InfoTrace("ComparativeChart.ContextMenu_Popup(), NOT IMPLEMENTED.");
        }

        #endregion

        /// <summary>
        /// Marks the buffer stale and recomputes the layout without repainting; the next OnPaint
        /// redraws every layer.
        /// </summary>
        internal void ResetPaintBuffers()
        {
            mBackBufferCurrent = false;
            RefreshLayout();
        }

        /// <summary>
        /// With false the buffer is marked stale and the layout recomputed before repainting. With
        /// true both steps are skipped and the repaint starts from the existing buffer.
        /// base.Refresh invalidates the control and paints it at once.
        /// </summary>
        internal void DoRefresh(bool preserverbuffer = false)
        {
            if (!preserverbuffer)
            {
                mBackBufferCurrent = false;
                RefreshLayout();
            }

            base.Refresh();
        }

        /// <summary>
        /// Computes the HistBars 3D offsets, then places the category axis in a strip along the
        /// bottom and stacks the panels above it. It then computes one plot range shared by every
        /// panel and the axis. It returns early until the back buffer Graphics exists, because
        /// measuring needs it.
        /// </summary>
        private void RefreshLayout()
        {
            if (mBackBufferGraphics == null)
                return;

            Offsets3D offsets = new Offsets3D();
            if (mChartProperties.ComparisonType == ComparisonType.HistBars)
            {
                //
                // adjust the offsets for the 3D effect so that they breach the rectangle bounds
                // the issue here is that we need to offset the surface, and the pitch doesn't change
                // across items, but given a depth margin and depth spacing, the extra depth 
                // on the extremes can be computed
                //
                float barwidth = mCategoryAxis.BarWidth;

                // The angle is in degrees, and the three depth settings are percentages of the bar
                // width.
                double angle = mView3DOptions.Angle;
                double bdepth = mView3DOptions.BarDepth / 100d;
                double dmargin = mView3DOptions.DepthMargin / 100d;
                double dspacing = mView3DOptions.DepthSpacing / 100d;
                double histdepth = mChartProperties.HistoryDepth;   // used for chart offset calc 
 
                // across
                double xoffset = histdepth * bdepth * barwidth * Math.Cos(angle * Math.PI / 180f);
                double yoffset = histdepth * bdepth * barwidth * Math.Sin(angle * Math.PI / 180f);
                // The Y offset is negated because screen Y grows downward, so depth runs up and to
                // the right.
                offsets.Offset = new PointF((float)xoffset, -(float)yoffset);

                // margin
                xoffset = dmargin * barwidth * Math.Cos(angle * Math.PI / 180f);
                yoffset = dmargin * barwidth * Math.Sin(angle * Math.PI / 180f);
                offsets.MarginOffset = new PointF((float)xoffset, -(float)yoffset);

                // spacing
                xoffset = (histdepth - 1) * dspacing * barwidth * Math.Cos(angle * Math.PI / 180f);
                yoffset = (histdepth - 1) * dspacing * barwidth * Math.Sin(angle * Math.PI / 180f);
                offsets.SpacingOffset = new PointF((float)xoffset, -(float)yoffset);
            }

            mCategoryAxis.Offsets = offsets;

            mCategoryAxis.ComputeGeometry(mBackBufferGraphics);
            // The axis takes its measured height from the bottom of the client area; the width is
            // reduced by one so the right edge stays visible.
            mCategoryAxisRect = new RectangleF(
                ClientRectangle.X,
                ClientRectangle.Bottom - mCategoryAxis.Height,
                (ClientRectangle.Width - 1),
                mCategoryAxis.Height);

            RectangleF panelsrect = new RectangleF(
                ClientRectangle.X,
                ClientRectangle.Y,
                ClientRectangle.Width - 1,
                ClientRectangle.Height - mCategoryAxisRect.Height);

            bool compute = false;
            float total = 0;
            foreach (ChartPanel panel in mPanels)
            {
                // A single negative share makes the layout split the area equally among all
                // panels.
                if (panel.HeightShare < 0)
                {
                    compute = true;
                    break;
                }

                total += panel.HeightShare;
            }
            if (compute)
            {
                // The equal split fills from the bottom up. Panels from the last down to index 1
                // get a floored height, and panel 0 at the top takes the remainder. With 3 panels
                // and 301 pixels, panels 2 and 1 get 100 each and panel 0 gets 101.
                float h = 1f / mPanels.Count;

                // first the 3D panel then all the others
                // first bottom up
                int panelh = 0;
                for (int i = mPanels.Count - 1; i > 0; i--)
                {
                    ChartPanel panel = mPanels[i];

                    panel.HeightShare = h;
                    // mPanelSpacing stays 0, so the panel rectangles tile the area exactly.
                    panel.Height = (int)Math.Floor( panel.HeightShare * panelsrect.Height - mPanelSpacing );

                    panelh += panel.Height;

                    RectangleF chartarea = new RectangleF(
                        panelsrect.X, 
                        panelsrect.Bottom - panelh + mPanelSpacing, 
                        panelsrect.Width, 
                        panel.Height);

                    panel.PanelRect = chartarea;
                }

                // panel is the topmost
                if (mPanels.Count > 0)
                {
                    ChartPanel panel = mPanels[0];

                    panel.HeightShare = h;
                    panel.Height = (int)panelsrect.Height - panelh;

                    RectangleF panelarea = new RectangleF(panelsrect.X, panelsrect.Top,
                        panelsrect.Width, panel.Height);
                    panel.PanelRect = panelarea;
                }
            }
            else
            {
                // Stored shares are used as given and not normalized; only the lower panels use
                // their share, and panel 0 fills whatever remains. With a 0.3 share for panel 1
                // and 300 pixels, panel 1 gets 90 and panel 0 gets 210.
                int panelh = 0;
                for (int i = mPanels.Count - 1; i > 0; i--)
                {
                    ChartPanel panel = mPanels[i];

                    panel.Height = (int)Math.Floor( panel.HeightShare * panelsrect.Height - mPanelSpacing );

                    panelh += panel.Height;

                    RectangleF chartarea = new RectangleF(
                        panelsrect.X, 
                        panelsrect.Bottom - panelh + mPanelSpacing, 
                        panelsrect.Width, 
                        panel.Height);

                    panel.PanelRect = chartarea;
                }

                if (mPanels.Count > 0)
                {
                    ChartPanel panel = mPanels[0];

                    panel.Height = (int)panelsrect.Height - panelh;

                    RectangleF panelarea = new RectangleF(panelsrect.X, panelsrect.Top,
                        panelsrect.Width, panel.Height);
                    panel.PanelRect = panelarea;
                }
            }

            //
            // compute layout
            // need to do this for all panels as the X axis left and right widths need to 
            // be accounted for all panels as the axis is shared (plot alignment)
            //
            Range<float> plotrange = Range<float>.Empty;
            // Every panel must be laid out before any plot range is applied, because they share
            // one X axis. Only the last, bottom-most panel receives true.
            for (int i = 0; i < mPanels.Count; i++)
            {
                ChartPanel panel = mPanels[i];
                if (panel != null)
                {
                    Range<float> range = panel.ComputeLayout(
                        panel.PanelRect, 
                        mBackBufferGraphics, 
                        (i == mPanels.Count - 1),
                        offsets );

                    if (plotrange.IsEmpty)
                    {
                        plotrange = range;
                    }
                    else
                    {
                        // Each panel's range is merged with Range.Condensed, so every panel and
                        // the axis end up with one common plot range.
                        plotrange = plotrange.Condensed(range);
                    }
                }
            }

            // apply the shared y metrics
            for (int i = 0; i < mPanels.Count; i++)
            {
                ChartPanel panel = mPanels[i];
                if (panel != null)
                {
                    panel.SetChartLayout(plotrange);
                }
            }

            // Gives the axis the same plot range, so category positions line up with every panel's
            // plot.
            mCategoryAxis.PlotRange = plotrange;
        }

        private void mCategoryAxis_ScaleChanged(object sender, EventArgs e)
        {
            DoRefresh(false);
        }

        /// <summary>
        /// Asks every panel to highlight the point. If any panel changes, the text is taken from
        /// the last panel that changed. The event fires only when that text differs from the last
        /// reported text, while any change triggers a full repaint.
        /// </summary>
        private void HighlightDataPoint(int seridx, int catidx)
        {
            bool refresh = false;
            string hightlight = string.Empty;

            foreach (ChartPanel panel in mPanels)
            {
                if (panel.HighlightData(seridx, catidx))
                {
                    refresh = true;
                    hightlight = panel.GetHighlightText();
                }
            }

            if (refresh && hightlight != mCurrentHighlightText)
            {
                mCurrentHighlightText = hightlight;
                OnHighlightData(new HighlightEventArgs(mCurrentHighlightText));
            }

            if (refresh)
            {
                DoRefresh(false);
            }
        }

        /// <summary>
        /// A null cursor restores the default cursor, and an unchanged cursor is not reassigned.
        /// </summary>
        private void ChangeCursor(Cursor cur)
        {
            if (cur == null)
            {
                Cursor.Current = Cursors.Default;
            }
            else
            {
                if (Cursor.Current != cur)
                {
                    Cursor.Current = cur;
                }
            }
        }

        /// <summary>
        /// Rebuilds the charts after a change to markets, comparison, comparison type or bar
        /// interval. Cached bar providers are disposed, because GetBarData recreates them with the
        /// current load args. Categories come from the market descriptions. The comparison is
        /// swapped with its settings saved and restored. Data is reloaded, the control repainted,
        /// missing history requested and the config change raised.
        /// </summary>
        private void SetupCharts()
        {
            foreach (BarDataProvider prov in this.mCachedDataSeries.Values)
            {
                prov.Dispose();
            }
            mCachedDataSeries.Clear();

            mCategoryAxis.Clear();

            if ((mChartProperties.ComparisonType == ComparisonType.Current) ||
                (mChartProperties.ComparisonType == ComparisonType.HistBars))
            {
                // set initial categories
                var names = new List<string>();
                foreach (var market in this.mMarkets)
                {
                    names.Add(market.Description);
                }

                mCategoryAxis.CategoryMode = CategoryAxis.AxisCategoryMode.Bars;
                // At least 10 category slots are laid out, so a chart with few markets keeps a
                // consistent bar width.
                mCategoryAxis.MinCategoryPlaceholders = 10;
                mCategoryAxis.SetCategories(names.ToArray());
            }

            // Must run before SetComparison replaces panel 0's comparison object, or that
            // comparison's unsaved edits are lost.
            SaveCurrentComparisonSettings();

            foreach (ChartPanel panel in mPanels)
            {
                panel.SetComparison(mCurrentComparison);
                panel.ComparisonType = mChartProperties.ComparisonType;
                // Runs after SetComparison so the cached XML of the new comparison goes onto the
                // new object. When switching from A to B, A's settings are cached above and B's
                // cached settings are applied here. It always targets panel 0.
                RestoreCurrentComparisonSettings();

                panel.ReloadData(mMarkets);
            }

            foreach (ChartPanel panel in mPanels)
            {
                panel.RefreshData();
            }
            DoRefresh(false);

            CheckDataLoad();
            OnChartConfigChanged();
        }

        /// <summary>
        /// IfThemeChanged resets the defaults only when the theme name differs, and Force always
        /// resets them. Any other update type falls through the switch and changes nothing.
        /// </summary>
        public void SetDisplayTheme(string theme, ThemeUpdateType updateType)
        {
            // see if the theme changed, user settings preserved unless the update type is force
            switch (updateType)
            {
                case ThemeUpdateType.IfThemeChanged:
                    if (mChartProperties.DisplayTheme != theme)
                    {
                        mChartProperties.DisplayTheme = theme;
                        ResetThemeDefaults();
                    }
                    break;
                case ThemeUpdateType.Force:
                    mChartProperties.DisplayTheme = theme;
                    ResetThemeDefaults();
                    break;
            }
        }

        /// <summary>
        /// Resets the chart properties to the defaults chosen through a filter for the current
        /// theme. No repaint is triggered here.
        /// </summary>
        private void ResetThemeDefaults()
        {
            var defaultfilter = new DisplayThemeDefaultValueFilter(mChartProperties.DisplayTheme);
            ConfigUtil.ResetConfigDefaults(mChartProperties, defaultfilter);
        }

        /// <summary>
        /// Can be raised on a non-UI thread, so the call is re-posted with BeginInvoke and the
        /// panel refresh runs on the control's thread.
        /// </summary>
        private void imkt_MarketReady(object sender, EventArgs e)
        {
            if (InvokeRequired)
            {
                BeginInvoke(new EventHandler(imkt_MarketReady), new object[] { sender, e });
            }
            else
            {
                foreach (ChartPanel panel in mPanels)
                {
                    panel.RefreshData();
                }
            }
        }

        /// <summary>
        /// Only bumps a counter, which is safe from any thread; the flush timer compares it with
        /// mMarketDetailsFlushed and repaints when it has moved.
        /// </summary>
        private void imkt_MarketDetailsUpdate(object sender, EventArgs e)
        {
            System.Threading.Interlocked.Increment(ref mMarketDetailsUpdate);
        }

        delegate void OnEndDataLoadCallback(DataLoadEventArgs e);
        /// <summary>
        /// Rebuilds the categories and panel data for the new comparison type.
        /// </summary>
        internal void OnComparisonTypeChanged()
        {
            SetupCharts();
        }

        public ChartProperties ChartProperties
        {
            get { return mChartProperties; }
        }

        internal View3DOptions View3DProperties
        {
            get { return mView3DOptions; }
        }

        /// <summary>
        /// Only a different interval replaces the load args and reruns SetupCharts, which disposes
        /// the cached bar providers so fresh ones load at the new interval.
        /// </summary>
        internal BarInterval HistoricBarInterval
        {
            get
            {
                return mBarArgs.BarInterval;
            }
            set
            {
                if (!value.Equals(mBarArgs.BarInterval))
                {
                    mBarArgs = new DataLoadArgs(value);
                    SetupCharts();
                }
            }
        }

        internal DataLoadArgs HistoricalDataLoadArgs
        {
            get
            {
                return mBarArgs;
            }
        }

        /// <summary>
        /// One provider per MarketID, created on first request with the current load args and kept
        /// until SetupCharts clears the cache, so markets with the same ID share one series.
        /// Returns null when there is no data manager.
        /// </summary>
        internal BarDataSeries GetBarData(IMarket market)
        {
            if (mCachedDataSeries.TryGetValue(market.MarketID, out var prov))
            {
                return prov.BarData;
            }

            if (mDataMgr != null)
            {
                prov = new BarDataProvider(mDataMgr, market, mBarArgs);
                mCachedDataSeries[market.MarketID] = prov;
                return prov.BarData;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// For each panel that needs at least N historic bars, every real market with no load
        /// pending and fewer than N bars gets a load request. The request uses the date N intervals
        /// before now. With daily bars and N = 20, that is 20 daily intervals back.
        /// </summary>
        private void CheckDataLoad()
        {
            if (mDataMgr == null)
                return;

            try
            {
                foreach (ChartPanel panel in mPanels)
                {
                    int minHistIntervals = panel.GetMinHistoricalIntervals();
                    if (minHistIntervals > 0)
                    {
                        foreach (var market in mMarkets)
                        {
                            // a market might be a placeholder market, ignore it
                            if (market is EmptyMarket)
                                continue;

                            var data = GetBarData(market);
                            // A load already pending for these args is left alone, so repeated
                            // timer ticks do not stack up requests.
                            if (mDataMgr.IsDataPending(market, data.Args))
                            {
                                continue;
                            }

                            if (data.Count < minHistIntervals)
                            {
                                Tracing.InfoTrace("ComparativeChart.CheckDataLoad(), Market: {0}, Interval: {1}, Bars: {2}, Min Required Bars: {3}",
                                    market.Description, mBarArgs, data.Count, minHistIntervals);

                                DateTime newestDate = mBarArgs.AddIntervals(HighResolutionDateTime.Now, -minHistIntervals);
                                mDataMgr.RequestLoadNextTradeDate(market, mBarArgs, newestDate);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ComparativeChart.CheckDataLoad(), Error: {0}", ex);
            }
        }

        /// <summary>
        /// For markets holding fewer bars than HistoryDepth, this requests the trade date one day
        /// before the start of the loaded range.
        /// </summary>
        private void ComputeLoadDate()
        {
            DateTime mincalcdate = HighResolutionDateTime.Now;
            DateTime maxcalcdate = DateTime.MaxValue;

            foreach (IMarket market in mMarkets)
            {
                BarDataSeries data = GetBarData(market);
                if (data.Count < mChartProperties.HistoryDepth)
                {
                    Tracing.InfoTrace("ComparativeChart.CheckDataLoad(), Market: {0}, Interval: {1}, Bars: {2}, HistDepth: {3}",
                        market.Description, mBarArgs, data.Count, mChartProperties.HistoryDepth);

                    mDataMgr.RequestLoadNextTradeDate(market, mBarArgs,
                                                      data.TradeDateRange.StartDate.AddDays(-1));
                }
            }
        }

        /// <summary>
        /// Serializes panel 0's comparison into a standalone document whose root is a Comparison
        /// element carrying the ID. That is the form SaveChartSettings imports and
        /// RestoreCurrentComparisonSettings reads. A comparison that writes nothing has its cache
        /// entry removed. With no panels, the lookup throws and the error is traced.
        /// </summary>
        private void SaveCurrentComparisonSettings()
        {
            try
            {
                Comparison comp = mPanels[0].Comparison;
                ComparisonDef compdef = comp.Definition;

                XmlDocument settings = new XmlDocument();
                XmlElement xmlComp = settings.CreateElement("Comparison");
                settings.AppendChild(xmlComp);
                xmlComp.SetAttribute("id", compdef.ID);

                ConfigUtil.SaveConfigSettings(comp, xmlComp, false, false, ChartSettings.ConfigContext, true);

                if (xmlComp.Attributes.Count == 0 && xmlComp.ChildNodes.Count == 0)
                {
                    // empty, removed if any
                    if (mCachedComparisonSettings.ContainsKey(compdef.ID))
                    {
                        mCachedComparisonSettings.Remove(compdef.ID);
                    }
                }
                else
                {
                    mCachedComparisonSettings[compdef.ID] = settings;
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ComparativeChart.CacheCurrentComparisonSettings(), Error caching current settings: {0}", ex);
            }
        }

        /// <summary>
        /// A comparison with no cached entry keeps its current values.
        /// </summary>
        private void RestoreCurrentComparisonSettings()
        {
            try
            {
                Comparison comp = mPanels[0].Comparison;
                ComparisonDef compdef = comp.Definition;

                if (!mCachedComparisonSettings.ContainsKey(compdef.ID))
                {
                    return;
                }
                XmlDocument settings = mCachedComparisonSettings[compdef.ID];
                ConfigUtil.RestoreConfigSettings(comp, settings.FirstChild, false, ChartSettings.ConfigContext);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ComparativeChart.RestoreCurrentComparisonSettings(), Error restoring settings for comparison: {0}", ex);
            }
        }

        #region Member Variables
        /// <summary>
        /// Shared by every panel; categories are in the same order as mMarkets.
        /// </summary>
        private CategoryAxis mCategoryAxis; //< market axis

        private System.Windows.Forms.Timer mFlushTimer;

        private const int ChartMargin = 0;

        /// <summary>
        /// Keyed by comparison ID; each document's root is a Comparison element with that ID.
        /// </summary>
        private Dictionary<string, XmlDocument> mCachedComparisonSettings = new Dictionary<string, XmlDocument>(); //< persisted comparison settings
        private ComparisonDef mCurrentComparison = null; //< selected comparison type

        private ChartProperties mChartProperties = null; //< properties of the chart
        private View3DOptions mView3DOptions = new View3DOptions(); //< 3D view properties

        private ConfigUserLevel mConfigUserLevel = ConfigUserLevel.Basic; //< configuration dialog user level

        private ChartDataManager mDataMgr = null; //< cached data manager
        /// <summary>
        /// Position i matches category i on the axis; null inputs are held as the EmptyMarket
        /// placeholder.
        /// </summary>
        private List<IMarket> mMarkets = new List<IMarket>();
        private DataLoadArgs mBarArgs = DataLoadArgs.Bar1Day; //< load args for historic data set

        /// <summary>
        /// Index 0 is the top panel and the only source for the cached comparison settings;
        /// RefreshLayout stacks the others below it.
        /// </summary>
        private List<ChartPanel> mPanels = new List<ChartPanel>();

        private System.Drawing.Point mMenuPosition = System.Drawing.Point.Empty;

        /// <summary>
        /// The mouse handler that has captured the current drag, set on mouse down and cleared on
        /// mouse up.
        /// </summary>
        private IMouseHandler mMouseTarget = null; //< mouse message target

        private Dictionary<MarketMode, Image> mMarketModeImages = new Dictionary<MarketMode, Image>(); //< cached images for the mode icons

        private bool mFlushTimerActive = false;
        /// <summary>
        /// Incremented from market events and copied into mMarketDetailsFlushed by the timer; a
        /// difference between the two means unflushed detail updates.
        /// </summary>
        private long mMarketDetailsUpdate = 0;
        private long mMarketDetailsFlushed = 0;
        /// <summary>
        /// Keyed by MarketID; SetupCharts disposes and clears it.
        /// </summary>
        private Dictionary<string, BarDataProvider> mCachedDataSeries = new Dictionary<string, BarDataProvider>();
        /// <summary>
        /// Milliseconds between flush timer ticks.
        /// </summary>
        private int mFlushTimerInterval = 100;

        private bool mDisposed = false;

        /// <summary>
        /// Can be larger than the client area after a shrink, because it is only replaced when the
        /// control grows.
        /// </summary>
        private Bitmap mBackBuffer = null;
        private Graphics mBackBufferGraphics = null;
        private bool mBackBufferCurrent = false; //< true if the image buffer is up to date
        private int mPanelSpacing = 0;

        /// <summary>
        /// Set in RefreshLayout and used for hit testing and for placing the axis and mode icons.
        /// </summary>
        private RectangleF mCategoryAxisRect = RectangleF.Empty;
        /// <summary>
        /// The last highlight text reported through HighlightData, used to avoid repeated events.
        /// </summary>
        private string mCurrentHighlightText = string.Empty;
        #endregion
    }
}
