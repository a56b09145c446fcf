/*
 * Computes a force value for each bar as its close-to-close change times its volume, smooths that
 * series with an exponential moving average, and draws the smoothed series as a two-colour area
 * plot in its own panel. ComputeStudy appends raw force points to mData, and an EMA object reads
 * mData and writes into mEMAData. mEMAData is what gets painted, summarised, scaled and exposed to
 * other consumers through IDataProvider. A full recompute clears both series, rebuilds force from
 * the second bar and creates a fresh EMA. An incremental update resumes from the last stored force
 * point and asks the existing EMA to update.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Drawing;
using System.Drawing.Drawing2D;
using DALLEDEX;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;


namespace DALLEDEX.T4Chart.Studies
{
    [Study("FORCE", "Force Index", StudyType.Indicator, StudyCategory.Oscillator,
        Description = "A price-and-volume oscillator that helps determine if a market's trend is strengthening or weakening.",
        Enabled=true)]
    [Configurable("FORCE", "Force Index", UserDefaults = true)]
    internal class ForceIndexStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        /// <summary>
        /// Data definition for the Force value
        /// </summary>
        private static readonly DataDefinition DataDef;

        /// <summary>
        /// Builds the shared definition once for the type: a single field named FORCE, read from
        /// FORCEValue.Force and formatted to one decimal. The recompute paths look this field up by
        /// the same name, DataDef["FORCE"], when they build the EMA.
        /// </summary>
        static ForceIndexStudy()
        {
            DataDef = new DataDefinition("FORCE", typeof(FORCEValue));
            DataDef.AddDataField(
                new DataField<FORCEValue, double>("FORCE",
                                            (v) => v.Force, true,
                                            "{0:N1}", false, true));
        }

        #region Data Members
        /// <summary><see cref="EMAPeriods"/></summary>
        private int mEMAPeriods = 13;
        /// <summary><see cref="RisingColor"/></summary>
        private Color mBuyingColor = Color.Green;
        /// <summary><see cref="FallingColor"/></summary>
        private Color mSellingColor = Color.Red;
        /// <summary> Values of Force Index </summary>
        private DataSeries mData = new DataSeries();
        /// <summary> Values of EMA of Force Index </summary>
        private DataSeries mEMAData = new DataSeries();
        /// <summary> Object used to compute the EMA of the Force Index </summary>
        private EMA mEMA = null;
        #endregion

        #region Public Properties
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display Force Value", "Display the Force value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayFORCESummary { get; set; } = true;

        /// <summary>
        /// Construct time based study object
        /// </summary>
        public ForceIndexStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, "FORCE")
        {
            // Changes to the smoothed force series are passed on to this provider's own listeners.
            mEMAData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public ForceIndexStudy(BarDataSeries series) : base(series)
        {
            // Same relay as the other constructor; without it, changes to the smoothed series
            // would not reach this provider's DataSourceUpdated listeners.
            mEMAData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Re-raises a smoothed-series change with this study as the sender. Any exception from a
        /// handler is caught and traced, so it does not propagate back into the series that raised
        /// the event.
        /// </summary>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("ForceIndexStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        /// <summary><see cref="BarInterval"/></summary>
        [RequiresRole(UserRole.Standard)] // role requred to see or set this object in a property inspector
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false),
        DefaultOverridable(false)]
        public BarInterval BarSize { get { return base.BarInterval; } set { base.BarInterval = value; } }

        /// <summary><see cref="Label"/></summary>
        [PropertyConfig("Custom Label", "Custom label for this study."),
        DefaultValue("FORCE"), DefaultOverridable(false)]
        public string Label
        {
            get { return base.CustomLabel; }
            set
            {
                // Only an empty string falls back to FORCE; null is passed through to CustomLabel
                // unchanged.
                if (value == string.Empty)
                    value = "FORCE";
                base.CustomLabel = value;
                OnConfigChanged();
            }
        }

        /// <summary><see cref="EMAPeriods"/></summary>
        [PropertyConfig("EMA Periods", "The number of periods to use in computing the EMA of the Force Index.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(13)]
        public int EMAPeriods
        {
            get { return mEMAPeriods; }
            set
            {
                // A full recompute runs only when the period count actually changes, because the
                // EMA object is built with that count and has to be recreated. The config-changed
                // notice is raised either way.
                bool recompute = mEMAPeriods != value;
                mEMAPeriods = value;
                if (recompute) RecomputeStudy();
                OnConfigChanged();
            }
        }

        /// <summary><see cref="RisingColor"/></summary>
        [PropertyConfig("Rising Color", "The color when the force index is positive.")]
        [DefaultValue(typeof(Color), "Green")]
        public Color RisingColor { get { return mBuyingColor; } set { mBuyingColor = value; } }

        /// <summary><see cref="FallingColor"/></summary>
        [PropertyConfig("Falling Color", "The color when the force index is negative.")]
        [DefaultValue(typeof(Color), "Red")]
        public Color FallingColor { get { return mSellingColor; } set { mSellingColor = value; } }

        /// <summary><see cref="Study"/></summary>
        public override string Id { get { return UniqueId.ToString(); } }

        /// <summary><see cref="Study"/></summary>
        public override string StudyName { get { return string.Format("{0}({1})", Label, mEMAPeriods); } }

        #endregion

        #region Region - Public members provided to the base class for proper rendering

        /// <summary><see cref="Study"/></summary>
        protected override Summary GetSummary(DateTime time)
        {
            // With the summary switched off, an empty summary is returned and the EMA is not
            // consulted.
            if (!DisplaySummary)
            {
                return Summary.Empty;
            }
            // Before any EMA values exist, or when the value display is off, only the study name
            // is shown, e.g. FORCE(13).
            if (mEMA == null || mEMAData.Count == 0 || !DisplayFORCESummary)
            {
                return new Summary(SummaryIcon.Area, StudyName);
            }

            EMA.EMAValue emaVal = null;
            // A time of DateTime.MaxValue selects the latest EMA point; any other time takes the
            // stored point nearest to it.
            if (time != DateTime.MaxValue)
            {
                emaVal = mEMAData.GetNearestItem(time) as EMA.EMAValue;
            }
            else
            {
                emaVal = mEMAData.GetLastItem() as EMA.EMAValue;
            }
            // Appends the EMA value with one decimal, e.g. FORCE(13) 1234.5.
            return new Summary(SummaryIcon.Area, string.Format("{0} {1:N1}", StudyName, emaVal.EMA));
        }

        /// <summary><see cref="Study"/></summary>
        public override StudyPosition DefaultPosition { get { return StudyPosition.Separate; } }

        /// <summary><see cref="Study"/></summary>
        public override IValueScale CreateValueScale()
        {
            ValueScaleOptions vopts = new ValueScaleOptions();
            // Adds the tight-scaling behaviour on top of the default scale options.
            vopts.BehaviorOptions |= ScaleBehavior.ScaleTight;
            ValueScale scale = new ValueScale(Panel, vopts);
            return scale;
        }

        /// <summary><see cref="Study"/></summary>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            // The value range always covers the whole smoothed series, whatever time range is
            // requested.
            return mEMAData.SeriesValueRange;
        }

        /// <summary><see cref="Study"/></summary>
        public override TimeRange GetTimeRange()
        {
            return mEMAData.SeriesTimeRange;
        }

        /// <summary><see cref="Study"/></summary>
        public override int PreceedingIntervals { get { return mEMAPeriods; } }
        /// <summary><see cref="Study"/></summary>
        protected override void OnUpdateStudy()
        {
            // When no EMA exists yet, or fewer than two smoothed points are stored, the update
            // falls back to the same full rebuild that OnRecomputeStudy performs.
            if (mEMA == null || mEMAData.Count < 2)
            {
                mData.Clear();
                mEMAData.Clear();
                ComputeStudy(null);
                mEMA = new EMA(mData, DataDef["FORCE"], mEMAPeriods, mEMAData);
                mEMA.ReCompute();
            }
            else
            {
                // ComputeStudy starts at this point's DataIndex, so the last computed bar is
                // processed again along with any newer bars. The existing EMA is then asked to
                // update from the force series.
                var mSignalValue = mData.GetLastItem() as FORCEValue;
                ComputeStudy(mSignalValue);
                mEMA.Update();
            }
        }

        /// <summary><see cref="Study"/></summary>
        protected override void OnRecomputeStudy()
        {
            // Both series are emptied first, so force is rebuilt from bar one. The new EMA, built
            // over mData with the current period count, then fills an empty mEMAData.
            mData.Clear();
            mEMAData.Clear();
            ComputeStudy(null);
            mEMA = new EMA(mData, DataDef["FORCE"], mEMAPeriods, mEMAData);
            mEMA.ReCompute();
        }

        /// <summary><see cref="Study"/></summary>
        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        /// <summary><see cref="Study"/></summary>
        protected override void OnResetStudy()
        {
            // The EMA object is kept. Because mEMAData is now empty, the next OnUpdateStudy sees
            // fewer than two points and performs a full rebuild.
            mData.Clear();
            mEMAData.Clear();
        }
        #endregion

        #region Region - Public members required for configuration
        /// <summary><see cref="IConfigurable"/></summary>
        public string ObjectName { get { return StudyName; } }

        /// <summary><see cref="IConfigurable"/></summary>
        public string ObjectId { get { return Id; } }

        /// <summary><see cref="IConfigurable"/></summary>
        public string Category { get { return Panel.Category; } }

        /// <summary><see cref="IConfigurable"/></summary>
        public IConfigCategory ConfigCategory { get { return Panel.ConfigCategory; } }

        /// <summary><see cref="IConfigurable"/></summary>
        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        /// <summary><see cref="IConfigurable2"/></summary>
        public bool IsEnabled(string propertyname)
        {
            // The Force value option is editable only while the summary itself is displayed; every
            // other property defers to the base rules.
            switch (propertyname)
            {
                case "DisplayFORCESummary":
                    return DisplaySummary;
                default:
                    return IsPropertyEnabled(propertyname);
            }
        }
        #endregion

        #region Public Members

        /// <summary> The data for the Force Index </summary>
        public DataSeries DataSeries => mData;

        #endregion

        #region Private Functions
        /// <summary> <see cref="Study.Paint"/> </summary>
        private void DrawChartPlot(PaintArgs p)
        {
            // Buffered paints clear the hit cache before the visibility checks, so stale hit data
            // is dropped even when nothing is drawn.
            if (p.IsBuffered)
            {
                ClearHitCache();
            }

            if (p.PlotRange.IsEmpty || mEMA == null || mEMAData.Count == 0)
            {
                return; // not visible or not loaded
            }

            // The graphics state is restored in the finally block, so whatever the area plot
            // changes on the shared Graphics object does not carry over into later painting.
            GraphicsState state = p.Graphics.Save();

            try
            {
                // Each brush and pen is added to the collection that the using block disposes,
                // including when DrawAreaPlot throws.
                using (DisposableCollection toDispose = new DisposableCollection())
                {
                    Brush risingFill = new SolidBrush(mBuyingColor);
                    toDispose.Add(risingFill);
                    Brush fallingFill = new SolidBrush(mSellingColor);
                    toDispose.Add(fallingFill);
                    // Outline pens are the fill colours with each channel scaled by 0.75 and
                    // truncated. For example, Green (0,128,0) becomes (0,96,0). FromArgb with
                    // three arguments makes the outlines fully opaque.
                    const float drop = 0.75f;
                    Pen risingPen = new Pen(Color.FromArgb((int)(mBuyingColor.R * drop), (int)(mBuyingColor.G * drop), (int)(mBuyingColor.B * drop)));
                    risingPen.EndCap = LineCap.Round;
                    toDispose.Add(risingPen);
                    Pen fallingPen = new Pen(Color.FromArgb((int)(mSellingColor.R * drop), (int)(mSellingColor.G * drop), (int)(mSellingColor.B * drop)));
                    fallingPen.EndCap = LineCap.Round;
                    toDispose.Add(fallingPen);
                    // Plots mEMAData through the EMA's own EMA field, so the drawn area is the
                    // smoothed series, not the raw force values.
                    this.DrawAreaPlot(p, risingPen, fallingPen, risingFill, fallingFill, mEMAData, mEMA.DataDefinition["EMA"]);
                }
            }
            catch (Exception ex)
            {
                // Rendering errors are traced rather than thrown, and the finally block still
                // restores the graphics state.
                Tracing.ErrorTrace("ForceIndexStudy.DrawChartPlot(), Exception during rendering: {0}", ex.ToString());
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }

        /// <summary> This method gets to compute the FORCE value. </summary>
        /// <param name="startpt">The FORCE value from which the ForceIndex computation are to be done.</param>
        private void ComputeStudy(FORCEValue startpt)
        {
            // At least periods plus two bars are required. With 13 periods and only 14 bars,
            // nothing is added and both series stay empty.
            if (BarData.Count < 2 + mEMAPeriods)
                return; // not enough data

            // A full run starts at bar 1 because each force value needs the prior close; bar 0
            // never yields a point of its own.
            int barIndex = 1;

            IBarDataPoint priorBar = null;

            if (startpt != null)
            {
                // An incremental run restarts at the stored point's bar and pairs it with the bar
                // just before it.
                barIndex = startpt.DataIndex;
                priorBar = BarData[barIndex - 1];
            }
            else
            {
                priorBar = BarData[0];
            }

            // EndUpdate sits in the finally block, so the update bracket on mData is closed even
            // when the loop fails.
            mData.BeginUpdate();
            try
            {
                // process as many bars as possible
                for (int i = barIndex; i < BarData.Count; i++)
                {
                    var bar = BarData[i];
                    // Example: a close of 101.5 after 100.0 with volume 2000 gives (101.5 − 100.0)
                    // × 2000 = 3000. A falling close gives a negative force.
                    double diff = bar.Close - priorBar.Close;
                    double force = diff * bar.Volume;
                    // The bar index is stored with the value so a later incremental update can
                    // resume from this bar.
                    FORCEValue val = new FORCEValue(bar.Time, force, i);

                    mData.AddDataPoint(val);

                    priorBar = bar;
                }
            }
            catch (Exception ex)
            {
                // Failures are traced, not rethrown; points added before the failure remain in
                // mData.
                Tracing.ErrorTrace("ForceIndexStudy.ComputeStudy(), Computation failed. {0}", ex);
            }
            finally
            {
                mData.EndUpdate();
            }
        }
        #endregion

        #region Private Classes
        /// <summary>
        /// One raw force point, holding its bar time, its force value and the index of the bar it
        /// came from.
        /// </summary>
        public class FORCEValue : IDataPointValue, IDataSourceValue
        {
            private readonly DateTime mTime;
            public readonly double Force;
            public readonly int DataIndex;

            public FORCEValue(DateTime time, double force, int idx)
            {
                mTime = time;
                Force = force;
                DataIndex = idx;
            }

            /// <summary><see cref="IDataPointValue.Value"/></summary>
            public double Value { get { return Force; } }
            /// <summary><see cref="IDataPoint.Time"/></summary>
            public DateTime Time { get { return mTime; } }

            /// <summary>
            /// The untyped data-source value is the point object itself rather than its number.
            /// </summary>
            object IDataSourceValue.Value => this;
        }
        #endregion

        #region IDataProvider Implementation
        /// <summary><see cref="IDataProvider.DataSourceUpdated"/></summary>
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        /// <summary><see cref="IDataProvider.DataDefinition"/></summary>
        public DataDefinition DataDefinition => EMA.DataDef;

        /// <summary><see cref="IDataProvider.Data"/></summary>
        public IDataSource Data => mEMAData;
        #endregion
    }
}
