/*
 * Computes a Finite Volume Elements money-flow indicator from the study's bar data and paints it
 * as a line, with a dashed zero line, in its own panel. ComputeStudy reads BarData and keeps four
 * running calculators, each sized to the period count: log high/low spread, log typical-price
 * change, volume, and signed volume. It appends one FVEValue per qualifying bar to mData. mData is
 * the single series shared by the summary, scaling, painting and the IDataProvider members, and
 * its update events are re-raised as DataSourceUpdated. Changing the periods or the cutoff
 * coefficient triggers a full recompute. Incremental updates resume from the DataIndex stored in
 * the last point.
 */
using System;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Linq;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.Studies;

using Drawing2D = System.Drawing.Drawing2D;

namespace DALLEDEX.T4Chart.Studies
{
    [Study("FVE", "Finite Volume Elements", StudyType.Indicator, StudyCategory.MoneyFlow, Description = "Combines price and volume to show how money may be flowing into or out of a future.", Enabled = true)]
    [Configurable("FVE", "Finite Volume Elements", UserDefaults = true)]
    [SupportsPiggyback("PiggybackMA")]
    class FVEStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        #region Static Data Def

        /// <summary>
        /// Shared by every instance and built once by the static constructor; DataDefinition
        /// exposes it to data consumers.
        /// </summary>
        static readonly DataDefinition DataDef;

        static FVEStudy()
        {
            // 
            // Create the data definition for this indicator type.
            //
            DataDef = new DataDefinition("FVE", typeof(FVEValue));
            // FVE is the only field registered, so it becomes the primary field that DrawChartPlot
            // plots, shown with two decimals.
            DataDef.AddDataField(new DataField<FVEValue, double>("FVE", v => v.FVE, true, "{0:N2}"));
        }
        #endregion

        #region Public Props

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display FVE Value", "Display the FVE value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayFVESummary { get; set; } = true;

        #endregion

        #region Constructors
        public FVEStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, "FVE")
        {
            // Forwards the series' own update notifications, so DataSourceUpdated subscribers hear
            // about changes to mData without holding a reference to it.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public FVEStudy(BarDataSeries series) : base(series)
        {
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }
        #endregion

        #region Configurable Overrides

        /// <summary>
        /// Wraps the invoke so an exception thrown by a subscriber is traced and does not propagate
        /// back into the series update that raised it.
        /// </summary>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if(DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated.Invoke(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("FVEStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}",
                        ex);
                }
            }
        }

        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize
        {
            get { return BarInterval; }
            set { BarInterval = value; }
        }

        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultOverridable(false)]
        [DefaultValue("FVE")]
        public string Label
        {
            get { return CustomLabel; }
            set
            {
                // Only the empty string falls back to the default label; a null value is stored as
                // given.
                if (value == string.Empty) value = "FVE";
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("FVE Periods", "The number of periods to use in computing the FVE.", MinValue = 2, MaxValue = 10000)]
        [DefaultValue(22)]
        public int FVEPeriods
        {
            get { return mPeriods; }
            set
            {
                bool changed = (mPeriods != value);
                // The field is assigned before RecomputeStudy because ComputeStudy reads mPeriods
                // for its window sizes and start index. Recompute runs only on a real change, but
                // the configuration-changed notice always fires.
                mPeriods = value;
                if (changed) RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("Cutoff Coef", "The cutoff coeficient to use in computing the FVE.", MinValue = 0.01, MaxValue = 10,
            DisplayDecimals = 2, ValueIncrement = 0.1)]
        [UserLevel(ConfigUserLevel.Developer)]
        [DefaultValue(0.1)]
        public double CutoffCoef
        {
            get { return mCutOffCoef; }
            set
            {
                bool changed = (mCutOffCoef != value);
                // As with FVEPeriods, the value is stored first so the recompute uses the new
                // coefficient.
                mCutOffCoef = value;
                if (changed) RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig("Plot Type", "The type of plot to display for this indicator.")]
        [DefaultValue(IndicatorPlotType.Line)]
        public IndicatorPlotType PlotType
        {
            get { return mPlotType; }
            set
            {
                mPlotType = value;
            }
        }

        [PropertyConfig("Line Color", "The color to draw the line of this study.")]
        [DefaultValue(typeof(Color), "DarkGray")]
        public Color LineColor
        {
            get { return mLineColor; }
            set
            {
                // Color and thickness setters only store the value; DrawChartPlot reads them on
                // the next paint, with no recompute or change notice.
                mLineColor = value;
            }
        }

        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 1.0, MaxValue = 10.0)]
        [DefaultValue(2)]
        public int LineThickness
        {
            get { return mLineThickness; }
            set
            {
                mLineThickness = value;
            }
        }

        public override string Id => UniqueId.ToString();
        #endregion

        #region Study Overrides

        public override string StudyName
        {
            get
            {
                // With the defaults this gives "FVE(22)". The summary line and ObjectName both
                // reuse it.
                return string.Format("{0}({1})", Label, mPeriods);
            }
        }

        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty;

            // An empty series, or a hidden value, still shows the study name and colour; only the
            // numeric value is left out.
            if (mData.Count == 0 || !DisplayFVESummary)
                return new Summary(SummaryIcon.Line, StudyName, LineColor);

            FVEValue dp;

            // DateTime.MaxValue asks for the latest value; any other time takes the point nearest
            // that time.
            if (time != DateTime.MaxValue)
            {
                dp = mData.GetNearestItem(time) as FVEValue;
            }
            else
            {
                dp = mData.GetLastItem() as FVEValue;
            }

            return new Summary(SummaryIcon.Line,
                string.Format("{0} {1:N2}", StudyName, dp.FVE), mLineColor);
        }

        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Separate; }
        }

        public override IValueScale CreateValueScale()
        {
            var opts = new ValueScaleOptions();
            // Tight scaling fits the axis to the data rather than padding it.
            opts.BehaviorOptions |= ScaleBehavior.ScaleTight;
            var scale = new ValueScale(Panel, opts);
            return scale;
        }

        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            // The requested time range is ignored, so the value axis always spans the whole
            // series.
            return mData.SeriesValueRange;
        }

        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        public override int PreceedingIntervals
        {
            // Reports the period count as this study's look-back.
            get { return mPeriods; }
        }

        protected override void OnUpdateStudy()
        {
            // With fewer than two stored points there is nothing reliable to resume from, so the
            // series is rebuilt from scratch. Otherwise computation restarts around the last
            // stored point.
            if (mData.Count < 2)
            {
                mData.Clear();
                ComputeStudy(null);
            }
            else
            {
                var pt = mData.GetLastItem() as FVEValue;
                ComputeStudy(pt);
            }
        }

        protected override void OnRecomputeStudy()
        {
            mData.Clear();
            ComputeStudy(null);
        }

        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        protected override void OnResetStudy()
        {
            mData.Clear();
        }

        #endregion

        #region IDataProvider

        public string ObjectName => StudyName;

        public string ObjectId => Id;

        public string Category { get
            {
                return Panel.Category;
            }
        }

        public IConfigCategory ConfigCategory
        {
            get { return Panel.ConfigCategory; }
        }

        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        public bool IsEnabled(string propertyname)
        {
            // The FVE-value option is enabled only while the overall summary is shown; every other
            // property defers to the base rules.
            if (propertyname == "DisplayFVESummary")
            {
                return DisplaySummary;
            }
            return IsPropertyEnabled(propertyname);
        }

        public DataSeries DataSeries => mData;

        #endregion

        #region Plotting
        private void DrawChartPlot(PaintArgs p)
        {
            Drawing2D.GraphicsState gd;

            // A buffered paint redraws everything, so stale hit-test entries are dropped first.
            if (p.IsBuffered)
                ClearHitCache();

            if (p.PlotRange.IsEmpty || mData.Count == 0)
                return;

            // Graphics state is saved here and restored in the finally block, so any state changes
            // made while drawing cannot leak into later painting, even when drawing throws.
            gd = p.Graphics.Save();
            try
            {
                // Both pens are added to the collection, which disposes them when the using block
                // exits.
                using (DisposableCollection dpd = new DisposableCollection())
                {
                    Pen lpen = new Pen(mLineColor, mLineThickness);
                    lpen.EndCap = Drawing2D.LineCap.Round;
                    dpd.Add(lpen);

                    Pen zeroPen = new Pen(Color.Black);
                    zeroPen.DashStyle = Drawing2D.DashStyle.Dash;
                    dpd.Add(zeroPen);

                    // Maps value 0 to a pixel row so the dashed baseline separates inflow (above)
                    // from outflow (below).
                    int zeroy = (int)Math.Round(p.ValueScale.ValuePosition(0));
                    p.Graphics.DrawLine(zeroPen, p.PlotRect.Left, zeroy, p.PlotRect.Right, zeroy);

                    this.DrawLinePlot(p, lpen, mData, DataDefinition.PrimaryField);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("FVEStudy.DrawChartPlot(), Error while painting: {0}",
                    ex.ToString());
            }
            finally
            {
                p.Graphics.Restore(gd);
            }
        }
        #endregion

        #region Computation

        /// <summary>
        /// Needs at least mPeriods bars; with fewer, nothing is added and existing points stay as
        /// they are.
        /// </summary>
        private void ComputeStudy(FVEValue startpt)
        {
            if(BarData.Count < mPeriods)
            {
                return;
            }

            // The first output needs a full mf window. mf is only fed from index mPeriods on, so
            // with 22 periods it holds 22 entries (indices 22..43) first at index 43 = 2*22-1.
            int start = (2 * mPeriods) - 1;  // Do some calculations
            RunningCalc intra = new RunningCalc(mPeriods);
            RunningCalc inter = new RunningCalc(mPeriods);
            RunningCalc mf = new RunningCalc(mPeriods);
            RunningCalc ave_vol = new RunningCalc(mPeriods);
            mData.BeginUpdate();
            try
            {
                double prev_tp = 0;
                if (startpt != null)
                {
                    // Resuming steps back 2*mPeriods-1 bars to refill the running windows before
                    // outputs restart. Example: DataIndex 100 with 22 periods replays bars from
                    // 57, takes prev_tp from bar 56, and emits again from index 100.
                    start = startpt.DataIndex;
                    var pt = BarData[(start - ((2 * mPeriods) - 1) - 1)];
                    prev_tp = (pt.High + pt.Low + pt.Close) / 3;
                }

                for (int index = start - ((2 * mPeriods) - 1); index < BarData.Count; index++)
                {
                    var dp = BarData[index];

                    // Get sums of the log values
                    double tp = (dp.High + dp.Low + dp.Close) / 3;  // Typical price
                    // Base-10 log of high over low measures the bar's intraday spread; the
                    // standard deviation of these values feeds the cutoff.
                    double intraCalc = Math.Log(dp.High, 10) - Math.Log(dp.Low, 10);
                    double interCalc = Math.Log(tp, 10) - Math.Log(prev_tp, 10);  // Uses typcal price
                    intra.Add(intraCalc);
                    inter.Add(interCalc);
                    ave_vol.Add(dp.Volume);

                    if (index >= mPeriods)
                    {
                        // Determine Money Flow
                        double interVol = (dp.Close - ((dp.High + dp.Low) / 2)) + (tp - prev_tp);
                        // Example: coefficient 0.1, deviations 0.004 and 0.006, close 100 give a
                        // cutoff of 0.1. A bar whose interVol exceeds 0.1 adds its volume, one
                        // below -0.1 subtracts it, and anything between adds 0.
                        double cutoff = mCutOffCoef * (inter.StdDev + intra.StdDev) * dp.Close;
                        if (interVol > cutoff)
                        {
                            mf.Add(dp.Volume);
                        }
                        else if (interVol < -cutoff)
                        {
                            mf.Add(-dp.Volume);
                        }
                        else
                        {
                            mf.Add(0);
                        }

                        // Points are written only from the target start index on, so bars replayed
                        // on resume just refill the windows.
                        if (index >= start && mf.Count == mPeriods)
                        {
                            // ave_vol.Avg times mPeriods rebuilds the windowed volume total, so
                            // the result is signed volume as a percentage of total volume.
                            // Example: mf sum 5000 over an average of 1000 with 22 periods gives
                            // 100*5000/22000 ≈ 22.73.
                            double ve = 100.0 * mf.Sum / (ave_vol.Avg * mPeriods);

                            // The MF field receives interVol and the VE field receives the latest
                            // signed-volume entry. DataIndex records the bar index that resumption
                            // relies on.
                            mData.AddDataPoint(new FVEValue(dp.Time, ve, intraCalc, intra.StdDev,
                                interCalc, inter.StdDev,
                                cutoff, interVol, mf.CurrentValue, index));
                        }
                    }
                    // Kept for the next bar's typical-price change and money-flow term.
                    prev_tp = tp;
                }
            }
            catch (Exception ex)
            {
                // A failure is traced rather than rethrown, so the points added before it remain.
                // The finally block still closes the batched update.
                Tracing.ErrorTrace("FVEStudy.ComputeStudy(), Computation failed. {0}", ex);
            }
            finally
            {
                mData.EndUpdate();
            }
        }
        #endregion

        #region IDataProvider Members

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        /// <summary>
        /// Holds one computed bar. The FVE value drives plotting and scaling, and the intermediate
        /// terms are kept alongside it.
        /// </summary>
        public class FVEValue : IDataPointValue, IDataSourceValue
        {
            readonly DateTime mTime;
            public readonly double FVE;
            public readonly double Intra, VIntra;
            public readonly double Inter, VInter;
            public readonly double Cutoff;
            public readonly double MF;
            public readonly double VE;
            public readonly int DataIndex;

            public FVEValue(DateTime time, double fve, double intra, double vintra, double inter, double vinter, double co, double mf, double ve, int idx)
            {
                mTime = time;
                FVE = fve;
                Intra = intra;
                VIntra = vintra;
                Inter = inter;
                VInter = vinter;
                Cutoff = co;
                MF = mf;
                VE = ve;
                DataIndex = idx;
            }

            public double Value => FVE;

            public DateTime Time => mTime;

            /// <summary>
            /// The explicit interface member returns the whole object, while the public Value
            /// returns only the FVE number.
            /// </summary>
            object IDataSourceValue.Value
            {
                get { return this; }
            }
        }
        #endregion

        #region IDataProvider.Data

        public DataDefinition DataDefinition => DataDef;

        public IDataSource Data => mData;

        #endregion

        #region Variables

        /// <summary>
        /// Initial values match the DefaultValue attributes on the matching properties.
        /// </summary>
        int mPeriods = 22;
        double mCutOffCoef = 0.1;

        public enum IndicatorPlotType
        {
            /// <summary>
            /// Normal Line Plot
            /// </summary>
            Line,
            /// <summary>
            /// Histogram style plot
            /// </summary>
            Histogram,
            /// <summary>
            /// Wave plot,
            /// </summary>
            Wave
        }

        public IndicatorPlotType mPlotType = IndicatorPlotType.Line;
        Color mLineColor = Color.DarkGray;
        int mLineThickness = 2;

        /// <summary>
        /// Owned by this study; it is cleared on recompute and reset and exposed as DataSeries and
        /// Data.
        /// </summary>
        DataSeries mData = new DataSeries();

        #endregion

    }
}
