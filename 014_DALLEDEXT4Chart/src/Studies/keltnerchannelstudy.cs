/*
 * Computes and draws Keltner Channels on a price chart: an exponential moving average of a chosen
 * bar price with upper and lower lines placed a multiple of the average true range above and below
 * it. ComputeEMAStudy and ComputeATRStudy each fill their own series from BarData. ComputeStudy
 * then joins the two series by time into KELTValue records in mData. OnUpdateStudy decides whether
 * to rebuild everything or to trim and continue from the last stored record. Painting, summaries
 * and scale ranges read only mData and apply the multiple when they are read, so changing the
 * multiple needs no recomputation.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using DALLEDEX.T4Chart;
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
    [Study("KELT", "Keltner Channels (KELT)", StudyType.Overlay, StudyCategory.Overlay, Description = "Displays upper and lower limits for price movements based on the Average True Range of prices.", Enabled = true),
    Configurable("Keltner Channels", "Displays upper and lower limits for price movements based on the Average True Range of prices.", UserDefaults = true),
    ChartTypeSupported(ChartType.Renko, true),
    ChartTypeSupported(ChartType.PointAndFigure, true)]
	class KeltnerChannelStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        /// <summary>
        /// One joined result point: the EMA and ATR for the same bar time, plus the bar index they
        /// came from; the channel lines are never stored and are derived as EMA ± multiple × ATR
        /// wherever they are needed.
        /// </summary>
        class KELTValue : IDataPointValue, IDataSourceValue
        {
            readonly DateTime mTime;
            public readonly double ATR;
            public readonly double EMA;
            public readonly int DataIndex;

            public KELTValue(DateTime time, double atr, double ema, int idx)
            {
                mTime = time;
                ATR = atr;
                EMA = ema;
                DataIndex = idx;
            }

            /// <summary>
            /// The plain numeric value is the EMA, so any consumer that reads only Value sees the
            /// middle line, not the bands.
            /// </summary>
            public double Value
            {
                get { return EMA; }
            }

            public DateTime Time
            {
                get { return mTime; }
            }

            /// <summary>
            /// Returns the record itself rather than a number, so consumers of the data source can
            /// reach both fields, as the EMA and ATR field accessors registered in the static
            /// constructor do.
            /// </summary>
            object IDataSourceValue.Value
            {
                get { return this; }
            }
        }

        /// <summary>
        /// One smoothed average-true-range point; DataIndex is the bar index it was computed at,
        /// which ComputeATRStudy uses to resume an incremental update.
        /// </summary>
        public class ATRValue : IDataPointValue
        {
            object DALLEDEX.T4Chart.DataProvider.IDataSourceValue.Value { get { return this; } }
            readonly DateTime mTime;
            public readonly double ATR;
            public readonly int DataIndex;

            public ATRValue(DateTime time, double atr, int idx)
            {
                mTime = time;
                ATR = atr;
                DataIndex = idx;
            }

            public double Value
            {
                get { return ATR; }
            }

            public DateTime Time
            {
                get { return mTime; }
            }
        }

        /// <summary>
        /// One EMA point. PrevEMA keeps the EMA of the bar before, so an incremental update can
        /// recompute this same bar from its own predecessor without walking back through the
        /// series.
        /// </summary>
        class EMAValue : IDataPointValue
        {
            object DALLEDEX.T4Chart.DataProvider.IDataSourceValue.Value { get { return this; } }
            readonly DateTime mTime;
            public readonly double EMA;
            public readonly double PrevEMA;
            public readonly int DataIndex;

            public EMAValue(DateTime time, double ema, double prevema, int idx)
            {
                mTime = time;
                EMA = ema;
                PrevEMA = prevema;
                DataIndex = idx;
            }

            public double Value
            {
                get { return EMA; }
            }

            public DateTime Time
            {
                get { return mTime; }
            }
        }

        /// <summary>
        /// Raised whenever mData reports an update; the constructors wire that forwarding.
        /// </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        /// <summary>
        /// Shared description of the KELTValue record, exposing its EMA and ATR through named
        /// fields for data consumers.
        /// </summary>
        static readonly DataDefinition DataDef;

        MAPriceType mEMAPriceType = MAPriceType.Closing;
        int mEMAPeriods = 20;
        int mATRPeriods = 10;
        /// <summary>
        /// Channel distance in ATR units; it is applied at draw, summary and scale time, never
        /// baked into stored values.
        /// </summary>
        double mATRMultiple = 2.0f;

        Color mEMALineColor = Color.Orange;
        Color mChannelLineColor = Color.Blue;
        int mLineThickness = 1;

        /// <summary>
        /// EMA points keyed by bar time; the first one appears at bar index EMAPeriods, because the
        /// bar before that only seeds the average.
        /// </summary>
        DataSeries mEMAData = new DataSeries();
        /// <summary>
        /// ATR points; the first one appears at bar index ATRPeriods - 1.
        /// </summary>
        DataSeries mATRData = new DataSeries();
        /// <summary>
        /// Joined result series holding only times present in both the EMA and the ATR series;
        /// everything that is drawn or published reads from here.
        /// </summary>
        DataSeries mData = new DataSeries();

        static KeltnerChannelStudy()
        {
            DataDef = new DataDefinition("KELT", typeof(KELTValue));
            DataDef.AddDataField(new DataField<KELTValue, double>("EMA", v => v.EMA));
            DataDef.AddDataField(new DataField<KELTValue, double>("ATR", v => v.ATR, false));
        }

        #region Configuration

        /// <summary>
        /// Determines whether to display the summary informations for this study or not.
        /// </summary>
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup="Summaries"),
        System.ComponentModel.DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        /// <summary>
        /// Determines whether to display the EMA study value in the summary.
        /// </summary>
        [PropertyConfig("Display EMA Value", "Display the moving average value.", CustomGroup="Summaries"),
        DefaultValue(true)]
        public bool DisplayEMASummary { get; set; } = true;

        /// <summary>
        /// Determines whether to display the channel line values or not.
        /// </summary>
        [PropertyConfig("Display Channel Values", "Display the channel values.", CustomGroup="Summaries"),
        DefaultValue(true)]
        public bool DisplayChannelSummary { get; set; } = true;

		#endregion
        #region Constructors
		/// <summary> 
		/// Initializes a new KeltnerChannelStudy instance,
		/// with a specified bar input 
		/// </summary>
		public KeltnerChannelStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
			: base(chart, interval, market, restoreID, "KELT") 
		{
            // Relays updates of the result series as this study's own DataSourceUpdated event, so
            // subscribers see the study as the sender.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

        /// <summary>
        /// Initializes a new KeltnerChannelStudy instance,
        /// with a specified bar input.
		/// </summary>
		public KeltnerChannelStudy(BarDataSeries series)
            : base(series)
		{
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

        /// <summary>
        /// Exceptions thrown by subscribers are traced and swallowed, so a failing handler cannot
        /// interrupt the computation that triggered the update.
        /// </summary>
        void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("KeltnerChannelStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }
        #endregion

		#region Public Properties

        /// <summary>
        /// The bar interval
        /// </summary>
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false),
        RequiresRole(UserRole.Standard),
        DefaultOverridable(false)]
        public BarInterval BarSize
        {
            // Passes straight through to the base BarInterval.
            get { return BarInterval; }
            set { BarInterval = value; }
        }

        /// <summary>
        /// The caption of the indicator
        /// </summary>
        [PropertyConfig("Custom Label", "Custom label for this study."),
        DefaultValue("KELT"),
        DefaultOverridable(false)]
        public string Label
        {
            get { return CustomLabel; }
            set
            {
                // An empty label falls back to "KELT"; a null value is not replaced.
                if (value == string.Empty)
                    value = "KELT";
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        /// <summary>
        /// Gets or sets the bar data field to use in calculating the indicator value.
        /// </summary>
        [PropertyConfig("EMA Price Type", "The price to use in computing the exponential moving average [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ]."),
        DefaultValue(MAPriceType.Closing)]
        public MAPriceType EMAPriceType
        {
            get { return mEMAPriceType; }
            set
            {
                // Rebuilds all three series only when the price type actually changes, because
                // every EMA value depends on it.
                bool recompute = (mEMAPriceType != value);
                mEMAPriceType = value;
                if (recompute)
                    RecomputeStudy();
            }
        }

        /// <summary>
        /// Gets or sets the period of bars to use in calculating the indicator value.
        /// </summary>
        [PropertyConfig("EMA Periods", "The number of periods to use in computing the exponential moving average.", MinValue = 1, MaxValue = 10000),
        DefaultValue(20)]
        public int EMAPeriods
        {
            get { return mEMAPeriods; }
            set
            {
                // A new period changes both the seed bar and the smoothing factor, so the whole
                // study is rebuilt; setting the same value skips that work but still reports a
                // configuration change.
                bool recompute = (mEMAPeriods != value);
                mEMAPeriods = value;
                if (recompute)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        /// <summary>
        /// Gets or sets the period of bars to use in calculating the indicator value.
        /// </summary>
        [PropertyConfig("ATR Periods", "The number of periods to use in computing the average true range.", MinValue = 1, MaxValue = 10000),
        DefaultValue(10)]
        public int ATRPeriods
        {
            get { return mATRPeriods; }
            set
            {
                // A new period moves the seed bar and the smoothing weights of every ATR value, so
                // the study is rebuilt when it differs.
                bool recompute = (mATRPeriods != value);
                mATRPeriods = value;
                if (recompute)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        /// <summary>
        /// Gets or sets the multiple of the average true range to draw the channel lines from the exponential moving average.
        /// </summary>
        [PropertyConfig("ATR Multiple", "The multiple of ATR value that the channel lines are drawn from the EMA.", MinValue = 0, MaxValue = 20, ValueIncrement = 0.25, DisplayDecimals = 2),
        DefaultValue(2.0)]
        public double StdDeviations
        {
            get { return mATRMultiple; }
            set
            {
                // No recompute is needed, because the multiple is applied only when bands are
                // read; the next paint or summary uses it at once.
                mATRMultiple = value;
                OnConfigChanged();
            }
        }

        /// <summary>
        /// Gets or sets the color to draw the lines of the study.
        /// </summary>
        [PropertyConfig("EMA Line Color","The color to the EMA lines of this study."),
        DefaultValue(typeof(Color),"Orange")]
        public Color LineColor
        {
            get { return mEMALineColor; }
            set
            {
                // Only read when DrawChartPlot creates its pens, so the change shows on the next
                // paint.
                mEMALineColor = value;
            }
        }

        /// <summary>
        /// Gets or sets the color to draw the bands of the study.
        /// </summary>
        [PropertyConfig("Channel Line Color", "The color to the channel lines of this study."),
        DefaultValue(typeof(Color), "Blue")]
        public Color ChannelLineColor
        {
            get { return mChannelLineColor; }
            set
            {
                mChannelLineColor = value;
            }
        }

        /// <summary>
        /// Gets or sets the thickness of the plot line.
        /// </summary>
        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7),
        DefaultValue(1)]
        public int LineThickness
        {
            get { return mLineThickness; }
            set
            {
                // Used as the pen width for both the EMA line and the channel lines.
                mLineThickness = value;
            }
        }
        #endregion

        #region Abstract Member Impl

        /// <summary>
        /// Return the unique ID of this study.
        /// </summary>
        public override string Id { get { return UniqueId.ToString(); } }

        /// <summary>
        /// Return the unique name of this study.
        /// </summary>
        public override string StudyName
        {
            // With the default settings this gives "KELT(20/2.00/10)": the EMA periods, then the
            // multiple to two decimals, then the ATR periods.
            get { return string.Format("{0}({1}/{2:N2}/{3})", Label, mEMAPeriods, mATRMultiple, mATRPeriods); }
        }

        /// <summary>
        /// With no data it shows just the name; otherwise it picks a point and appends the selected
        /// values in the order lower band, EMA, upper band, joined by " - ".
        /// </summary>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty;

            if (mData.Count == 0)
                return new Summary(SummaryIcon.Line, StudyName, LineColor);

            KELTValue val = null;

            // DateTime.MaxValue stands for the latest value; any other time takes the point
            // nearest to it.
            if (time != DateTime.MaxValue)
            {
                val = mData.GetNearestItem(time) as KELTValue;
            }
            else
            {
                val = mData[mData.Count - 1] as KELTValue;
            }

            List<string> data = new List<string>();
            // Example: EMA 100, ATR 1.5 and multiple 2 give a lower band of 97 and an upper band
            // of 103.
            if (DisplayChannelSummary) data.Add(GetFormattedPrice(val.EMA - mATRMultiple * val.ATR));
            if (DisplayEMASummary) data.Add(GetFormattedPrice(val.EMA));
            if (DisplayChannelSummary) data.Add(GetFormattedPrice(val.EMA + mATRMultiple * val.ATR));

            // When both sub-toggles are off the list is empty and only the name is shown.
            if (data.Count > 0)
                return new Summary(SummaryIcon.Line, string.Format("{0} {1}", StudyName, string.Join(" - ", data)), LineColor);

            return new Summary(SummaryIcon.Line, StudyName, LineColor);
        }

        /// <summary> 
        /// Call to determine how this indicator should be displayed by default
        /// </summary>
        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Overlay; }
        }

        /// <summary> 
        /// Call to create a scale to be used by this indicator,
        /// if this indicator is docked on the secondary panel
        /// </summary>
        public override IValueScale CreateValueScale()
        {
            throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
        }

        /// <summary>
        /// Call to obtain the range of prices this indicator covers for the specified time range
        /// </summary>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            Range<double> totalRange = new Range<double>();
            // The vertical range covers both bands of every point in the time range, not only the
            // EMA, so the channel lines are not clipped when the chart fits its scale.
            foreach (KELTValue val in mData.PointsBetween(range))
            {
                double high = val.EMA + mATRMultiple* val.ATR;
                double low = val.EMA - mATRMultiple * val.ATR;
                Range<double> r = new Range<double>(low, high);
                totalRange = totalRange.Expanded(r);
            }
            return totalRange;
        }

        /// <summary>
        /// Call to obtain the full time range this indicator covers.
        /// </summary>
        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        /// <summary> 
        /// Call to receive the number of extra intervals this indicator requires
        /// for preceeding computations. The package host will ensure that this
        /// number of intervals are published ahead of the starting time of the 
        /// plot time being requested
        /// </summary>
        public override int PreceedingIntervals
        {
            // The larger period is requested, since the EMA needs EMAPeriods bars to seed and the
            // ATR needs ATRPeriods; with the defaults that is 20 bars.
            get { return Math.Max(mATRPeriods, mEMAPeriods); }
        }

        /// <summary> 
        /// Call to obtain the keltner channels for the bar intervals.
        /// This call can be used to update the last updated study value, 
        /// or incorporate new values from the current bar data availability
        /// </summary>
        protected override void OnUpdateStudy()
        {
            // An empty result series means nothing can be resumed, so everything is computed from
            // bar 0.
            if (mData.Count == 0)
            {
                ComputeStudy(null);
            }
            else
            {
                KELTValue startpt = null;

                BarDataSeries bars = BarData;
                if (bars != null)
                {
                    // When the bar series carries a base data point, stored values later than its
                    // time are dropped from all three series, so those bars are recomputed from
                    // that point on.
                    IBarDataPoint basept = bars.GetExData("BaseDataPoint") as IBarDataPoint;
                    if (basept != null)
                    {
                        // Remove any items after the reference point in time
                        IDataPointValue udval = mEMAData.GetLastItem();
                        while (udval != null && udval.Time > basept.Time)
                        {
                            mEMAData.RemoveDataPoint(udval);
                            udval = mEMAData.GetLastItem();
                        }
                        udval = mATRData.GetLastItem();
                        while (udval != null && udval.Time > basept.Time)
                        {
                            mATRData.RemoveDataPoint(udval);
                            udval = mATRData.GetLastItem();
                        }
                        udval = mData.GetLastItem();
                        while (udval != null && udval.Time > basept.Time)
                        {
                            mData.RemoveDataPoint(udval);
                            udval = mData.GetLastItem();
                        }

                        // The last surviving result point becomes the place to resume from; it is
                        // null if trimming removed every point.
                        startpt = udval as KELTValue;
                    }
                }

                // Without a base point nothing is trimmed and the update resumes from the latest
                // stored result.
                if (startpt == null)
                    startpt = mData.GetLastItem() as KELTValue;

                ComputeStudy(startpt);
            }
        }

        /// <summary> 
        /// Call when the study must be recomputed completely. This is typically
        /// caused by some configuration change.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            // All three series must be cleared first, because ComputeStudy(null) appends from bar
            // 0 and would otherwise add to the old values.
            mEMAData.Clear();
            mATRData.Clear();
            mData.Clear();
            ComputeStudy(null);
        }

        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        /// <summary> 
        /// Call when the study must be reset completely. This is typically
        /// caused by a chart reset.
        /// </summary>
        protected override void OnResetStudy()
        {
            // Clears the data without computing; new values come from a later update or recompute.
            mEMAData.Clear();
            mATRData.Clear();
            mData.Clear();
        }

        #endregion

        #region IConfigurable Impl

        public string ObjectName { get { return StudyName; } }

        public string ObjectId { get { return Id; } }

        public string Category { get { return Panel.Category; } }

        public IConfigCategory ConfigCategory
        {
            get { return new SimpleConfigCategory(UniqueId, StudyName); }
        }

        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        /// <summary>
        /// Returns whether or not the configuration property is enabled.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            // The two detail toggles are editable only while the summary as a whole is shown.
            if (propertyname == "DisplayEMASummary" ||
                propertyname == "DisplayChannelSummary")
            {
                return DisplaySummary;
            }

            return IsPropertyEnabled(propertyname);
        }
        #endregion

        #region Rendering
        /// <summary>
        /// Draws three polylines per segment, the EMA with its own pen and both bands with the
        /// channel pen, and registers each segment as a hit region. A buffered paint redraws all
        /// visible history except the newest segment; a non-buffered paint draws only that newest
        /// segment plus an optional horizontal extension.
        /// </summary>
        void DrawChartPlot(PaintArgs p)
        {
            if (p.IsBuffered)
            {
                // Hit regions are rebuilt only on a full buffered paint; a non-buffered paint adds
                // its regions on top of them.
                ClearHitCache();
            }

            if (p.PlotRange.IsEmpty || mData.Count == 0)
                return;

            // The graphics state is saved so the finally block restores it even when drawing
            // throws.
            GraphicsState state = p.Graphics.Save();
            try
            {
                using (DisposableCollection cleanup = new DisposableCollection())
                {
                    // Pens are added to the cleanup collection so they are disposed when the using
                    // block ends.
                    Pen linepen = new Pen(mEMALineColor, mLineThickness);
                    linepen.EndCap = System.Drawing.Drawing2D.LineCap.Round;
                    cleanup.Add(linepen);
                    Pen bandpen = new Pen(mChannelLineColor, mLineThickness);
                    bandpen.EndCap = System.Drawing.Drawing2D.LineCap.Round;
                    cleanup.Add(bandpen);

                    KELTValue prev = null;
                    KELTValue latestval = mData.GetLastItem() as KELTValue;
                    // latestval is excluded from the buffered pass; the segment that ends at it is
                    // drawn by the non-buffered pass.
                    if (p.IsBuffered)
                    {
                        // render the whole study from scratch for the buffered rendering.
                        foreach (KELTValue val in mData.PointsBetween(p.PlotRange))
                        {
                            // Stopping at the latest point leaves the newest segment out of the
                            // buffered image, where it would go stale as the last bar keeps
                            // changing.
                            if (val == latestval)
                                break;

                            // The first point in range only becomes the start of the next segment;
                            // nothing is drawn for it alone.
                            if (prev == null)
                            {
                                prev = val;
                            }
                            else
                            {
                                int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(prev.Time), 0);
                                int x2 = (int)Math.Round(p.TimeScale.GetTimePosition(val.Time), 0);

                                int y1 = (int)Math.Round(p.ValueScale.ValuePosition(prev.EMA), 0);
                                int y2 = (int)Math.Round(p.ValueScale.ValuePosition(val.EMA), 0);
                                p.Graphics.DrawLine(linepen, x1, y1, x2, y2);
                                RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));

                                x1 = (int)Math.Round(p.TimeScale.GetTimePosition(prev.Time), 0);
                                x2 = (int)Math.Round(p.TimeScale.GetTimePosition(val.Time), 0);
                                // The upper band is recomputed from each point's EMA and ATR with
                                // the current multiple.
                                y1 = (int)Math.Round(p.ValueScale.ValuePosition(prev.EMA + mATRMultiple * prev.ATR), 0);
                                y2 = (int)Math.Round(p.ValueScale.ValuePosition(val.EMA + mATRMultiple * val.ATR), 0);
                                p.Graphics.DrawLine(bandpen, x1, y1, x2, y2);
                                RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));

                                x1 = (int)Math.Round(p.TimeScale.GetTimePosition(prev.Time), 0);
                                x2 = (int)Math.Round(p.TimeScale.GetTimePosition(val.Time), 0);
                                y1 = (int)Math.Round(p.ValueScale.ValuePosition(prev.EMA - mATRMultiple * prev.ATR), 0);
                                y2 = (int)Math.Round(p.ValueScale.ValuePosition(val.EMA - mATRMultiple * val.ATR), 0);
                                p.Graphics.DrawLine(bandpen, x1, y1, x2, y2);
                                RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));

                                prev = val;
                            }
                        }
                    }
                    else
                    {
                        // try rendering partial progression (this is for the non-buffered painting).
                        prev = mData.GetPreceedingItem(latestval.Time) as KELTValue;
                        // With only one result point there is no preceding item, so no segment is
                        // drawn.
                        if (prev != null)
                        {
                            TimeRange range = new TimeRange(prev.Time, latestval.Time);
                            // Skips drawing when the newest segment lies wholly outside the
                            // visible time range.
                            if (p.PlotRange.Intersects(range))  // only if it's within the range that we need to paint.
                            {
                                int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(prev.Time), 0);
                                int x2 = (int)Math.Round(p.TimeScale.GetTimePosition(latestval.Time), 0);
                                int y1 = (int)Math.Round(p.ValueScale.ValuePosition(prev.EMA), 0);
                                int y2 = (int)Math.Round(p.ValueScale.ValuePosition(latestval.EMA), 0);
                                p.Graphics.DrawLine(linepen, x1, y1, x2, y2);
                                RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));

                                x1 = (int)Math.Round(p.TimeScale.GetTimePosition(prev.Time), 0);
                                x2 = (int)Math.Round(p.TimeScale.GetTimePosition(latestval.Time), 0);
                                y1 = (int)Math.Round(p.ValueScale.ValuePosition(prev.EMA + mATRMultiple * prev.ATR), 0);
                                y2 = (int)Math.Round(p.ValueScale.ValuePosition(latestval.EMA + mATRMultiple * latestval.ATR), 0);
                                p.Graphics.DrawLine(bandpen, x1, y1, x2, y2);
                                RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));

                                x1 = (int)Math.Round(p.TimeScale.GetTimePosition(prev.Time), 0);
                                x2 = (int)Math.Round(p.TimeScale.GetTimePosition(latestval.Time), 0);
                                y1 = (int)Math.Round(p.ValueScale.ValuePosition(prev.EMA - mATRMultiple * prev.ATR), 0);
                                y2 = (int)Math.Round(p.ValueScale.ValuePosition(latestval.EMA - mATRMultiple * latestval.ATR), 0);
                                p.Graphics.DrawLine(bandpen, x1, y1, x2, y2);
                                RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));
                            }
                        }

                        // When the study runs on a different interval from the chart, its latest
                        // value can be older than the chart's last bar; the lines are then carried
                        // flat from that value up to the last bar.
                        if (!BarInterval.Equals(p.ChartInterval) && p.LastBarTime > latestval.Time)
                        {
                            // extend the latest value to the latest bar time.
                            int x1 = (int)Math.Round(p.TimeScale.GetTimePosition(latestval.Time), 0);
                            int x2 = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);
                            // Both ends use the same value, so the extension is horizontal; Value
                            // here is the EMA.
                            int y1 = (int)Math.Round(p.ValueScale.ValuePosition(latestval.Value), 0);
                            int y2 = (int)Math.Round(p.ValueScale.ValuePosition(latestval.Value), 0);
                            p.Graphics.DrawLine(linepen, x1, y1, x2, y2);
                            RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));

                            x1 = (int)Math.Round(p.TimeScale.GetTimePosition(latestval.Time), 0);
                            x2 = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);
                            y1 = (int)Math.Round(p.ValueScale.ValuePosition(latestval.EMA + mATRMultiple * latestval.ATR), 0);
                            y2 = (int)Math.Round(p.ValueScale.ValuePosition(latestval.EMA + mATRMultiple * latestval.ATR), 0);
                            p.Graphics.DrawLine(bandpen, x1, y1, x2, y2);
                            RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));

                            x1 = (int)Math.Round(p.TimeScale.GetTimePosition(latestval.Time), 0);
                            x2 = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);
                            y1 = (int)Math.Round(p.ValueScale.ValuePosition(latestval.EMA - mATRMultiple * latestval.ATR), 0);
                            y2 = (int)Math.Round(p.ValueScale.ValuePosition(latestval.EMA - mATRMultiple * latestval.ATR), 0);
                            p.Graphics.DrawLine(bandpen, x1, y1, x2, y2);
                            RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("KeltnerChannelStudy.DrawChartPlot(), Render failed. {0}", ex);
            }
            finally
            {
                // Runs after both success and failure, so later painters always get the original
                // graphics state back.
                p.Graphics.Restore(state);
            }
        }
        #endregion
        #region Computation
        /// <summary>
        /// Gets the indicator result series.
        /// </summary>
        public DataSeries DataSeries
        {
            get { return mData; }
        }

        /// <summary>
        /// Builds result points by pairing EMA and ATR values at equal times. With a start point,
        /// both component series are first extended, then pairing walks forward from the start
        /// point's time. With no start point, both series are computed from bar 0 and merged in
        /// order from the beginning.
        /// </summary>
        void ComputeStudy(KELTValue startpt)
        {
            mData.BeginUpdate();
            try
            {
                if (startpt != null)
                {
                    // Each component series resumes from its own last item, which is recomputed,
                    // so a changed last bar takes effect.
                    ComputeEMAStudy(mEMAData.Count == 0 ? null : mEMAData.GetLastItem() as EMAValue);
                    ComputeATRStudy(mATRData.Count == 0 ? null : mATRData.GetLastItem() as ATRValue);
                    DateTime time = startpt.Time;
                    // Both series are looked up at the start point's time; if either has no value
                    // there, the loop below adds nothing.
                    EMAValue val = mEMAData[time] as EMAValue;
                    ATRValue atr = mATRData[time] as ATRValue;
                    // Pairing stops at the first point where the two series no longer share both
                    // time and bar index, or where either series runs out.
                    while (val != null && atr != null && val.Time == atr.Time && val.DataIndex == atr.DataIndex)
                    {
                        mData.AddDataPoint(new KELTValue(val.Time, atr.ATR, val.EMA, val.DataIndex));
                        val = mEMAData.GetNextItem(val.Time) as EMAValue;
                        atr = mATRData.GetNextItem(atr.Time) as ATRValue;
                    }
                }
                else
                {
                    ComputeEMAStudy(null);
                    ComputeATRStudy(null);
                    // Merge of two time-ordered series: equal times produce a result point and the
                    // older side advances alone. With the defaults, ATR entries for bars 9 to 19
                    // have no EMA partner and are skipped, so the first result is at bar 20.
                    int emacounter = 0;
                    int atrcounter = 0;
                    while (emacounter < mEMAData.Count && atrcounter < mATRData.Count)
                    {
                        EMAValue val = mEMAData[emacounter] as EMAValue;
                        ATRValue atr = mATRData[atrcounter] as ATRValue;
                        if (val.Time == atr.Time)
                        {
                            mData.AddDataPoint(new KELTValue(val.Time, atr.ATR, val.EMA, val.DataIndex));
                            emacounter++;
                            atrcounter++;
                        }
                        else if (val.Time < atr.Time)
                        {
                            emacounter++;
                        }
                        else if (atr.Time < val.Time)
                        {
                            atrcounter++;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("KeltnerChannelStudy.ComputeStudy(), Computation failed. {0}", ex);
            }
            finally
            {
                // EndUpdate runs even after a failure, so the series is not left in update mode.
                mData.EndUpdate();
            }
        }

        /// <summary>
        /// Standard EMA with smoothing factor k = 2 / (periods + 1), seeded by the simple average
        /// of the first EMAPeriods bars; the seed bar itself adds no point. Example with 3 periods
        /// and closes 10, 11, 12, 13: the seed at bar 2 is 11, and bar 3 gives (13 - 11) × 0.5 + 11
        /// = 12.
        /// </summary>
        void ComputeEMAStudy(EMAValue startpt)
        {
            mEMAData.BeginUpdate();
            try
            {
                // With the default 20 periods, k = 2/21, about 0.095.
                double k = 2 / ((double)mEMAPeriods + 1);
                int counter = 0;
                double prevEMA = 0;
                if (startpt != null)
                {
                    // On resume, the last stored bar is recomputed from its saved PrevEMA, so the
                    // result matches a full computation.
                    counter = startpt.DataIndex;
                    prevEMA = startpt.PrevEMA;
                }
                for (int i = counter; i < BarData.Count; ++i)
                {
                    IBarDataPoint curBar = BarData[i];

                    double barprice = GetBarPrice(curBar);

                    // This seed branch runs only when the loop actually reaches bar EMAPeriods -
                    // 1, that is, on a run that starts at or before it.
                    if (i == mEMAPeriods - 1)
                    {
                        double totalavg = 0.0F;
                        for (int j = 0; j < mEMAPeriods; j++)
                        {
                            IBarDataPoint priorBar = BarData[j];
                            totalavg = totalavg + GetBarPrice(priorBar);
                        }

                        prevEMA = totalavg / mEMAPeriods;
                    }

                    else if (i > mEMAPeriods - 1)
                    {
                        // Each new point keeps the EMA it was derived from, which is what makes a
                        // later resume at this index possible.
                        double myEMA = (barprice - prevEMA) * k + prevEMA;
                        mEMAData.AddDataPoint(new EMAValue(curBar.Time, myEMA, prevEMA, i));
                        prevEMA = myEMA;
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("KeltnerChannelStudy.ComputeEMAStudy(), Computation failed. {0}", ex);
            }
            finally
            {
                mEMAData.EndUpdate();
            }
        }

        /// <summary>
        /// Average true range with Wilder smoothing. True range is the largest of high minus low,
        /// the distance from high to the previous close and the distance from low to the previous
        /// close. The first ATR, at bar ATRPeriods - 1, is the plain average of the first
        /// ATRPeriods ranges.
        /// </summary>
        void ComputeATRStudy(ATRValue startpt)
        {
            int counter = 0;
            double prevATR = 0;
            if (startpt != null)
            {
                // Resuming needs the ATR before the start point, to recompute the start bar; if
                // there is none, counter and prevATR stay 0 and the loop restarts from bar 0.
                ATRValue prevval = mATRData.GetPreceedingItem(startpt.Time) as ATRValue;
                if (prevval != null)
                {
                    counter = startpt.DataIndex;
                    prevATR = prevval.ATR;
                }
            }

            mATRData.BeginUpdate();
            try
            {
                for (int i = counter; i < BarData.Count; ++i)
                {
                    if (i == mATRPeriods - 1)
                    {
                        // Bar 0 has no previous close, so its range is just high minus low.
                        double totaltr = BarData[0].High - BarData[0].Low;
                        for (int j = 1; j < mATRPeriods; j++)
                        {
                            IBarDataPoint curBar = BarData[j];
                            IBarDataPoint priorBar = BarData[j - 1];
                            double ranj1 = curBar.High - curBar.Low;
                            double ranj2 = Math.Abs(curBar.High - priorBar.Close);
                            double ranj3 = Math.Abs(curBar.Low - priorBar.Close);
                            double maxRange1R = Math.Max(ranj1, ranj2);
                            maxRange1R = Math.Max(maxRange1R, ranj3);

                            totaltr = totaltr + maxRange1R;
                        }
                        double atr = totaltr / mATRPeriods;

                        // Unlike the EMA, the seed value is stored as a point at bar ATRPeriods -
                        // 1.
                        mATRData.AddDataPoint(new ATRValue(BarData[i].Time, atr, i));
                        prevATR = atr;
                    }

                    else if (i >= mATRPeriods)
                    {
                        IBarDataPoint curBar = BarData[i];

                        IBarDataPoint priorBar = BarData[i - 1];
                        double ranj1 = curBar.High - curBar.Low;
                        double ranj2 = Math.Abs(curBar.High - priorBar.Close);
                        double ranj3 = Math.Abs(curBar.Low - priorBar.Close);

                        double maxRange1R = Math.Max(ranj1, ranj2);
                        maxRange1R = Math.Max(maxRange1R, ranj3);

                        // Example with 3 periods: a previous ATR of 2 and a true range of 5 give
                        // (2 × 2 + 5) / 3 = 3.
                        double atr = ((prevATR * (mATRPeriods - 1)) + maxRange1R) / mATRPeriods;
                        mATRData.AddDataPoint(new ATRValue(BarData[i].Time, atr, i));
                        prevATR = atr;
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("KeltnerChannelStudy.ComputeATRStudy(), Computation failed. {0}", ex);
            }
            finally
            {
                mATRData.EndUpdate();
            }
        }

        /// <summary>
        /// Picks the price the EMA follows; Average is (high + low) / 2, and any price type not
        /// listed keeps the close.
        /// </summary>
        double GetBarPrice(IBarDataPoint bar)
        {
            double price = bar.Close;
            switch (mEMAPriceType)
            {
                case MAPriceType.Opening: price = bar.Open; break;
                case MAPriceType.High: price = bar.High; break;
                case MAPriceType.Low: price = bar.Low; break;
                case MAPriceType.Closing: price = bar.Close; break;
                case MAPriceType.Average: price = (bar.High + bar.Low) / 2.0; break;
                case MAPriceType.Typical: price = (bar.High + bar.Low + bar.Close) / 3.0; break;
                case MAPriceType.Weighted: price = (bar.High + bar.Low + bar.Close + bar.Close) / 4.0; break;
            }
            return price;
        }
        #endregion
        #region IDataProvider
        /// <summary>
        /// Every instance reports the same shared definition built in the static constructor.
        /// </summary>
        public DataDefinition DataDefinition
        {
            get { return DataDef; }
        }

        /// <summary>
        /// Exposes the joined result series, the same object as DataSeries, as this provider's data
        /// source.
        /// </summary>
        public IDataSource Data
        {
            get { return mData; }
        }
        #endregion
    }
}
