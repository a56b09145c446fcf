/*
 * Computes Bollinger Bands over a chart's bar data and draws them as an overlay on the price bars.
 * ComputeStudy walks the bars with a running sum and stores one BBValue per bar once a full window
 * exists. Each BBValue holds the moving average, the sample standard deviation and the state
 * needed to resume. The stored series is shared by painting, scale ranges, summaries and the
 * data-provider interface, and each of these derives the bands by applying the current deviation
 * multiplier. Updates trim points newer than the base bar and resume from the last kept point,
 * while recomputes and resets clear the series first.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Creates a Bollinger Band study object.
    /// </summary>
    [DALLEDEX.T4Grid.Configuration.Configurable("Bollinger Bands", "Displays Bollinger bands overlayed over the price bars.", UserDefaults = true)]
    [ChartTypeSupported(ChartType.Renko, true)]
    [ChartTypeSupported(ChartType.PointAndFigure, true)]
    [Study("BB", "Bollinger Bands", StudyType.Overlay, StudyCategory.Overlay, Description = "A chart overlay that shows the upper and lower limits of 'normal' price movements based on the Standard Deviation of prices.", Enabled = true)]
    internal class BollingerBandStudy : Study, DALLEDEX.T4Grid.Configuration.IConfigurable2, DALLEDEX.T4Grid.Configuration.IConfigurable, DALLEDEX.T4Chart.DataProvider.IDataProvider
    {
        #region subtypes
        /// <summary>
        /// One computed point of the study. It keeps only the average and the deviation, so the
        /// band edges are always SMA ± multiplier × StdDev, worked out when needed.
        /// </summary>
        public class BBValue : IDataPointValue, DALLEDEX.T4Chart.DataProvider.IDataSourceValue
        {
            private readonly DateTime mTime;

            public readonly double SMA;
            public readonly double StdDev;

            /// <summary>
            /// Running window sum with this bar's own price taken back out. Adding that price again
            /// when resuming gives the full window sum, so the point can be rebuilt.
            /// </summary>
            public readonly double Accum;
            /// <summary>
            /// Index into the bar series of the bar this point was computed from. ComputeStudy
            /// restarts its loop at this index.
            /// </summary>
            public readonly int DataIndex;

            public BBValue(DateTime time, double sma, double std, double acc, int idx)
            {
                mTime = time;
                SMA = sma;
                StdDev = std;
                Accum = acc;
                DataIndex = idx;
            }

            #region IDataPointValue Members

            /// <summary>
            /// The generic point value is the moving average. Code that reads Value, such as the
            /// partial-segment drawing, therefore gets the middle line.
            /// </summary>
            public double Value
            {
                get { return SMA; }
            }

            public DateTime Time
            {
                get { return mTime; }
            }

            #endregion

            #region IDataSourceValue Members

            /// <summary>
            /// Through the data-source interface the whole point is returned, so consumers can read
            /// both SMA and StdDev. The field definitions in the static constructor pick out those
            /// two values.
            /// </summary>
            object IDataSourceValue.Value
            {
                get { return this; }
            }

            #endregion
        }
        #endregion

        #region IDataProvider interface

        private static readonly DataDefinition DataDef;
        /// <summary>
        /// Builds the shared data definition once for all instances. It exposes "MA" and "StdDev"
        /// as fields read from BBValue, and the StdDev field is formatted to two decimals.
        /// </summary>
        static BollingerBandStudy()
        {
            DataDef = new DataDefinition("BB", typeof(BBValue));
            DataDef.AddDataField(new DataField<BBValue, double>("MA", v => v.SMA, true, "", true, true));
            DataDef.AddDataField(new DataField<BBValue, double>("StdDev", v => v.StdDev, false, "{0:N2}", false, true));
        }

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        /// <summary>
        /// Forwards series updates to this study's subscribers. If a handler throws, the exception
        /// is traced and not passed on, so a faulty listener cannot break the computation that
        /// raised the update.
        /// </summary>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception x)
                {
                    Tracing.ErrorTrace("BollingerBandStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", x);
                }
            }
        }

        public DataDefinition DataDefinition
        {
            get { return DataDef; }
        }

        public IDataSource Data
        {
            get { return mData; }
        }

        #endregion

        #region private members
        /// <summary>
        /// Price source for every bar value used by GetBarPrice. Changing it through PriceType
        /// forces a full recompute.
        /// </summary>
        private MAPriceType mPriceType = MAPriceType.Closing;
        private int mPeriods = 20;
        /// <summary>
        /// Band width multiplier. It is never stored in computed points, so changing it only
        /// changes drawing and summaries.
        /// </summary>
        private double mDeviations = 2;
        private Color mLineColor = Color.Green;
        private int mLineThickness = 1;
        private bool mDisplayMovingAverage = true;

        /// <summary>
        /// Computed band points in time order. Both constructors subscribe to its update event.
        /// </summary>
        private DataSeries mData = new DataSeries();
        #endregion

        #region constructors
        public BollingerBandStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, "BB")
        {
            // Re-raises the series' updates as this provider's DataSourceUpdated event.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public BollingerBandStudy(BarDataSeries series)
            : base(series)
        {
            // Same forwarding as the other constructor, for a study built directly on a bar
            // series.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }
        #endregion

        #region Configurable Members
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display SMA Value", "Display the moving average value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySMASummary { get; set; } = true;

        [PropertyConfig("Display Band Values", "Display the band values.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayBandSummary { get; set; } = true;

        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize
        {
            // Passes through to the base study's bar interval. DrawChartPlot compares that
            // interval with the chart's interval to decide whether to extend the lines.
            get { return BarInterval; }
            set { BarInterval = value; }
        }

        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("BB")]
        [DefaultOverridable(false)]
        public string Label
        {
            get { return CustomLabel; }
            // An empty string falls back to "BB", so the label and StudyName are never blank from
            // this setter. Null is not replaced.
            set
            {
                if (value == string.Empty)
                {
                    value = "BB";
                }
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("Price Type", "The price to use in computing the Bollinger Bands [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].")]
        [DefaultValue(MAPriceType.Closing)]
        public MAPriceType PriceType 
        {
            get { return mPriceType; }
            // Recomputes only when the price source actually changes, because every stored SMA and
            // StdDev depends on it. Unlike Periods, this setter does not call OnConfigChanged.
            set
            {
                bool recompute = mPriceType != value;
                mPriceType = value;
                if (recompute)
                {
                    RecomputeStudy();
                }
            }
        }
        
        [PropertyConfig("Periods", "The number of periods to use in computing the moving average.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(20)]
        public int Periods 
        { 
            get 
            { 
                return mPeriods;
            }
            // The window length sets both which bars produce points and each window sum. A change
            // therefore rebuilds the whole series. Config listeners are notified even when the
            // value is unchanged.
            set
            {
                bool recompute = mPeriods != value;
                mPeriods = value;
                if (recompute)
                {
                    RecomputeStudy();
                }
                OnConfigChanged();
            }
        }

        [PropertyConfig("Std Deviations", "The number of standard deviations to chart above and below the moving average.", MinValue = 0, MaxValue = 20, ValueIncrement = .25, DisplayDecimals = 2)]
        [DefaultValue(2d)]
        public double StdDeviations 
        { 
            get
            {
                return mDeviations; 
            }
            // No recompute is needed: stored points keep the raw standard deviation, and the
            // multiplier is applied at paint, summary and scale time.
            set
            {
                mDeviations = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("Line Color", "The color to draw the lines of this study.")]
        [DefaultValue(typeof(Color), "Green")]
        public Color LineColor 
        { 
            get
            {
                return mLineColor; 
            }
            set
            {
                mLineColor = value;
            }
        }

        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 1, MaxValue = 10)]
        [DefaultValue(1)]
        public int LineThickness 
        {
            get 
            {
                return mLineThickness;
            } 
            set
            { 
                mLineThickness = value; 
            } 
        }

        [PropertyConfig("Display Moving Average Line", "Whether to display or hide the moving average line.")]
        [DefaultValue(true)]
        public bool DisplayMovingAverage
        {
            get
            {
                return mDisplayMovingAverage;
            }
            set
            {
                mDisplayMovingAverage = value;
            }
        }

        /// <summary>
        /// The identifier is the base study's unique id as a string. ObjectId and the config
        /// category reuse it.
        /// </summary>
        public override string Id
        {
            get
            {
                return UniqueId.ToString();
            }
        }

        /// <summary>
        /// Formats label, window and multiplier, e.g. label "BB", 20 periods and 2 deviations give
        /// "BB(20/2)".
        /// </summary>
        public override string StudyName
        {
            get
            {
                return String.Format("{0}({1}/{2})",
                    Label, mPeriods, mDeviations);
            }
        }

        /// <summary>
        /// Builds the legend text. DateTime.MaxValue asks for the latest point, and any other time
        /// uses the nearest point. Values run lower band, average, upper band. For example, SMA
        /// 100, StdDev 1.5 and multiplier 2 give 97 - 100 - 103 after the study name. With both
        /// sub-options off, or with no data yet, only the name is shown.
        /// </summary>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty;

            // Before any point is computed there is nothing to format, so only the name and color
            // are shown.
            if (mData.Count == 0)
                return new Summary(SummaryIcon.Line, StudyName, LineColor);

            BBValue val = null;
            if (time != DateTime.MaxValue)
            {
                val = mData.GetNearestItem(time) as BBValue;
            }
            else
            {
                val = mData[mData.Count - 1] as BBValue;
            }

            List<string> values = new List<string>();
            if (DisplayBandSummary)
            {
                values.Add(GetFormattedPrice(val.SMA - mDeviations * val.StdDev));
            }
            if (DisplaySMASummary)
            {
                values.Add(GetFormattedPrice(val.SMA));
            }
            if (DisplayBandSummary)
            {
                values.Add(GetFormattedPrice(val.SMA + mDeviations * val.StdDev));
            }

            if (values.Count > 0)
            {
                return new Summary(SummaryIcon.Line, StudyName + " " + string.Join(" - ", values), LineColor);
            }
            return new Summary(SummaryIcon.Line, StudyName, LineColor);

        }
        #endregion

        public override StudyPosition DefaultPosition
        {
            get
            {
                return StudyPosition.Overlay;
            }
        }

        public override IValueScale CreateValueScale()
        {
            throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
        }

        /// <summary>
        /// Returns the smallest value range that holds every band in the time range, expanding by
        /// each point's lower and upper edge. The range therefore always covers the outer lines,
        /// not just the average.
        /// </summary>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            Range<double> r = new Range<double>();
            foreach (IDataPointValue val in mData.PointsBetween(range))
            {
                BBValue v = (BBValue)val;

                double mx = v.SMA + (mDeviations * v.StdDev);
                double mn = v.SMA - (mDeviations * v.StdDev);
                Range<double> range1 = new Range<double>(mn, mx);
                r = r.Expanded(range1);
            }

            return r;
        }

        /// <summary>
        /// With no computed points but more bars than the window length, the bar series' range is
        /// reported instead. Otherwise the computed series' own range is used.
        /// </summary>
        public override TimeRange GetTimeRange()
        {
            TimeRange tr = mData.SeriesTimeRange;
            if (tr.IsEmpty)
            {
                if (BarData.Count > mPeriods)
                {
                    // We can plot directly with the bar data
                    // if we have no data...
                    return BarData.SeriesTimeRange;
                }
            }
            return tr;
        }

        /// <summary>
        /// Asks for as many earlier bars as the window length, so the first visible bars can have a
        /// full window behind them.
        /// </summary>
        public override int PreceedingIntervals
        {
            get
            {
                return Periods;
            }
        }

        /// <summary>
        /// Incremental update. An empty series means a full computation. Otherwise points later
        /// than the "BaseDataPoint" bar are dropped, and computation resumes at the last remaining
        /// point, or at the latest point when there is no base bar.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            if (mData.Count == 0)
            {
                ComputeStudy(null);
            }
            else
            {
                BBValue val = null;
                BarDataSeries bars = BarData;
                if (bars != null)
                {
                    IBarDataPoint bar = bars.GetExData("BaseDataPoint") as IBarDataPoint;
                    if (bar != null)
                    {
                        IDataPointValue last = mData.GetLastItem();
                        // Removes points from the end until the last one is not after the base
                        // bar. The resume point then matches a bar that still exists in the bar
                        // data.
                        while (last != null && last.Time > bar.Time)
                        {
                            mData.RemoveDataPoint(last);
                            last = mData.GetLastItem();
                        }
                        val = last as BBValue;
                    }
                }

                if (val == null)
                {
                    val = mData.GetLastItem() as BBValue;
                }

                // ComputeStudy restarts at this point's own bar index using its stored partial
                // sum, so the last point is computed again from current bar prices.
                ComputeStudy(val);
            }
        }

        /// <summary>
        /// Full rebuild: clearing first means every point reflects the current price type and
        /// window.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            mData.Clear();
            ComputeStudy(null);
        }

        public override void Paint(PaintArgs p)
        {
            //
            // Draw the plot for the bands
            //
            DrawChartPlot(p);
        }

        /// <summary>
        /// Only discards the computed points. Nothing is rebuilt until the next update or
        /// recompute.
        /// </summary>
        protected override void OnResetStudy()
        {
            mData.Clear();
        }


        #region IConfigurable Members

        public string ObjectName
        {
            get { return StudyName; }
        }

        public string ObjectId
        {
            get { return Id; }
        }

        /// <summary>
        /// Uses the owning panel's category, so this study's settings are grouped with the panel.
        /// </summary>
        public string Category
        {
            get { return Panel.Category; }
        }

        public IConfigCategory ConfigCategory
        {
            get { return new SimpleConfigCategory(UniqueId, StudyName); }
        }

        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        /// <summary>
        /// The two summary detail options are editable only while the main summary switch is on.
        /// Every other property uses the base rule.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            if (propertyname == "DisplaySMASummary" ||
                propertyname == "DisplayBandSummary")
            {
                return DisplaySummary;
            }

            return IsPropertyEnabled(propertyname);
        }

        #endregion


        /// <summary>
        /// Draws the study in two passes. The buffered pass clears the hit regions and draws each
        /// completed segment between consecutive visible points, stopping at the last point because
        /// its bar may still change. The other pass draws only the segment into that last point,
        /// and may add flat lines from it to the chart's last bar. Every segment drawn is
        /// registered as a line region.
        /// </summary>
        private void DrawChartPlot(PaintArgs p)
        {
            if (p.IsBuffered)
            {
                ClearHitCache();
            }
            if (p.PlotRange.IsEmpty || mData.Count == 0)
            {
                return;
            }

            // Graphics state is saved here and restored in finally, so any change made while
            // drawing, or a failure partway, does not leak into later painting.
            GraphicsState gs = p.Graphics.Save();
            try
            {
                // Pens are added to this collection so all three are disposed when the block ends,
                // even if drawing throws.
                using (DisposableCollection d = new DisposableCollection())
                {
                    //
                    // Pens
                    //
                    Pen pnLine = new Pen(mLineColor, mLineThickness);
                    // The average line is dotted and the band lines are solid. This is the only
                    // visual difference between them, since all three share one color and
                    // thickness.
                    pnLine.EndCap = System.Drawing.Drawing2D.LineCap.Round;
                    pnLine.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot;

                    d.Add(pnLine);

                    Pen pnUpper = new Pen(mLineColor, mLineThickness);
                    pnUpper.EndCap = System.Drawing.Drawing2D.LineCap.Round;

                    d.Add(pnUpper);

                    Pen pnLower = new Pen(mLineColor, mLineThickness);
                    pnLower.EndCap = System.Drawing.Drawing2D.LineCap.Round;

                    d.Add(pnLower);

                    BBValue bbValA = null;
                    // The last point is treated as incomplete. The buffered pass leaves it out,
                    // and the unbuffered pass draws up to it.
                    BBValue incomplete = mData.GetLastItem() as BBValue;
                    if (p.IsBuffered)
                    {
                        foreach (IDataPointValue val in mData.PointsBetween(p.PlotRange, ChartUtil.RangeType))
                        {
                            BBValue bbVal = (BBValue)val;
                            // Stops at the last point so the cached, buffered image holds only
                            // segments that will not change.
                            if (bbVal == incomplete)
                            {
                                break;
                            }

                            // The first visible point only becomes the left end of the next
                            // segment; nothing is drawn for it alone.
                            if (bbValA == null)
                            {
                                bbValA = bbVal;
                                continue;
                            }

                            int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(bbValA.Time), 0);
                            int x2 = (int)Math.Round(p.TimeScale.GetTimePosition(bbVal.Time), 0);
                            int y1 = (int)Math.Round(p.ValueScale.ValuePosition(bbValA.SMA), 0);
                            int y2 = (int)Math.Round(p.ValueScale.ValuePosition(bbVal.SMA), 0);

                            if (mDisplayMovingAverage)
                            {
                                p.Graphics.DrawLine(pnLine, x1, y1, x2, y2);
                                RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));

                            }

                            x1 = (int)Math.Round(p.TimeScale.GetTimePosition(bbValA.Time), 0);
                            x2 = (int)Math.Round(p.TimeScale.GetTimePosition(bbVal.Time), 0);
                            // Upper band: the average plus the multiplier times the deviation,
                            // computed separately at each end of the segment.
                            y1 = (int)Math.Round(p.ValueScale.ValuePosition((bbValA.SMA + mDeviations * bbValA.StdDev)), 0);
                            y2 = (int)Math.Round(p.ValueScale.ValuePosition(bbVal.SMA + mDeviations * bbVal.StdDev), 0);

                            p.Graphics.DrawLine(pnUpper, x1, y1, x2, y2);
                            RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));

                            x1 = (int)Math.Round(p.TimeScale.GetTimePosition(bbValA.Time), 0);
                            x2 = (int)Math.Round(p.TimeScale.GetTimePosition(bbVal.Time), 0);
                            // Lower band, mirroring the upper band below the average.
                            y1 = (int)Math.Round(p.ValueScale.ValuePosition((bbValA.SMA - mDeviations * bbValA.StdDev)), 0);
                            y2 = (int)Math.Round(p.ValueScale.ValuePosition(bbVal.SMA - mDeviations * bbVal.StdDev), 0);

                            p.Graphics.DrawLine(pnLower, x1, y1, x2, y2);
                            RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));

                            bbValA = bbVal;
                        }
                    }
                    else
                    {
                        // Finds the point before the last one, so the live segment joins onto the
                        // last segment drawn by the buffered pass.
                        bbValA = mData.GetPreceedingItem(incomplete.Time) as BBValue;
                        if (bbValA != null)
                        {
                            TimeRange range = new TimeRange(bbValA.Time, incomplete.Time);
                            // The live segment is skipped when it lies outside the visible time
                            // range.
                            if (p.PlotRange.Intersects(range))
                            {
                                int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(bbValA.Time), 0);
                                int x2 = (int)Math.Round(p.TimeScale.GetTimePosition(incomplete.Time), 0);
                                int y1 = (int)Math.Round(p.ValueScale.ValuePosition(bbValA.Value), 0);
                                int y2 = (int)Math.Round(p.ValueScale.ValuePosition(incomplete.Value), 0);

                                if (mDisplayMovingAverage)
                                {
                                    p.Graphics.DrawLine(pnLine, x1, y1, x2, y2);
                                    RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));
                                }

                                x1 = (int)Math.Round(p.TimeScale.GetTimePosition(bbValA.Time), 0);
                                x2 = (int)Math.Round(p.TimeScale.GetTimePosition(incomplete.Time), 0);
                                y1 = (int)Math.Round(p.ValueScale.ValuePosition((bbValA.SMA + mDeviations * bbValA.StdDev)), 0);
                                y2 = (int)Math.Round(p.ValueScale.ValuePosition(incomplete.SMA + mDeviations * incomplete.StdDev), 0);

                                p.Graphics.DrawLine(pnUpper, x1, y1, x2, y2);
                                RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));

                                x1 = (int)Math.Round(p.TimeScale.GetTimePosition(bbValA.Time), 0);
                                x2 = (int)Math.Round(p.TimeScale.GetTimePosition(incomplete.Time), 0);
                                y1 = (int)Math.Round(p.ValueScale.ValuePosition((bbValA.SMA - mDeviations * bbValA.StdDev)), 0);
                                y2 = (int)Math.Round(p.ValueScale.ValuePosition(incomplete.SMA - mDeviations * incomplete.StdDev), 0);

                                p.Graphics.DrawLine(pnLower, x1, y1, x2, y2);
                                RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));
                            }
                        }

                        // When the study's interval differs from the chart's, the last point can
                        // sit before the chart's last bar. Flat lines at the last values then fill
                        // that gap.
                        if (!BarInterval.Equals(p.ChartInterval))
                        {
                            //
                            // There may be a small gap between
                            // the last point and the last bar...
                            //
                            if (p.LastBarTime > incomplete.Time)
                            {
                                int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(incomplete.Time), 0);
                                int x2 = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);
                                int y1 = (int)Math.Round(p.ValueScale.ValuePosition(incomplete.Value), 0);
                                int y2 = (int)Math.Round(p.ValueScale.ValuePosition(incomplete.Value), 0);

                                p.Graphics.DrawLine(pnLine, x1, y1, x2, y2);
                                RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));

                                x1 = (int)Math.Round(p.TimeScale.GetTimePosition(incomplete.Time), 0);
                                x2 = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);
                                y1 = (int)Math.Round(p.ValueScale.ValuePosition(incomplete.SMA + mDeviations * incomplete.StdDev), 0);
                                y2 = (int)Math.Round(p.ValueScale.ValuePosition(incomplete.SMA + mDeviations * incomplete.StdDev), 0);

                                p.Graphics.DrawLine(pnUpper, x1, y1, x2, y2);
                                RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));

                                x1 = (int)Math.Round(p.TimeScale.GetTimePosition(incomplete.Time), 0);
                                x2 = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);
                                y1 = (int)Math.Round(p.ValueScale.ValuePosition(incomplete.SMA - mDeviations * incomplete.StdDev), 0);
                                y2 = (int)Math.Round(p.ValueScale.ValuePosition(incomplete.SMA - mDeviations * incomplete.StdDev), 0);

                                p.Graphics.DrawLine(pnLower, x1, y1, x2, y2);
                                RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("BollingerBandWidth.DrawChartPlot(), Render failed. {0}", e);
            }
            finally
            {
                p.Graphics.Restore(gs);
            }
        }

        public DataSeries DataSeries
        {
            get { return mData; }
        }

        /// <summary>
        /// Computes points from startpt's bar index (or from the first bar when startpt is null) to
        /// the end of the bar data. A window sum is kept by adding each new price and taking out
        /// the oldest. For example, with 3 periods and prices 10, 11, 12, 13: at index 2 the sum is
        /// 33, the SMA is 11 and the deviation is sqrt((1+0+1)/2) = 1. The stored Accum is 21, and
        /// the sum becomes 23 before index 3 adds 13 to give an SMA of 12.
        /// </summary>
        private void ComputeStudy(BBValue startpt)
        {
            int start = 0;
            double accum = 0;
            if (startpt != null)
            {
                start = startpt.DataIndex;
                accum = startpt.Accum;
            }

            // Batches the additions into one update. EndUpdate runs in finally so the series is
            // closed even if computation fails.
            mData.BeginUpdate();
            try
            {
                for (int i = start; i < BarData.Count; i++)
                {
                    IBarDataPoint bar = BarData[i];
                    double price = GetBarPrice(bar);

                    accum += price;

                    // Bars before the first full window only add to the sum; the first point
                    // appears at index mPeriods - 1.
                    if (i >= mPeriods - 1)
                    {
                        double sma = accum / mPeriods;
                        double val = 0;
                        // Sample standard deviation, dividing by n - 1. It is computed by a full
                        // pass over the window at each bar, not from the running sum. With one
                        // period the deviation stays 0 and both bands lie on the average.
                        if (mPeriods > 1)
                        {
                            for (int k = 0; k < mPeriods; k++)
                            {
                                val += Math.Pow((GetBarPrice(BarData[i - k]) - sma), 2);
                            }
                            val /= mPeriods - 1;
                            val = Math.Sqrt(val);
                        }
                        // Stores the sum minus this bar's price, so a later resume at this index
                        // can add the price back and rebuild the same point.
                        mData.AddDataPoint(new BBValue(bar.Time, sma, val, (accum - price), i));
                        // Takes out the oldest price in the window, so the sum is ready for the
                        // next bar.
                        accum -= GetBarPrice(BarData[i - mPeriods + 1]);
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("BollingerBandStudy.ComputeStudy(), Computation failed. {0}", e);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Picks the price for one bar according to mPriceType. Any value not matched by a case
        /// keeps the closing price set before the switch.
        /// </summary>
        private double GetBarPrice(IBarDataPoint bar)
        {
            double val = bar.Close;

            switch (mPriceType)
            {
                case MAPriceType.Opening:
                    val = bar.Open;
                    break;
                case MAPriceType.High:
                    val = bar.High;
                    break;
                case MAPriceType.Low:
                    val = bar.Low;
                    break;
                case MAPriceType.Closing:
                    val = bar.Close;
                    break;
                case MAPriceType.Average:
                    // Average is the high-low midpoint, unlike Typical, which also counts the
                    // close.
                    val = (bar.High + bar.Low) / 2;
                    break;
                case MAPriceType.Typical:
                    val = (bar.High + bar.Low + bar.Close) / 3;
                    break;
                case MAPriceType.Weighted:
                    // Weighted counts the close twice, e.g. high 12, low 8 and close 11 give
                    // (12+8+11+11)/4 = 10.5.
                    val = (bar.High + bar.Low + bar.Close + bar.Close) / 4;
                    break;
            }

            return val;
        }

    }
}
