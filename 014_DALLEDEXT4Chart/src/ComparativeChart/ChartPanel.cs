/*
 * Draws and manages one comparison plot inside the comparative chart. It owns a ChartPlot, a
 * Comparison object that fills and recomputes that plot, and the market list whose positions map
 * to plot categories or series. The parent chart assigns PanelRect, calls ComputeLayout and
 * SetChartLayout, and then calls Paint. ReloadData swaps in a new market list and has the
 * comparison recompute. HighlightData stores a series and category index, which the plot's custom
 * render and style events read back to recolor, thicken or bold the matching item. Header buttons
 * change the comparison type by writing it into the chart properties, which notify the parent
 * chart.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Chart.ComparativeChart.Chart;
using DALLEDEX.T4Chart.ComparativeChart.Chart.Data;
using DALLEDEX.T4Chart.ComparativeChart.Studies;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.Util;
using DataPoint = DALLEDEX.T4Chart.ComparativeChart.Chart.Data.DataPoint;
using DataSeries = DALLEDEX.T4Chart.ComparativeChart.Chart.Data.DataSeries;


namespace DALLEDEX.T4Chart.ComparativeChart
{
    /// <summary>
    /// Besides painting, the panel takes mouse events through IMouseHandler, so its header buttons
    /// can react to hover and clicks.
    /// </summary>
    [Configurable("Chart Panel","Panel properties.")]
    class ChartPanel : IMouseHandler
    {
        /// <summary>
        /// Owning chart: it supplies the font, properties, bar data and load arguments, and
        /// DoRefresh is called on it whenever a button state changes.
        /// </summary>
        private readonly ComparativeChart mChart;

        /// <summary>
        /// A fresh GUID per instance, returned as ObjectId, so two panels never share a
        /// configuration identity.
        /// </summary>
        private readonly string mId;

        /// <summary>
        /// Width and Height are clamped through their setters, so these fields stay at zero or
        /// above.
        /// </summary>
        private int mWidth = 0;

        private int mHeight = 0;

        /// <summary>
        /// Starts at -1 and is only stored and returned here.
        /// </summary>
        private float mHeightShare = -1;

        /// <summary>
        /// Assigned by the caller; ComputeLayout derives the header and plot rectangles below from
        /// it.
        /// </summary>
        private RectangleF mPanelRect = RectangleF.Empty;

        private RectangleF mHeaderRect = RectangleF.Empty;

        private RectangleF mPlotRect = RectangleF.Empty;

        /// <summary>
        /// Receives mPlotRect for layout and painting, and raises the custom style events handled
        /// in this class.
        /// </summary>
        private Chart.ChartPlot mChartPlot;

        /// <summary>
        /// Created as a net change percent comparison in the constructor and replaced by
        /// SetComparison when the definition differs.
        /// </summary>
        private Comparison mComparison = null;

        /// <summary>
        /// Decides how the highlight indices map to markets: Current treats the category index as
        /// the market index, while HistBars and HistLine use the series index.
        /// </summary>
        private ComparisonType mComparisonType = ComparisonType.Current;

        /// <summary>
        /// Replaced wholesale by ReloadData. Its order must match the order the comparison used to
        /// build categories or series, or the highlight lookups name the wrong market.
        /// </summary>
        private List<IMarket> mMarkets = new List<IMarket>();

        /// <summary>
        /// Rebuilt by InitPanelButtons. It is an empty array for non-standard users, so the paint
        /// and mouse loops over it do nothing.
        /// </summary>
        private PanelButton[] mButtons;

        /// <summary>
        /// Both highlight indices hold -1 while nothing is highlighted; every consumer checks for
        /// &gt;= 0 before comparing.
        /// </summary>
        private int mHighlightSeriesIdx = -1;

        private int mHighlightCategoryIdx = -1;

        private bool mShowPanelHeader = false;

        private const int HighlightAlpha = 5;

        #region CTOR

        /// <summary>
        /// Order matters here. mChart must be set before InitPanelButtons reads its properties, the
        /// plot must exist before the comparison is given it, and InitializeChart runs last because
        /// it calls into mComparison.
        /// </summary>
        public ChartPanel(ComparativeChart chart, CategoryAxis cataxis, View3DOptions opts3d)
        {
            mChart = chart;
            mId = Guid.NewGuid().ToString();

            InitPanelButtons();

            mChartPlot = new ChartPlot(cataxis);
            mChartPlot.ChartOptions.View3DOptions = opts3d;
            // These handlers give the panel the final say over bar drawing, bar and series
            // styling, and label fonts on every plot paint.
            mChartPlot.CustomRenderBar += new EventHandler<CustomRenderBarEventArgs>(mChartRenderer_CustomRenderBar);
            mChartPlot.CustomStyleBar += new EventHandler<CustomStyleBarEventArgs>(mChartPlot_CustomStyleBar);
            mChartPlot.CustomSeriesStyle += new EventHandler<CustomSeriesStyleEventArgs>(mChartPlot_CustomSeriesStyle);
            mChartPlot.CustomTextStyle += new EventHandler<CustomTextStyleEventArgs>(mChartPlot_CustomTextStyle);

            mComparison = new NetChgPctComparison(this, mChartPlot);

            InitializeChart();
        }

        #endregion

        #region IPanel Implementation

        public int Width
        {
            get { return mWidth; }
            // Negative sizes are clamped, so setting -5 stores 0.
            set { mWidth = Math.Max(0, value); }
        }

        public int Height
        {
            get { return mHeight; }
            set { mHeight = Math.Max(0, value); }
        }

        public float HeightShare
        {
            get { return mHeightShare; }
            set { mHeightShare = value; }
        }

        public RectangleF PanelRect
        {
            get { return mPanelRect; }
            set { mPanelRect = value; }
        }

        public ComparisonType ComparisonType
        {
            get { return mComparisonType; }
            // Buttons are rebuilt so the Active button matches the new type, and the comparison
            // re-initializes the plot. Both happen even when the value is unchanged.
            set
            {
                mComparisonType = value;
                InitPanelButtons();
                InitializeChart();
            }
        }

        public Comparison Comparison
        {
            get { return mComparison; }
        }

        public int GetMinHistoricalIntervals()
        {
            // Falls back to 0 intervals when no comparison is set.
            if (mComparison != null)
            {
                return mComparison.GetMinHistoricalIntervals();
            }
            else
            {
                return 0;
            }
        }

        public IList<IMarket> Markets
        {
            get { return mMarkets; }
        }

        public void SetComparison(ComparisonDef def)
        {
            // A new comparison is created only when the definition differs. Buttons and chart
            // initialization are redone either way, so reapplying the same definition still resets
            // the plot.
            if (mComparison.Definition != def)
            {
                mComparison = Comparison.CreateComparison(def, this, mChartPlot);
            }

            InitPanelButtons();
            InitializeChart();
        }

        /// <summary>
        /// Standard users get two buttons, Current and HistBars, with icons drawn for the classic
        /// or themed look. Any other role gets no buttons.
        /// </summary>
        public void InitPanelButtons()
        {
            if (ChartSettings.UserRole == UserRole.Standard)
            {
                mButtons = new PanelButton[2];
                mButtons[0] = new PanelButton(ComparisonType.Current,
                    DALLEDEX.T4Chart.Studies.Summary.GetIcon(SummaryIcon.Bar, Color.DarkGray, mChart.ChartProperties.ClassicTheme));
                mButtons[1] = new PanelButton(ComparisonType.HistBars,
                    DALLEDEX.T4Chart.Studies.Summary.GetIcon(SummaryIcon.HistBars, Color.DarkGray, mChart.ChartProperties.ClassicTheme));


                // Marks at most one button Active. For HistLine neither button is marked, and both
                // keep the state their constructor gave them.
                switch (mComparisonType)
                {
                    case ComparisonType.Current:
                        mButtons[0].State = PanelButton.PanelButtonState.Active;
                        break;
                    case ComparisonType.HistBars:
                        mButtons[1].State = PanelButton.PanelButtonState.Active;
                        break;
                }
            }
            else
            {
                mButtons = new PanelButton[0];
            }
        }

        public bool GetHitData(Point pt, out int seridx, out int catidx)
        {
            return mChartPlot.GetHitData(pt, out seridx, out catidx);
        }

        /// <summary>
        /// Returns true only when either index actually changed, so the caller can tell whether a
        /// repaint is needed. Passing -1, -1 clears the highlight.
        /// </summary>
        public bool HighlightData(int seridx, int catidx)
        {
            if (seridx != mHighlightSeriesIdx || catidx != mHighlightCategoryIdx)
            {
                mHighlightSeriesIdx = seridx;
                mHighlightCategoryIdx = catidx;

                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// In Current each market is one bar category, so the category index picks the market. For
        /// example, category 2 with five markets returns mMarkets[2]. In the historical views each
        /// market is a series. Out-of-range indices or any other type return null.
        /// </summary>
        public IMarket GetHighlightedMarket(Point pt)
        {
            if (mComparisonType == ComparisonType.Current)
            {
                if (mHighlightCategoryIdx >= 0
                    && mHighlightCategoryIdx < mMarkets.Count)
                {
                    return mMarkets[mHighlightCategoryIdx];
                }
            }
            else if (mComparisonType == ComparisonType.HistBars)
            {
                if (mHighlightSeriesIdx >= 0
                    && mHighlightSeriesIdx < mMarkets.Count)
                {
                    return mMarkets[mHighlightSeriesIdx];
                }
            }
            else if (mComparisonType == ComparisonType.HistLine)
            {
                if (mHighlightSeriesIdx >= 0
                    && mHighlightSeriesIdx < mMarkets.Count)
                {
                    return mMarkets[mHighlightSeriesIdx];
                }
            }

            return null;
        }

        /// <summary>
        /// The header takes 1.2 times the font height, truncated. A 13 px font gives (int)15.6 = 15
        /// px, and the plot gets the remaining height below it. Without a header the plot fills the
        /// whole panel.
        /// </summary>
        public Range<float> ComputeLayout(RectangleF rect, Graphics g, bool borderscategoryaxis, Chart.Offsets3D offsets)
        {
            if (mShowPanelHeader)
            {
                int height = (int)(mChart.Font.Height * 1.2);

                mHeaderRect = new RectangleF(mPanelRect.X, mPanelRect.Y, mPanelRect.Width, height);
                mPlotRect = new RectangleF(mPanelRect.X, mHeaderRect.Bottom, mPanelRect.Width, mPanelRect.Height - height);
            }
            else
            {
                mHeaderRect = RectangleF.Empty;
                mPlotRect = new RectangleF(mPanelRect.X, mPanelRect.Y, mPanelRect.Width, mPanelRect.Height);
            }

            Range<float> ret = Range<float>.Empty;
            // The panel passes 11 for both trailing arguments, except when it borders the category
            // axis, where the second becomes 0. The plot's returned range is handed back
            // unchanged.
            if (borderscategoryaxis)
            {
                ret = mChartPlot.ComputeLayout(mPlotRect, g, 11f, 0f, offsets);
            }
            else
            {
                ret = mChartPlot.ComputeLayout(mPlotRect, g, 11f, 11f, offsets);
            }
            return ret;
        }

        /// <summary>
        /// Passes the given range to the plot's own SetLayout.
        /// </summary>
        public void SetChartLayout(Range<float> sync)
        {
            mChartPlot.SetLayout(sync);
        }

        /// <summary>
        /// Tests the whole panel, header included, not just the plot area.
        /// </summary>
        public bool HitTest(int x, int y)
        {
            return mPanelRect.Contains(x, y);
        }

        #endregion

        /// <summary>
        /// Expects a List&lt;IMarket&gt;. Any other type is traced and ignored, and the previous
        /// markets stay in place. The list is stored by reference and then fully recomputed.
        /// </summary>
        public void ReloadData(object data)
        {
            List<IMarket> markets = data as List<IMarket>;
            if (markets == null)
            {
                Tracing.ErrorTrace("ChartPanel.ReloadData(), Data is not a market list as expected. Type: {0}", data.GetType().Name);
                return;
            }

            mMarkets = markets;
            RefreshData();
        }

        public void UpdateData()
        {
            // Forwards to the comparison's UpdateData, whereas RefreshData asks for a full
            // ReComputeData.
            mComparison.UpdateData();
        }

        public void RefreshData()
        {
            mComparison.ReComputeData();
        }

        public BarInterval BarInterval
        {
            get { return mChart.HistoricBarInterval; }
        }
        public DataLoadArgs Args
        {
            get { return mChart.HistoricalDataLoadArgs; }
        }
        public ChartProperties GlobalChartOptions
        {
            get { return mChart.ChartProperties; }
        }
        /// <summary>
        /// When the parent has no series for the market, an empty BarDataSeries is built with the
        /// current load arguments and DataSource.Unknown. Comparisons therefore always receive an
        /// object from this method.
        /// </summary>
        public BarDataSeries GetBarData(IMarket mkt)
        {
            BarDataSeries bds = mChart.GetBarData(mkt);
            if (bds == null)
            {
                bds = new BarDataSeries(mkt, mChart.HistoricalDataLoadArgs, DataSource.Unknown);
            }
            return bds;
        }


        public void Paint(Graphics g, ChartProperties props)
        {
            // Nothing is drawn until a layout has set a non-empty panel rectangle.
            if (mPanelRect.IsEmpty) return;

            // The graphics state is restored in finally, so clipping or transforms applied while
            // painting do not leak to other panels. Render errors are traced rather than rethrown.
            GraphicsState gs = g.Save();
            try
            {
                // Brushes, pens, fonts and formats created below are added here and disposed when
                // the using block ends.
                using (DisposableCollection dcoll = new DisposableCollection())
                {
                    // paint the data from the contained chart plot
                    mChartPlot.Paint(g, Rectangle.Round(mPlotRect), props);

                    if (mShowPanelHeader)
                    {
                        // paint a custom chart header
                        // to the left will be a title denoting the current comparison
                        // to the right will be chart controls and/or instructions

                        RectangleF textrect = new RectangleF(mHeaderRect.X + 10, mHeaderRect.Y, mHeaderRect.Width - 10, mHeaderRect.Height);

                        // A vertical gradient, at 90 degrees, from white down to the system
                        // control color.
                        Brush linbr = new LinearGradientBrush(mHeaderRect, Color.White, SystemColors.Control, 90);
                        dcoll.Add(linbr);

                        Pen headpen = new Pen(Color.Gray);
                        dcoll.Add(headpen);

                        g.FillRectangle(linbr, mHeaderRect);
                        // Only the top, left and right edges are outlined; the bottom edge borders
                        // the plot.
                        g.DrawLine(headpen, mHeaderRect.X, mHeaderRect.Y, mHeaderRect.Right, mHeaderRect.Y);
                        g.DrawLine(headpen, mHeaderRect.X, mHeaderRect.Y, mHeaderRect.X, mHeaderRect.Bottom);
                        g.DrawLine(headpen, mHeaderRect.Right, mHeaderRect.Y, mHeaderRect.Right, mHeaderRect.Bottom);

                        // The title is the description of the comparison name. Any highlight text
                        // is appended after four spaces.
                        string hdrtxt = ConfigUtil.GetEnumValueDescription(mComparison.Definition.Name);
                        string hltxt = GetHighlightText();
                        if (!string.IsNullOrEmpty(hltxt))
                        {
                            hdrtxt += "    " + hltxt;
                        }

                        Font f = new Font(mChart.Font.FontFamily, 8, FontStyle.Regular);
                        dcoll.Add(f);

                        // Single-line, left-aligned and vertically centered text, with no
                        // trimming.
                        StringFormat sf = new StringFormat(StringFormat.GenericTypographic);
                        sf.Trimming = StringTrimming.None;
                        sf.Alignment = StringAlignment.Near;
                        sf.LineAlignment = StringAlignment.Center;
                        sf.FormatFlags |= StringFormatFlags.NoWrap;
                        dcoll.Add(sf);

                        GraphicsState txtgs = g.Save();
                        g.DrawString(hdrtxt, f, Brushes.Black, textrect, sf);
                        g.Restore(txtgs);

                        // Buttons are laid out inside the same text rectangle, aligned to its
                        // right edge.
                        PaintHeaderControls(g, textrect);
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ChartPanel.Paint(), Render error: {0}", ex);
            }
            finally
            {
                g.Restore(gs);
            }
        }

        /// <summary>
        /// Lays out 15 px square buttons from right to left, 4 px from the right edge with 3 px
        /// gaps. With a right edge of 500, the last button sits at x=481 and the one before it at
        /// x=463. The vertical position adds 3 px to the centered offset.
        /// </summary>
        private void PaintHeaderControls(Graphics g, RectangleF hdrrect)
        {
            GraphicsState gs = g.Save();
            try
            {
                g.SmoothingMode = SmoothingMode.HighQuality;

                using (DisposableCollection dcoll = new DisposableCollection())
                {
                    int size = 15;
                    int offsetright = 4;
                    int gap = 3;

                    float y = 3 + hdrrect.Top + ((hdrrect.Height - size) / 2);

                    RectangleF buttonrect = new RectangleF(hdrrect.Right - offsetright - size, y, size, size);

                    // Iterates backwards, so the last array element ends up rightmost.
                    for (int i = (mButtons.Length - 1); i >= 0; i--)
                    {
                        mButtons[i].Paint(g, buttonrect);
                        buttonrect.Offset(-size - gap, 0);
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("ChartPanel.PaintHeaderControls(), Render error: {0}", ex);
            }
            finally
            {
                g.Restore(gs);
            }
        }

        /// <summary>
        /// For Current, the value comes from series 0 at the highlighted category and reads
        /// "description:   value". For HistBars, it comes from the highlighted series and category,
        /// and the point label is appended in parentheses. HistLine, out-of-range indices and a
        /// null point all give an empty string.
        /// </summary>
        public string GetHighlightText()
        {
            string ret = string.Empty;

            if (mComparisonType == ComparisonType.Current)
            {
                if (mHighlightCategoryIdx >= 0
                    && mHighlightCategoryIdx < mMarkets.Count)
                {
                    IMarket defmkt = mMarkets[mHighlightCategoryIdx];

                    DataPoint dp = mComparison.GetHighlightValue(0, mHighlightCategoryIdx);
                    if (dp != null)
                    {
                        double val = dp.Value;
                        string valstr = mComparison.GetFormattedValue(val);

                        ret = string.Format("{0}:   {1}",
                            defmkt.Description,
                            valstr);
                    }
                }
            }
            else if (mComparisonType == ComparisonType.HistBars)
            {
                if (mHighlightSeriesIdx >= 0
                    && mHighlightSeriesIdx < mMarkets.Count)
                {
                    IMarket defmkt = mMarkets[mHighlightSeriesIdx];

                    DataPoint dp = mComparison.GetHighlightValue(mHighlightSeriesIdx, mHighlightCategoryIdx);
                    if (dp != null)
                    {
                        double val = dp.Value;
                        string valstr = mComparison.GetFormattedValue(val);

                        ret = string.Format("{0}:   {1}  ({2})",
                            defmkt.Description,
                            valstr,
                            dp.Label);
                    }
                }
            }

            return ret;
        }

        #region IConfigurable Implementation

        /// <summary>
        /// ObjectName, ObjectId and Category identify this panel to the configuration framework.
        /// </summary>
        public string ObjectName
        {
            get { return "Panel"; }
        }

        public string ObjectId
        {
            get { return mId; }
        }

        public string Category
        {
            get { return "Chart"; }
        }

        /// <summary>
        /// No property is filtered out, and every property is reported as enabled.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            return false;
        }

        public bool IsEnabled(string propertyname)
        {
            return true;
        }

        #endregion

        /// <summary>
        /// Called after each comparison or type change, so the plot is rebuilt for the current
        /// comparison.
        /// </summary>
        private void InitializeChart()
        {
            mComparison.InitChart();
        }

        #region Event Handlers
        /// <summary>
        /// Draws every bar itself and sets Handled. Negative values fill red; zero and positive
        /// values fill blue. The highlighted category gets a 2 px square-capped border in the other
        /// color. Only pens created here are disposed; the event's BorderPen is left alone.
        /// </summary>
        private void mChartRenderer_CustomRenderBar(object sender, CustomRenderBarEventArgs e)
        {
            using (DisposableCollection dcoll = new DisposableCollection())
            {
                if (e.BarValue < 0)
                {
                    // negative
                    Brush brs = Brushes.Red;
                    Pen p = e.BorderPen;
                    if (mHighlightCategoryIdx >= 0
                        && e.CategoryIndex == mHighlightCategoryIdx)
                    {
                        p = new Pen(Color.Blue, 2f);
                        p.EndCap = LineCap.Square;
                        dcoll.Add(p);
                    }

                    e.Graphics.FillRectangle(brs, e.BarRect.X, e.BarRect.Y, e.BarRect.Width, e.BarRect.Height);
                    e.Graphics.DrawRectangle(p, e.BarRect.X, e.BarRect.Y, e.BarRect.Width, e.BarRect.Height);
                    e.Handled = true;
                }
                else
                {
                    // positive
                    Brush brs = Brushes.Blue;
                    Pen p = e.BorderPen;
                    if (mHighlightCategoryIdx >= 0
                        && e.CategoryIndex == mHighlightCategoryIdx)
                    {
                        p = new Pen(Color.Red, 2f);
                        p.EndCap = LineCap.Square;
                        dcoll.Add(p);
                    }

                    e.Graphics.FillRectangle(brs, e.BarRect.X, e.BarRect.Y, e.BarRect.Width, e.BarRect.Height);
                    e.Graphics.DrawRectangle(p, e.BarRect.X, e.BarRect.Y, e.BarRect.Width, e.BarRect.Height);
                    e.Handled = true;
                }
            }
        }

        /// <summary>
        /// Only styles bars in HistBars. The color is lightened by CategoryIndex / HistoryDepth *
        /// 255, so with depth 5, category 2 lightens by (int)(0.4 * 255) = 102. The float divisor
        /// keeps this from being integer division. Zero values use dark gray.
        /// </summary>
        private void mChartPlot_CustomStyleBar(object sender, CustomStyleBarEventArgs e)
        {
            if (mComparisonType == ComparisonType.HistBars)
            {
                float fullpan = mChart.ChartProperties.HistoryDepth;

                if (e.BarValue < 0)
                {
                    // series are negative
                    e.BarColor = DrawingUtil.Lighten(Color.Red, (int)((e.CategoryIndex / fullpan) * 255));
                }
                else if (e.BarValue > 0)
                {
                    // series are positive
                    e.BarColor = DrawingUtil.Lighten(Color.Blue, (int)((e.CategoryIndex / fullpan) * 255));
                }
                else
                {
                    e.BarColor = DrawingUtil.Lighten(Color.DarkGray, (int)((e.CategoryIndex / fullpan) * 255));
                }

                // Every bar of the highlighted series gets a 2 px border, whatever its sign.
                if (mHighlightSeriesIdx >= 0
                    && e.SeriesIndex == mHighlightSeriesIdx)
                {
                    if (e.BarValue < 0)
                    {
                        e.BorderSize = 2;
                    }
                    else
                    {
                        e.BorderSize = 2;
                    }
                }
            }
        }

        /// <summary>
        /// In HistLine the highlighted series line is drawn 2 units wider than its normal pen.
        /// </summary>
        private void mChartPlot_CustomSeriesStyle(object sender, CustomSeriesStyleEventArgs e)
        {
            if (mComparisonType == ComparisonType.HistLine)
            {
                if (mHighlightSeriesIdx >= 0
                    && e.SeriesIndex == mHighlightSeriesIdx)
                {
                    e.Style.PenWidth += 2;
                }
            }
        }

        /// <summary>
        /// Bolds the label of the highlighted item. Current matches the label's category against
        /// the highlighted category. HistBars matches it against the highlighted series, since
        /// there each market is a series.
        /// </summary>
        private void mChartPlot_CustomTextStyle(object sender, CustomTextStyleEventArgs e)
        {
            if (mHighlightSeriesIdx >= 0
                || mHighlightCategoryIdx >= 0)
            {
                if (mComparisonType == ComparisonType.Current)
                {
                    if (e.CategoryIndex == mHighlightCategoryIdx)
                    {
                        e.Style.FontStyle = FontStyle.Bold;
                    }
                }
                else if (mComparisonType == ComparisonType.HistBars)
                {
                    if (e.CategoryIndex == mHighlightSeriesIdx)
                    {
                        e.Style.FontStyle = FontStyle.Bold;
                    }
                }
            }
        }

        #endregion

        #region IMouseHandler Interface

        /// <summary>
        /// Toggles buttons between Enabled and MouseOver as the pointer enters or leaves them.
        /// Active buttons are left as they are. The chart is refreshed only when some state
        /// changed.
        /// </summary>
        public void MouseMove(System.Windows.Forms.MouseEventArgs e)
        {
            bool changed = false;
            // See if mouse is over a button in our header
            for (int i = 0; i < mButtons.Length; i++)
            {
                bool ishit = mButtons[i].HitTest(e.X, e.Y);

                if (ishit && (mButtons[i].State == PanelButton.PanelButtonState.Enabled))
                {
                    mButtons[i].State = PanelButton.PanelButtonState.MouseOver;
                    changed = true;
                }
                else if (!ishit && (mButtons[i].State == PanelButton.PanelButtonState.MouseOver))
                {
                    mButtons[i].State = PanelButton.PanelButtonState.Enabled;
                    changed = true;
                }
            }

            if (changed)
            {
                mChart.DoRefresh();
            }
        }

        /// <summary>
        /// Clicking a button writes its type into the chart properties, which notify the chart only
        /// on a real change. The clicked button becomes Active and every other non-Enabled button
        /// is reset to Enabled. A refresh follows even when the type did not change.
        /// </summary>
        public void MouseDown(System.Windows.Forms.MouseEventArgs e)
        {
            for (int i = 0; i < mButtons.Length; i++)
            {
                bool ishit = mButtons[i].HitTest(e.X, e.Y);
                if (ishit)
                {
                    if (mButtons[i].Id is ComparisonType)
                    {
                        // Set the new comparison type and set button state
                        mChart.ChartProperties.ComparisonType = (ComparisonType)mButtons[i].Id;

                        mButtons[i].State = PanelButton.PanelButtonState.Active;
                        for (int j = 0; j < mButtons.Length; j++)
                        {
                            if (mButtons[i] != mButtons[j] && mButtons[j].State != PanelButton.PanelButtonState.Enabled)
                            {
                                mButtons[j].State = PanelButton.PanelButtonState.Enabled;
                            }
                        }

                        mChart.DoRefresh();
                    }
                }
            }
        }

        /// <summary>
        /// MouseUp, MouseLeave and Cancel are explicit interface members with empty bodies.
        /// </summary>
        void IMouseHandler.MouseUp(System.Windows.Forms.MouseEventArgs e)
        {
            // do nothing at this time
        }
        void IMouseHandler.MouseLeave(EventArgs e)
        {
            // do nothing at this time
        }
        void IMouseHandler.Cancel()
        {
            // do nothing at this time
        }

        #endregion
    }
}
