using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Williams %R study implementation.
    /// This class implements the Williams %R study display and maintains all of the computations associated with the
    /// Williams %R.
    /// </summary>
    [Study("%R", "Williams %R", StudyType.Indicator, StudyCategory.Oscillator,
        Description = "A momentum indicator that is useful for measuring " +
                      "overbought and oversold levels.",
        Enabled = true)]
    [Configurable("%R", "Williams %R momentum indicator.",
        UserDefaults = true)]
    [SupportsPiggyback("PiggybackMA")]
    class WilliamsPctRStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        private static readonly DataDefinition DataDef;

        private Color mLineColor = Color.Red;
        private int mLineThickness = 1;
        private Color mFillColor = Color.Pink;
        private Color mScaleColor = Color.Black;

        private int mPeriods = 14;

        private readonly DataSeries mData = new DataSeries();

        /// <summary>
        /// Whether to show the "summaries" for this chart or not.
        /// </summary>
        [PropertyConfig("Display Summary",
            "Whether to display the summary information for this study or not.",
            CustomGroup = @"Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        /// <summary>
        /// Display the %R value summary?
        /// </summary>
        [PropertyConfig("Display %R Value",
            "Display the %R value.",
            CustomGroup = @"Summaries")]
        [DefaultValue(true)]
        public bool DisplayPctRSummary { get; set; } = true;

        public WilliamsPctRStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreId)
            : base(chart, interval, market, restoreId, "%R")
        {
            // Forward the series' update notifications through this study's own DataSourceUpdated
            // event to IDataProvider consumers.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public WilliamsPctRStudy(BarDataSeries series)
            : base(series)
        {
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Called when the data source is updated.
        /// </summary>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                // A failing subscriber is traced and swallowed, so it cannot break the study's
                // update cycle.
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("WilliamsPctRStudy.OnDataSourceUpdated(), " +
                                       "Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary>
        /// Configurable bar interval for this study.
        /// </summary>
        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval",
            @"Bar size for this study.",
            0,
            Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize
        {
            get { return BarInterval; }
            set { BarInterval = value; }
        }

        /// <summary>
        /// Configurable custom study label.
        /// </summary>
        [PropertyConfig("Custom Label",
            @"Custom label for this study.",
            0)]
        [DefaultValue("%R")]
        [DefaultOverridable(false)]
        public string Label
        {
            get { return CustomLabel; }
            set
            {
                // An empty label falls back to "%R", so StudyName never starts with an empty
                // label. Null is not replaced.
                if (value == string.Empty)
                    value = "%R";
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        /// <summary>
        /// Configurable number of periods to compute %R over.
        /// </summary>
        [PropertyConfig("Periods",
            @"The number of periods to compute the %R over.",
            0,
            MinValue = 1,
            MaxValue = 500)]
        [DefaultValue(14)]
        public int Periods
        {
            get { return mPeriods; }
            set
            {
                // Recompute only on an actual change. OnConfigChanged is still raised every time
                // the setter runs.
                var recompute = mPeriods != value;
                mPeriods = value;
                if (recompute)
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        /// <summary>
        /// Configurable %R graph line color.
        /// </summary>
        [PropertyConfig("Line Color",
            @"The color to draw the StochRSI line.",
            0)]
        [DefaultValue(typeof (Color), "Red")]
        public Color LineColor
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }

        /// <summary>
        /// Configurable %R line thickness.
        /// </summary>
        [PropertyConfig("Line Thickness",
            @"The thickness of the line.",
            0,
            MinValue = 0,
            MaxValue = 7)]
        [DefaultValue(1)]
        public int LineThickness
        {
            get { return mLineThickness; }
            set { mLineThickness = value; }
        }

        /// <summary>
        /// Configurable %R overbought/oversold region fill color.
        /// </summary>
        [PropertyConfig("Fill Color",
            @"The color to fill overbought/oversold regions.",
            0)]
        [DefaultValue(typeof (Color), "Pink")]
        public Color FillColor
        {
            get { return mFillColor; }
            set { mFillColor = value; }
        }

        /// <summary>
        /// Configurable %R overbought/oversold color.
        /// </summary>
        [PropertyConfig("Scale Color",
            @"The color to draw the overbought/oversold lines.",
            0)]
        [DefaultValue(typeof (Color), "Black")]
        public Color ScaleColor
        {
            get { return mScaleColor; }
            set { mScaleColor = value; }
        }

        #region Study Overrides

        /// <summary>
        /// Returns the unique id associated with the study instance.
        /// </summary>
        public override string Id => UniqueId.ToString();

        /// <summary>
        /// Gets the study name.
        /// </summary>
        public override string StudyName => $"{Label}({mPeriods})";

        /// <summary>
        /// Returns the summary for the specified point in time.
        /// </summary>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary) return Summary.Empty;
            // With no data, or with the value summary turned off, only the study name is shown.
            if(mData.Count == 0 || !DisplayPctRSummary)
                return new Summary(SummaryIcon.Area, StudyName, LineColor);

            RValue p = null;
            // DateTime.MaxValue means the latest value is wanted rather than a lookup by time.
            if (time != DateTime.MaxValue)
                p = mData.GetNearestItem(time) as RValue;
            else
                p = mData[mData.Count - 1] as RValue;

            // If GetNearestItem returns nothing, or an item that is not an RValue, p is null here.
            return new Summary(SummaryIcon.Area, $"{StudyName}  {p.R:N2}", LineColor);
        }

        /// <summary>
        /// Default position for this study to be displayed in, unless it is otherwise specified
        /// by the study manager.
        /// </summary>
        public override StudyPosition DefaultPosition => StudyPosition.Separate;

        /// <summary>
        /// Creates an appropriate value scale object for this study.
        /// </summary>
        public override IValueScale CreateValueScale()
        {
            var options = new ValueScaleOptions();
            options.BehaviorOptions |= ScaleBehavior.ScaleTight;

            var scale = new ValueScale(Panel, options);
            return scale;
        }

        /// <summary>
        /// Returns the currently visible scale value range.
        /// </summary>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            // The scale is fixed to the full %R range of -100 to 0 regardless of the visible time
            // range.
            return new Range<double>(-100, 0);
        }

        /// <summary>
        /// Returns the time range for this study.
        /// </summary>
        public override TimeRange GetTimeRange() => mData.SeriesTimeRange;

        /// <summary>
        /// Number of intervals to retain prior to the displayed range, for this study.
        /// </summary>
        public override int PreceedingIntervals
        {
            // Keep mPeriods earlier bars so the first visible bar can have a complete look-back
            // window.
            get { return mPeriods; }
        }

        /// <summary>
        /// Called when a new bar is added to the bar data series.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            // If no values exist yet, run a full compute. Otherwise resume from the last stored
            // value so that only new or changed bars are processed.
            if (mData.Count == 0)
                ComputeStudy(null);
            else
            {
                var startpt = mData.GetLastItem() as RValue;
                ComputeStudy(startpt);
            }
        }

        /// <summary>
        /// Calls for this study to be completely recomputed.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            // Clear first, because ComputeStudy(null) appends from index 0 and would otherwise
            // duplicate existing points.
            mData.Clear();
            ComputeStudy(null);
        }

        /// <summary>
        /// Called to render the study.
        /// </summary>
        public override void Paint(PaintArgs p)
        {
            // Draw the study
            DrawChartPlot(p);
        }

        protected override void OnResetStudy()
        {
            mData.Clear();
        }

        #endregion

        #region IDataProvider Members

        /// <summary>
        /// Called when the data source for this study was updated.
        /// </summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        public DataDefinition DataDefinition => DataDef;

        /// <summary>
        /// Returns the data source value associated with this object.
        /// </summary>
        public IDataSource Data => mData;

        #endregion

        /// <summary>
        /// Util class used to hold values for %R.
        /// </summary>
        public class RValue : IDataPointValue, IDataPoint, IDataSourceValue
        {
            private readonly DateTime mTime;

            public readonly double R;
            /// <summary>
            /// The bar index this value was computed from, used as the restart point for
            /// incremental computation.
            /// </summary>
            public readonly int DataIndex;

            public RValue(DateTime time, double r, int idx)
            {
                mTime = time;
                R = r;
                DataIndex = idx;
            }

            #region IDataSourceValue Members

            /// <summary>
            /// Return the Value for this object.
            /// </summary>
            public double Value
            {
                get { return R; }
            }

            /// <summary>
            /// Returns the time for this object.
            /// </summary>
            public DateTime Time
            {
                get { return mTime; }
            }

            /// <summary>
            /// Returns this object as the data source value.
            /// </summary>
            object IDataSourceValue.Value
            {
                // Exposes the whole RValue rather than just the double, so consumers can reach R,
                // Time and DataIndex.
                get { return this; }
            }

            #endregion
        }

        static WilliamsPctRStudy()
        {
            // Create the data definition for this study
            DataDef = new DataDefinition("%R", typeof (RValue));
            // Registers a single "%R" field read from RValue.R and formatted to two decimals.
            // DrawChartPlot looks up this field by name.
            DataDef.AddDataField(new DataField<RValue, double>(
                "%R",
                v => v.R,
                true,
                "{0:N2}",
                false,
                true));
        }

        #region IConfigurable Members

        /// <summary>
        /// This object's name.
        /// </summary>
        public string ObjectName
        {
            get { return StudyName; }
        }

        /// <summary>
        /// This object's id.
        /// </summary>
        public string ObjectId
        {
            get { return Id; }
        }

        /// <summary>
        /// Object's category.
        /// </summary>
        public string Category
        {
            get { return Panel.Category; }
        }

        /// <summary>
        /// Relates to configurable objects, this is the implementing object's
        /// IConfigCategory property.
        /// </summary>
        public IConfigCategory ConfigCategory
        {
            get { return Panel.ConfigCategory; }
        }

        /// <summary>
        /// Filter members of the grid, based on the member name.
        /// </summary>
        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        /// <summary>
        /// Return whether the specified property is enabled or not.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            // The %R value summary option is only editable while the overall summary display is
            // on.
            if (propertyname == "DisplayPctRSummary")
                return DisplaySummary;
            return IsPropertyEnabled(propertyname);
        }

        #endregion

        #region Studies Methods

        /// <summary>
        /// Returns the associated data series, for study types that maintain a data series.
        /// </summary>
        public DataSeries DataSeries => mData;

        /// <summary>
        /// Draw the %R plot.
        /// </summary>
        /// <param name="p">Graphics drawing info</param>
        private void DrawChartPlot(PaintArgs p)
        {
            // Hit-test regions are rebuilt on buffered paints, so stale entries are cleared before
            // drawing.
            if (p.IsBuffered)
                ClearHitCache();

            // Exit if nothing to paint
            if (p.PlotRange.IsEmpty || mData.Count < 2)
                return;

            // Graphics state is saved so the restore in the finally block undoes any clip or
            // transform changes made while drawing.
            var state = p.Graphics.Save();
            try
            {
                // Every pen and brush is added to the collection so that all of them are disposed
                // when the block ends.
                using (var disposables = new DisposableCollection())
                {
                    var linepen = new Pen(mLineColor, mLineThickness);
                    linepen.EndCap = LineCap.Round;
                    disposables.Add(linepen);

                    var scalepen = new Pen(mScaleColor);
                    scalepen.DashStyle = DashStyle.Dash;
                    disposables.Add(scalepen);

                    var scalepen2 = new Pen(mScaleColor);
                    disposables.Add(scalepen2);

                    var fillbrush = new SolidBrush(mFillColor);
                    disposables.Add(fillbrush);

                    // Guide levels are at -50 for the midline, with -20 and -80 marking the
                    // overbought and oversold bounds.
                    var middle = -50d;
                    var upper = -20d;
                    var lower = -80d;
                    this.DrawWavePlot(p, linepen, scalepen2, scalepen, fillbrush,
                        mData, DataDefinition["%R"], middle, upper, lower);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("StochRSIStudy.DrawChartPlot(), Painting error. {0}",
                                   ex.ToString());
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }

        /// <summary>
        /// Compute the study values, starting from the startpt, if specified
        /// </summary>
        private void ComputeStudy(RValue startpt)
        {
            // Nothing is computed until there are at least mPeriods bars, and a null bar series is
            // treated the same way. With 14 periods and 10 bars, the series stays empty.
            if (BarData == null || BarData.Count < mPeriods)
                return;

            var data = BarData;
            var startidx = 0;

            var high = new Queue();
            var low = new Queue();
            // BeginUpdate and EndUpdate bracket the whole pass. The finally block ensures
            // EndUpdate runs even when the computation throws.
            mData.BeginUpdate();
            try
            {
                if (startpt != null)
                {
                    startidx = startpt.DataIndex;
                    // Preload the window with up to mPeriods - 1 bars before startidx. With 14
                    // periods and startidx 40, this covers bars 27 through 39, and bar 40
                    // completes the window on the first loop pass.
                    for (var i = Math.Max(0, startidx - mPeriods + 1); i < startidx; i++)
                    {
                        var point = data[i];
                        high.Enqueue(point.High);
                        low.Enqueue(point.Low);
                    }
                }

                // Incremental updates restart at the index of the last stored value, so that bar
                // is computed again. Older bars are skipped because the queues were preloaded with
                // the mPeriods - 1 bars before it.
                for (var index = startidx; index < data.Count; index++)
                {
                    var bdp = data[index];
                    high.Enqueue(bdp.High);
                    low.Enqueue(bdp.Low);

                    // Keep both queues at most mPeriods long. high and low are always enqueued and
                    // dequeued together, so their counts stay equal.
                    if (high.Count > mPeriods)
                    {
                        high.Dequeue();
                        low.Dequeue();
                    }

                    // A value is only produced once a full window exists. The first mPeriods - 1
                    // bars of a full compute get no %R point, so output indices start at mPeriods
                    // - 1.
                    if (high.Count == mPeriods)
                    {
                        // Seed the max and min from the oldest entry, then scan the whole window.
                        // The values are boxed doubles because Queue is non-generic.
                        var maxHigh = (double) high.Peek();
                        foreach (var test in high)
                            maxHigh = Math.Max(maxHigh, (double) test);

                        var minLow = (double) low.Peek();
                        foreach (var test in low)
                            minLow = Math.Min(minLow, (double) test);

                        // Now compute the value
                        var pctr = -100*((maxHigh - bdp.Close)/(maxHigh - minLow));
                        mData.AddDataPoint(new RValue(bdp.Time, pctr, index));
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("WilliamsPctRStudy.ComputeStudy(), Computation failed. {0}", ex);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        #endregion
    }
}
