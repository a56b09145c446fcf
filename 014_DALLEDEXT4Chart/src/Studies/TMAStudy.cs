/*
 * Computes a moving average of bar prices (triangular by default) and draws it as a line over the
 * price bars. Changing the average type, price type or period count discards the cached
 * BarMovingAverage and recomputes. OnUpdateStudy builds the average on first use and afterwards
 * updates it incrementally. The series mData is handed to every BarMovingAverage built here and is
 * also exposed through IDataProvider, with its update event re-raised as DataSourceUpdated.
 * Painting reads mMA.Data through its "MA" definition, shifted by Offset, using either one pen or
 * a rising/falling pair.
 */
using System;
using System.ComponentModel;
using System.Drawing;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies.Computations;

namespace DALLEDEX.T4Chart.Studies
{
    [StudyAttribute("TMA", "Triangular Moving Average (TMA)", StudyType.Overlay, StudyCategory.Overlay, Description = "Plot of a moving average price of a future over a specified numbers of periods.", Enabled = true)]
    [ConfigurableAttribute("Triangular Moving Average", "Displays a triangular moving average overlayed over the price bars.", UserDefaults = true)]
    [ChartTypeSupported(ChartType.Renko, true)]
    [ChartTypeSupported(ChartType.PointAndFigure, true)]
    class TMAStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        public TMAStudy(ChartPanel chart,
                        BarInterval interval,
                        IMarket market,
                        string restoreID)
            : base(chart, interval, market, restoreID, "TMA")
        {
            // Subscribed once for the study's lifetime; mData is a field initializer, so it
            // already exists when the constructor body runs.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            // With no subscribers the event is skipped. A subscriber's exception is traced and
            // swallowed so it does not propagate back into the series update, though any handlers
            // after the failing one are not called.
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("TMAStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }
        #region Configurable Properties

        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize
        {
            get { return BarInterval; }
            set { BarInterval = value; }
        }

        /// <summary>
        /// The label used to identify these TMA line/plots on
        /// the scale/summaries (only use this when the plot label and
        /// display name are not user configurable!!!)
        /// </summary>
        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("TMA")]
        [DefaultOverridable(false)]
        public string Label
        {
            get { return CustomLabel; }
            // An empty label falls back to "TMA", so StudyName still reads like "TMA(10)" rather
            // than "(10)".
            set { if (value == string.Empty) value = "TMA"; CustomLabel = value; OnConfigChanged(); }
        }

        private MAType mMAType = MAType.TMA;
        [PropertyConfig("Moving Avg Type", "The type of moving average to compute.")]
        [UserLevel(ConfigUserLevel.NonUser)]
        [DefaultValue(MAType.TMA)]
        public MAType MAComputationType
        {
            get { return mMAType; }
            set { 
                // Only a real change drops mMA and recomputes; assigning the current value does
                // nothing. Nulling mMA also makes the next OnUpdateStudy rebuild with the new
                // settings instead of updating the old average.
                var diff = mMAType != value;
                mMAType = value; if (diff) { mMA=null; RecomputeStudy(); } 
            }
        }

        private MAPriceType mPriceType = MAPriceType.Closing;
        [PropertyConfig("Price Type", "The price to use in computing the moving average [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].")]
        [DefaultValue(MAPriceType.Closing)]
        public MAPriceType PriceType
        {
            get { return mPriceType; }
            set { 
                var diff = mPriceType != value;
                mPriceType = value; if (diff) { mMA=null; RecomputeStudy(); } 
            }
        }

        private int mPeriods = 10;
        [PropertyConfig("Periods", "The number of periods to use in computing the moving average.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(10)]
        public int Periods
        {
            get { return mPeriods; }
            set { 
                var diff = mPeriods != value;
                // The same diff rule as the type setters applies here. OnConfigChanged is raised
                // on every set, changed or not, because StudyName embeds the period count.
                mPeriods = value; if (diff) { mMA = null; RecomputeStudy(); }
                OnConfigChanged();
            }
        }

        private int mOffset = 0;
        [PropertyConfig("Offset", "The number bars to offset the study by (positve value shifts the moving average to the right, negative value shifts it to the left).", MinValue = -10000, MaxValue = 10000)]
        [DefaultValue(0)]
        public int Offset
        {
            get { return mOffset; }
            // Offset only affects drawing, where it is passed to DrawLinePlot, so changing it
            // needs no recompute.
            set { mOffset = value; }
        }

        private Color mLineColor = Color.Purple;
        [PropertyConfig("Line Color", "The color to the lines of this study.")]
        [DefaultValue(typeof(Color), "Purple")]
        public Color LineColor
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }

        [PropertyConfig("Color Mode", "How to apply color to the line plot.")]
        [DefaultValue(LineColorMode.SingleColor)]
        public LineColorMode LineColorMode { get; set; } = LineColorMode.SingleColor;

        [PropertyConfig("Rising Color", "Line color when the line is rising.")]
        [DefaultValue(typeof(Color), "Purple")]
        public Color RisingLineColor { get; set; } = Color.Purple;

        [PropertyConfig("Falling Color", "Line color when the line is falling.")]
        [DefaultValue(typeof(Color), "Orange")]
        public Color FallingLineColor { get; set; } = Color.Orange;


        private int mLineThickness = 1;
        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7)]
        [DefaultValue(1)]
        public int LineThickness
        {
            get { return mLineThickness; }
            set { mLineThickness = value; }
        }


        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display MA Value", "Display the moving average value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayMASummary { get; set; } = true;

        #endregion

        #region Study Overrides

        public override string Id { get { return UniqueId.ToString(); } }

        /// <summary>
        /// For example, Label "TMA" with Periods 10 gives "TMA(10)", which is also used for
        /// ObjectName and the config category.
        /// </summary>
        public override string StudyName { get { return string.Format("{0}({1})", Label, mPeriods); } }

        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
            {
                return Summary.Empty;
            }

            // With no data yet, the summary shows just the name and colour, and no average value
            // is looked up.
            if (mData.Count == 0)
            {
                return new Summary(SummaryIcon.Line, StudyName, LineColor);
            }

            BarMovingAverage.MAValue item;

            // DateTime.MaxValue stands for "no specific time", so the latest value is shown;
            // otherwise the value nearest the given time is used.
            if (time != DateTime.MaxValue)
            {
                item = mMA.Data.GetNearestItem(time) as BarMovingAverage.MAValue;
            }
            else
            {
                item = mMA.Data.GetLastItem() as BarMovingAverage.MAValue;
            }

            if (DisplayMASummary)
            {
                string ma_val = GetFormattedPrice(item.MA);
                return new Summary(SummaryIcon.Line, string.Format("{0}  {1}", StudyName, ma_val), LineColor);
            }
            else
                return new Summary(SummaryIcon.Line, string.Format("{0}", StudyName), LineColor);
        }

        public override StudyPosition DefaultPosition { get { return StudyPosition.Overlay; } }

        public override IValueScale CreateValueScale()
        {
            // The study draws on the price panel's scale (DefaultPosition is Overlay), so it never
            // supplies a scale of its own.
            throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
        }

        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            // Returning an empty range means this study adds nothing to the value range used for
            // scaling.
            return Range<double>.Empty;
        }

        /// <summary>
        /// The time range for this study.
        /// Returns the time range of the study's data series.
        /// </summary>
        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        /// <summary>
        /// The number of bars required before the study can be computed.
        /// </summary>
        public override int PreceedingIntervals
        {
            // For example, Periods 10 asks for 10 bars before the first bar that can carry a
            // value.
            get { return Periods; }
        }

        protected override void OnUpdateStudy()
        {
            // mMA is null on first use or after a setting change, so a fresh average is built and
            // fully computed. Otherwise only the newest bars are folded into the existing one.
            if (mMA == null)
            {
                mMA = new BarMovingAverage(BarDataProvider, mMAType, mPriceType, mPeriods, mData);
                mMA.ReCompute();
            }
            else
            {
                mMA.Update();
            }

        }

        protected override void OnRecomputeStudy()
        {
            // Always builds a new average from the current type, price type and period count,
            // replacing any existing one.
            mMA = new BarMovingAverage(BarDataProvider, mMAType, mPriceType, mPeriods, mData);
            mMA.ReCompute();
        }

        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        protected override void OnResetStudy()
        {
            // Only the series is cleared; mMA is kept and reused by the next update.
            mData.Clear();
        }

        #endregion

        #region IConfigurable/IConfigurable2 Members

        public string ObjectName { get { return StudyName; } }
        public string ObjectId { get { return Id; } }
        public string Category { get { return Panel.Category; } }

        public IConfigCategory ConfigCategory
        {
            get { return new SimpleConfigCategory(UniqueId, StudyName); }
        }

        public bool FilterProperty(string propertyname)
        {
            // Returning true hides a property. The single LineColor is hidden unless the mode is
            // SingleColor, and the rising/falling colours are hidden unless it is TwoColor, so
            // only the colours the current mode uses remain visible.
            if (propertyname == "LineColor")
            {
                return (LineColorMode != LineColorMode.SingleColor);
            }
            else if (propertyname == "RisingLineColor" || propertyname == "FallingLineColor")
            {
                return !(LineColorMode == LineColorMode.TwoColor);
            }

            // Every other property falls back to the base study's filtering.
            return IsPropertyFiltered(propertyname);
        }

        public bool IsEnabled(string propertyname)
        {
            // The MA value toggle is only editable while the summary itself is displayed.
            if (propertyname == "DisplayMASummary")
            {
                return DisplaySummary;
            }

            return IsPropertyEnabled(propertyname);
        }

        #endregion

        #region Painting

        void DrawChartPlot(PaintArgs p)
        {
            // A buffered paint starts by clearing the hit cache, so hit testing matches the newly
            // drawn line.
            if (p.IsBuffered)
            {
                ClearHitCache();
            }

            // Nothing is drawn for an empty plot area or before the average exists or has values.
            if (p.PlotRange.IsEmpty || mMA == null || mMA.Data.Count == 0)
                return;

            // The graphics state is saved and then restored in finally, so any state changes made
            // while drawing the line do not leak into later drawing, even when rendering throws.
            var gs = p.Graphics.Save();
            try
            {
                using (var disposables = new DisposableCollection())
                {
                    if (LineColorMode == LineColorMode.SingleColor)
                    {
                        var pen = new Pen(LineColor, LineThickness) { EndCap = System.Drawing.Drawing2D.LineCap.Round };
                        // Pens are added to p.GC rather than disposed here, so they stay alive for
                        // the DrawLinePlot call.
                        p.GC.Add(pen);
                        this.DrawLinePlot(p, pen, mMA.Data, mMA.DataDefinition["MA"], mOffset);
                    }
                    else
                    {
                        // Every mode other than SingleColor takes this branch and uses the
                        // overload that picks the pen by whether the line is rising or falling.
                        var pen_rising = new Pen(RisingLineColor, LineThickness) { EndCap = System.Drawing.Drawing2D.LineCap.Round };
                        p.GC.Add(pen_rising);
                        var pen_falling = new Pen(FallingLineColor, LineThickness) { EndCap = System.Drawing.Drawing2D.LineCap.Round  };
                        p.GC.Add(pen_falling);
                        this.DrawLinePlot(p, pen_rising, pen_falling, mMA.Data, mMA.DataDefinition["MA"], mOffset);
                    }
                }
            }
            catch (Exception ex)
            {
                // Rendering errors are traced instead of thrown, so a failure in this study does
                // not stop the rest of the chart from painting.
                Tracing.ErrorTrace("TMAStudy.DrawChartPlot(), Exception during rendering: {0}", ex.ToString());
            }
            finally
            {
                p.Graphics.Restore(gs);
            }
        }

        #endregion

        /// <summary>
        /// Holds the cached average. It stays null until the first update or recompute, and it is
        /// reset to null whenever a computation setting changes.
        /// </summary>
        private BarMovingAverage mMA = null;

        private DataSeries mData = new DataSeries();
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        /// <summary>
        /// Read through the type name, so every TMA study exposes the same data definition.
        /// </summary>
        public DataDefinition DataDefinition { get { return BarMovingAverage.DataDef; } }

        public IDataSource Data { get { return mData; } }
    }
}
