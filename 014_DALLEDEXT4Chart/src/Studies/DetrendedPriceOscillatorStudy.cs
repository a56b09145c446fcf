/*
 * Computes and draws a detrended price oscillator: for each point of a simple moving average over
 * the chosen price, it subtracts that average from the close of a bar lying half a period plus one
 * bars earlier. OnRecomputeStudy rebuilds the average and the whole series. OnUpdateStudy advances
 * the existing average and extends the series from its last stored point. Both end in
 * ComputeStudy, which fills mData; mData is published through IDataProvider with its update events
 * re-raised by the study, and DrawChartPlot paints it as a line over a dashed zero line.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Chart;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.Studies.Computations;

namespace DALLEDEX.T4Chart.Studies
{
    [Study("DPO", "Detrended Price Oscillator (DPO)", StudyType.Indicator, StudyCategory.Oscillator,
        Description = "Indicator that attempts to eliminate the trend in prices in order to more easily identify cycles and overbought/oversold levels.",
        Enabled = true)]
    [Configurable("Detrended Price Oscillator", "Indicator that attempts to eliminate the trend in prices in order to more easily identify cycles and overbought/oversold levels.",
        UserDefaults = true)]
    class DetrendedPriceOscillatorStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        [PropertyConfig("Bar Interval", "Bar size for this study.", 
            Restorable = false)]
        [RequiresRole(UserRole.Standard)]
        [DefaultOverridable(false)]
        public BarInterval BarSize
        {
            get { return BarInterval; }
            set { BarInterval = value; }
        }

        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("DPO")]
        [DefaultOverridable(false)]
        public string Label
        {
            get { return base.CustomLabel; }
            set
            {
                // Only an empty string falls back to the default label; a null value is stored as
                // given.
                if (value == string.Empty)
                    value = "DPO";

                base.CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("Price Type", "The price to use in computing the simple moving average [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].")]
        [DefaultValue(MAPriceType.Closing)]
        public MAPriceType PriceType
        {
            get { return mPriceType; }
            set
            {
                // Dropping mSMA before the recompute discards the average built for the old price
                // type, and OnRecomputeStudy then creates a new one.
                if (mPriceType != value)
                {
                    mPriceType = value;
                    mSMA = null;
                    RecomputeStudy();
                }
            }
        }

        [PropertyConfig("Periods", "The number of periods to use in computing the moving average.", 
            MinValue = 3, MaxValue = 10000)]
        [DefaultValue(20)]
        public int Periods
        {
            get { return mPeriods; }
            set
            {
                // A changed period count triggers a full recompute, which rebuilds the average
                // with the new length; the change notification below is raised even when the value
                // did not change.
                if (mPeriods != value)
                {
                    mPeriods = value;
                    RecomputeStudy();
                }

                OnConfigChanged();
            }
        }

        [PropertyConfig("Line Color", "The color to the lines of this study.")]
        [DefaultValue(typeof(Color), "Blue")]
        public Color LineColor
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }

        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7)]
        [DefaultValue(1)]
        public int LineThickness
        {
            get { return mLineThickness; }
            set { mLineThickness = value; }
        }

        [PropertyConfig("Scale Color", "The color to draw the center line.")]
        [DefaultValue(typeof(Color), "Black")]
        public Color ScaleColor
        {
            get { return mScaleColor; }
            set { mScaleColor = value; }
        }

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display DPO Value", "Display the DPO value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayDPOSummary { get; set; } = true;

        #region Constructors

        public DetrendedPriceOscillatorStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, "DPO")
        {
            // Field initialisers run before this body, so mData already exists here; its update
            // events are re-raised as this study's DataSourceUpdated, with the study as sender.
            mData.DataSourceUpdated += delegate(object sender, DataSeriesUpdatedEventArgs e) { this.OnDataSourceUpdated(e); };
        }

        /// <summary>
        /// Exceptions thrown by subscribers are logged and swallowed, so they do not propagate back
        /// into the data series that raised the update.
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
                    Tracing.ErrorTrace("DetrendedPriceOscillatorStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", x);
                }
            }
        }

        #endregion

        #region Public IStudy Properties

        public override string Id { get { return this.UniqueId.ToString(); } }
        /// <summary>
        /// With the default label and period count this reads "DPO(20)".
        /// </summary>
        public override string StudyName { get { return string.Format("{0}({1})", this.Label, mPeriods); } }

        /// <summary>
        /// Returns an empty summary when summaries are off, only the study name when there is no
        /// data or the value display is off, and otherwise the name followed by the formatted DPO
        /// value.
        /// </summary>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty;

            if (mData.Count == 0 || !DisplayDPOSummary)
                return new Summary(SummaryIcon.Line, this.StudyName, this.LineColor);
            
            DPOValue item = null;

            // DateTime.MaxValue means no specific time and selects the latest point; any other
            // time picks the point nearest to it.
            if (time != DateTime.MaxValue)
                item = mData.GetNearestItem(time) as DPOValue;
            else
                item = mData.GetLastItem() as DPOValue;

            string val = this.GetFormattedPrice(item.DPO);

            return new Summary(SummaryIcon.Line, string.Format("{0}  {1}", this.StudyName, val), this.LineColor);
        }

        public override StudyPosition DefaultPosition { get { return StudyPosition.Separate; } }

        #endregion

        #region Internal IStudy Methods

        public override IValueScale CreateValueScale()
        {
            ValueScaleOptions opts = new ValueScaleOptions();
            opts.BehaviorOptions |= ScaleBehavior.ScaleTight;

            ValueScale scale = new ValueScale(Panel, opts);

            return scale;
        }

        /// <summary>
        /// The range covers the whole series whatever time range is asked for, so the scale does
        /// not change as the view scrolls.
        /// </summary>
        public override DALLEDEX.T4Grid.Types.Range<double> GetScaleValueRange(TimeRange range)
        {
            return mData.SeriesValueRange;
        }

        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        /// <summary>
        /// Asks for two more bars of history than the period count, e.g. 22 for the default 20.
        /// </summary>
        public override int PreceedingIntervals { get { return Periods + 2; } }

        protected override void OnUpdateStudy()
        {
            // The average is rebuilt only if it was dropped by a price type change or a reset;
            // otherwise Update extends it with new bars.
            if (mSMA == null)
            {
                BarDataProvider provider = this.BarDataProvider;
                mSMA = new BarMovingAverage(provider, MAType.SMA, mPriceType, mPeriods);
                mSMA.ReCompute();
            }
            else
            {
                mSMA.Update();
            }

            // An empty series is computed from the first average point; otherwise computing
            // resumes at the average index stored in the last DPO point, that index included.
            if (mData.Count == 0)
                ComputeStudy(null);
            else
            {
                DPOValue start = mData.GetLastItem() as DPOValue;
                ComputeStudy(start);
            }
        }

        /// <summary>
        /// Clearing the series first lets ComputeStudy(null) refill it from the first average point
        /// with the current price type and period count.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            mData.Clear();

            BarDataProvider provider = this.BarDataProvider;
            mSMA = new BarMovingAverage(provider, MAType.SMA, mPriceType, mPeriods);
            mSMA.ReCompute();
            ComputeStudy(null);
        }

        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        /// <summary>
        /// Releasing the average makes the next update rebuild it from scratch.
        /// </summary>
        protected override void OnResetStudy()
        {
            mData.Clear();
            if (mSMA != null)
            {
                mSMA.Reset();
                mSMA = null;
            }
        }

        #endregion

        #region IConfigurable2 Members

        public string ObjectName { get { return StudyName; } }
        public string ObjectId { get { return Id; } }
        public string Category { get { return Panel.Category; } }
        public IConfigCategory ConfigCategory { get { return Panel.ConfigCategory; } }

        public bool FilterProperty(string propertyname) { return IsPropertyFiltered(propertyname); }
        /// <summary>
        /// The DPO value option can be edited only while summaries as a whole are shown.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            if (propertyname == "DisplayDPOSummary")
                return DisplaySummary;

            return IsPropertyEnabled(propertyname);
        }

        #endregion

        #region Private Methods

        private Color mLineColor = Color.Blue;
        private int mLineThickness = 1;
        private Color mScaleColor = Color.Black;

        private MAPriceType mPriceType = MAPriceType.Closing;
        private int mPeriods = 20;

        private BarMovingAverage mSMA = null;

        /// <summary>
        /// Shared by every instance and built once by the static constructor.
        /// </summary>
        static readonly DataDefinition DataDef;

        static DetrendedPriceOscillatorStudy()
        {
            DataDef = new DataDefinition("DPO",
                typeof(DPOValue));

            // Declares the single field "DPO", read from DPOValue.DPO; DrawChartPlot looks the
            // field up by this name, so the two must match.
            DataDef.AddDataField(
                new DataField<DPOValue, double>("DPO", v => v.DPO, true, "{0:N2}", false, true));
        }

        /// <summary>
        /// Immutable point of the series; DataIndex is the position in the moving-average data, not
        /// in the bar data, and is where incremental updates resume.
        /// </summary>
        public class DPOValue : IDataPointValue, IDataSourceValue
        {
            private readonly DateTime mTime;

            public readonly double DPO;
            public readonly int DataIndex;

            public DPOValue(DateTime time, double dpo, int idx)
            {
                mTime = time;

                this.DPO = dpo;
                this.DataIndex = idx;
            }

            #region IDataPointValue Members

            public double Value { get { return this.DPO; } }
            public DateTime Time { get { return mTime; } }

            #endregion

            #region IDataSourceValue Members

            /// <summary>
            /// The data-source view returns the point object itself, while IDataPointValue.Value
            /// returns only the number.
            /// </summary>
            object IDataSourceValue.Value { get { return this; } }

            #endregion
        }

        // Set the data definition and
        // data series
        DataSeries mData = new DataSeries();
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        // Data Provider for accessing
        // this studies data.
        public DataDefinition DataDefinition { get { return DataDef; } }
        public IDataSource Data { get { return mData; } }

        private void DrawChartPlot(PaintArgs p)
        {
            // Clear the cache if this is a bufferred paint
            if (p.IsBuffered)
                ClearHitCache();

            // Nothing is drawn until the average has produced at least one point.
            if (p.PlotRange.IsEmpty || mSMA == null || mSMA.Data.Count == 0)
                return;

            // The graphics state is restored in finally, so this method leaves the shared Graphics
            // as it found it even after an exception.
            GraphicsState gstate = p.Graphics.Save();

            try
            {
                // The collection disposes both pens when the block ends.
                using (DisposableCollection disposer = new DisposableCollection())
                {
                    // Obtain the line color and width, and instantiate the pen
                    // to use when drawing this plot.
                    Pen plotPen = new Pen(mLineColor, mLineThickness);
                    plotPen.EndCap = LineCap.Round;
                    disposer.Add(plotPen);

                    Pen scalePen = new Pen(mScaleColor);
                    scalePen.DashStyle = DashStyle.Dash;
                    disposer.Add(scalePen);

                    // Pixel position of value zero on the study's scale, rounded to a whole pixel
                    // for the dashed centre line.
                    int zeroLinePosition = (int)Math.Round(p.ValueScale.ValuePosition(0), 0);

                    p.Graphics.DrawLine(scalePen,
                        p.PlotRect.Left, zeroLinePosition, p.PlotRect.Right, zeroLinePosition);

                    // The DPO line is drawn after the zero line so it lies on top of it.
                    this.DrawLinePlot(p, plotPen, mData, DataDefinition["DPO"]);
                }
            }
            catch (Exception x)
            {
                // Rendering errors are logged and not rethrown, so the exception does not leave
                // Paint.
                Tracing.ErrorTrace("DetrendedPriceOscillatorStudy.DrawChartPlot(), Exception during rendering: {0}", x.ToString());
            }
            finally
            {
                p.Graphics.Restore(gstate);
            }
        }

        /// <summary>
        /// Appends a DPO point for each average entry from startpt's index (or 0 when null) to the
        /// end of the average data.
        /// </summary>
        private void ComputeStudy(DPOValue startpt)
        {
            if (mSMA == null || mSMA.Data.Count == 0)
                return;

            // Enforces the same lower bound as the MinValue of 3 on the Periods property.
            if (mPeriods < 3)
            {
                Tracing.ErrorTrace("DetrendOscillatorStudy.ComputeStudy(), Invalid Periods value. Minimum of 3 periods required to compute DPO.");
                return;
            }
            
            int start = 0;
            // Backward shift to the detrending bar: with 20 periods del = 20 / 2 + 1 = 11, and
            // with 21 periods integer division also gives 11.
            int del = mPeriods / 2 + 1;

            if (startpt != null)
                start = startpt.DataIndex;

            // BeginUpdate and EndUpdate bracket the whole batch, with EndUpdate in finally so the
            // series always leaves update mode.
            mData.BeginUpdate();

            try
            {
                for (int i = start; i < mSMA.Data.Count; ++i)
                {
                    BarMovingAverage.MAValue ma = (mSMA.Data[i] as BarMovingAverage.MAValue);
                    // The bar del positions before the average's own bar supplies both the close
                    // and the time, so each point is plotted at that earlier bar.
                    IBarDataPoint bar = this.BarData[ma.DataIndex - del];

                    // Example: an earlier close of 102.5 minus an average of 100.0 gives 2.5.
                    double val = bar.Close - ma.Value;
                    mData.AddDataPoint(new DPOValue(bar.Time, val, i));
                }
            }
            catch (Exception x)
            {
                // A failure ends the loop; points added before it stay in the series.
                Tracing.ErrorTrace("DetrendedPriceOscillatorStudy.ComputeStudy(), Computation failed. {0}", x);
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        #endregion
    }
}
