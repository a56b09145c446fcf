/*
 * Computes a Spearman rank correlation between bar order and closing price over a rolling window,
 * and plots it in its own panel on a fixed -100 to 100 scale. ComputeStudy walks the bar series,
 * ranks each window's closes with a stable sort, and stores one SPValue per bar in mData. That
 * series is both what DrawChartPlot draws and what the IDataProvider members expose. An update
 * resumes at the DataIndex of the last stored point, a recompute clears mData and starts again
 * from bar 0, and a reset only clears it. Changes to mData reach DataSourceUpdated listeners with
 * the study as sender.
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
using DALLEDEX.T4Grid.Util;


namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Displays a configurable Spearman indicator over a security
    /// </summary>
    [Study("SP", "Spearman Rank Correlation Coefficient", StudyType.Indicator, StudyCategory.Oscillator,
           Description = "Calculates a Spearman rank correlation coefficient on the closing price.", Enabled = true)]
    [Configurable("SP", "Calculates a Spearman rank correlation coefficient on the closing price.", UserDefaults = true)]
    [SupportsPiggyback("PiggybackMA")]
    internal class SpearmanIndicatorStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        #region Data
        /// <summary>
        /// One computed point. SP holds the coefficient already multiplied by 100, so it lies
        /// between -100 and 100. DataIndex is the position of the source bar in the bar series, and
        /// ComputeStudy uses it to know where to resume.
        /// </summary>
        public class SPValue : IDataPointValue, IDataSourceValue
        {
            private readonly DateTime mTime;
            public readonly double SP;
            public readonly int DataIndex;

            public SPValue(DateTime time, double sp, int idx)
            {
                mTime = time;
                SP = sp;
                DataIndex = idx;
            }

            public double Value
            { get { return SP; } }

            public DateTime Time
            { get { return mTime; } }
            /// <summary>
            /// The data source view returns the whole point rather than the number, so consumers
            /// can reach SP and DataIndex through the "SP" field getter.
            /// </summary>
            object IDataSourceValue.Value
            { get { return this; } }
        }

        /// <summary>
        /// Pairs a bar with its position in the current window. Seq 0 is the oldest bar and Seq
        /// mPeriods-1 is the bar being computed, so after sorting by close, Seq is the time rank
        /// that gets compared with the price rank.
        /// </summary>
        private class CorrVal
        {
            public readonly IBarDataPoint Bar;
            public readonly int Seq;

            public CorrVal(IBarDataPoint b, int s)
            {
                Bar = b;
                Seq = s;
            }
        }

        /// <summary>
        /// Orders window entries by closing price, lowest first. Equal closes compare as 0, and the
        /// stable sort then keeps them in time order, so ties get consecutive ranks rather than
        /// shared average ranks.
        /// </summary>
        private class CorrValComparer : IComparer<CorrVal>
        {
            public int Compare(CorrVal x, CorrVal y)
            {
                return x.Bar.Close.CompareTo(y.Bar.Close);
            }
        }

        private int mPeriods = 14;
        private Color mLineColor = Color.Blue;
        private int mLineThickness = 1;
        /// <summary>
        /// Holds the computed SPValue points in bar order. Its update event is wired to
        /// OnDataSourceUpdated in both constructors.
        /// </summary>
        private readonly DataSeries mData = new DataSeries();
        #endregion

        #region Config params

        #region Display Summary Params
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.",
                        CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display SP Value", "Display the SP value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySPSummary { get; set; } = true;
        #endregion
        #endregion

        #region Constructors
        static SpearmanIndicatorStudy()
        {
            // Shared by every instance: a single "SP" field read from SPValue.SP and formatted
            // with four decimals, which DrawChartPlot uses as the primary field.
            DataDef = new DataDefinition("SP", typeof(SPValue));
            DataDef.AddDataField(new DataField<SPValue, double>("SP", v => v.SP, true, "{0:N4}", false, true));
        }

        public SpearmanIndicatorStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID) :
            base(chart, interval, market, restoreID, "SP")
        {
            // Relays every change of mData to this study's own DataSourceUpdated subscribers.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }
        public SpearmanIndicatorStudy(BarDataSeries series) : base(series)
        {
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }
        #endregion

        #region Data events
        void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            // Handler exceptions are logged and swallowed, so one failing subscriber cannot break
            // the mData update that raised the event.
            if (DataSourceUpdated != null)
            {
                try
                { DataSourceUpdated(this, e); }
                catch (Exception ex)
                { Tracing.ErrorTrace("SpearmanIndicatorStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex); }
            }
        }
        #endregion

        #region IConfigurable implementation
        #region Config Param UI Properties
        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", 0, Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize { get { return BarInterval; } set { BarInterval = value; } }

        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("SP"),DefaultOverridable(false)]
        public string Label
        {
            get { return CustomLabel; }
            set
            {
                // Only an empty string is replaced with the default label; null is passed through
                // unchanged.
                if (value == string.Empty) value = "SP";
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig("Periods", "The number of periods to use in computing the rank.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(14)]
        public int Periods
        {
            get { return mPeriods; }
            set
            {
                // The window is recomputed only when the value actually changes, but the config
                // change is reported on every set.
                var recompute = mPeriods != value;
                mPeriods = value;

                if (recompute)
                {
                    RecomputeStudy();
                }
                OnConfigChanged();
            }
        }

        [PropertyConfig("Line Color", "The color to draw the line of this study.")]
        [DefaultValue(typeof(Color), "Blue")]
        public Color LineColor
        {
            get { return mLineColor; }
            set
            {
                mLineColor = value;
            }
        }

        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7)]
        [DefaultValue(1)]
        public int LineThickness
        {
            get { return mLineThickness; }
            set
            {
                mLineThickness = value;
            }
        }
        #endregion
        #endregion

        #region IStudy implementation
        public override string Id
        {
            get { return UniqueId.ToString(); }
        }
        public override string StudyName
        {
            get { return string.Format("{0}({1})", Label, mPeriods); }
        }
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
                return Summary.Empty;

            // With the summary enabled but no data, or the value display turned off, only the name
            // and colour are shown.
            if (mData.Count == 0 || !DisplaySPSummary)
                return new Summary(SummaryIcon.Line, StudyName, mLineColor);

            SPValue sp = null;
            // DateTime.MaxValue stands for "no specific time", and in that case the most recent
            // point is shown instead of the one nearest the cursor.
            if (time != DateTime.MaxValue)
            {
                sp = mData.GetNearestItem(time) as SPValue;
            }
            else
            {
                sp = mData.GetLastItem() as SPValue;
            }

            return new Summary(SummaryIcon.Line, string.Format("{0} {1:N4}", StudyName, sp.SP), mLineColor);

            
        }

        public override StudyPosition DefaultPosition
        {
            get
            {
                return StudyPosition.Separate;
            }
        }

        /// <summary>
        /// The scale is pinned to -100 and 100 because the stored values are the coefficient times
        /// 100, so a perfect rising or falling window reaches exactly the edge.
        /// </summary>
        public override IValueScale CreateValueScale()
        {
            var options = new ValueScaleOptions();
            options.BehaviorOptions |= ScaleBehavior.ScaleTight;
            options.FixedMaximum = 100;
            options.FixedMinimum = -100;
            var scale = new ValueScale(Panel, options);
            return scale;
        }
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            return new Range<double>(-100, 100);
        }

        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        public override int PreceedingIntervals
        {
            // A point first appears at index Periods-1, so the chart needs Periods bars of history
            // before the first visible bar.
            get { return Periods; }
        }

        protected override void OnUpdateStudy()
        {
            // With nothing stored, computation starts at bar 0. Otherwise it restarts at the last
            // stored point's index, so that bar, which may still be forming, is computed again
            // along with any new bars.
            if (mData.Count == 0)
            {
                ComputeStudy(null);
            }
            else
            {
                var lastpt = mData.GetLastItem() as SPValue;
                ComputeStudy(lastpt);
            }
        }
        protected override void OnRecomputeStudy()
        {
            // The old points must go before computing from bar 0 again, since ComputeStudy only
            // adds points.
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

        #region IPropertyConfiguration implementation
        public string ObjectName
        {
            get { return StudyName; }
        }

        public string ObjectId
        {
            get { return Id; }
        }

        public string Category
        {
            get { return Panel.Category; }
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
            switch (propertyname)
            {
                case "DisplaySPSummary":
                    return DisplaySummary;
                default:
                    return IsPropertyEnabled(propertyname);
            }
        }
        #endregion

        #region IDataProvider implementation
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        private static readonly DataDefinition DataDef;

        public DataDefinition DataDefinition
        {
            get { return DataDef; }
        }
        public IDataSource Data
        {
            get { return mData; }
        }
        public DataSeries DataSeries
        {
            get { return mData; }
        }
        #endregion

        #region Study drawing methods
        private void DrawChartPlot(PaintArgs p)
        {
            // Buffered paints rebuild hit-testing, so stale hit areas from the previous plot are
            // dropped first.
            if (p.IsBuffered) ClearHitCache();

            if (p.PlotRange.IsEmpty || mData.Count == 0)
                return;

            // The graphics state is saved before drawing and restored in finally, including on the
            // early return and after a render error, so pen and transform changes do not leak into
            // other studies.
            var lastgs = p.Graphics.Save();
            try
            {
                using (var disposer = new DisposableCollection()) // disposes all pens etc on exit
                {
                    var pen = new Pen(mLineColor, mLineThickness);
                    pen.EndCap = LineCap.Round;
                    disposer.Add(pen);
                    this.DrawLinePlot(p, pen, mData, DataDefinition.PrimaryField, 0);
                }
                // Reference lines are drawn at 0 and at plus and minus 80 on the same -100 to 100
                // scale as the plot.
                this.DrawZeroLine(p, 0); // draws dark midline   
                this.DrawZeroLine(p, 80, LineStyle.Solid);
                this.DrawZeroLine(p, -80, LineStyle.Solid);

                return;
            }
            catch (Exception ex)
            { Tracing.ErrorTrace("SpearmanIndicatorStudy.DrawChartPlot(), Render error. {0}", ex); }
            finally
            {
                p.Graphics.Restore(lastgs);
            }
        }
        #endregion

        #region Compute Study
        private void ComputeStudy(SPValue startpt)
        {

            int startidx = 0;
            var comparer = new CorrValComparer();

            var barseries = BarData;
            mData.BeginUpdate();
            try
            {
                if (startpt != null)
                    startidx = startpt.DataIndex;
                for (int idx = startidx; idx < barseries.Count; idx++)
                {
                    // Bars before index mPeriods-1 do not have a full window yet and produce no
                    // point. For example, with 14 periods the first value belongs to bar 13.
                    if (idx >= mPeriods - 1)
                    {
                        var bar = barseries[idx];
                        // create list of corrvals
                        var corrvallist = new List<CorrVal>();
                        // Collects the mPeriods bars ending at idx, oldest first. When i equals
                        // mPeriods, the bar at idx-mPeriods+1 gets Seq 0, and when i is 1, bar idx
                        // gets Seq mPeriods-1.
                        for (int i = mPeriods; i > 0; i--)
                        {
                            corrvallist.Add(new CorrVal(barseries[idx - i + 1], mPeriods - i));
                        }
                        CollectionUtil.StableSortInPlace(corrvallist, comparer.Compare);
                        double v = 0;
                        // After sorting, position i-1 is the price rank and Seq is the time rank,
                        // so d is the rank difference. For 3 periods with closes 10, 12, 11, the
                        // sorted Seqs are 0, 2, 1, the values of d are 0, 1 and -1, and v is 2.
                        for (int i = 1; i <= mPeriods; i++)
                        {
                            var x = corrvallist[i - 1].Seq;
                            var d = (x - (i - 1));
                            v = v + (Math.Pow(d, 2));
                        }
                        // Applies 1 - 6Σd²/(n(n²-1)). In the 3-period example this is 1 - 12/24 =
                        // 0.5, stored as 50. Steadily rising closes give v = 0 and 100, and
                        // steadily falling closes give -100.
                        double sp = 1 - (6 * v / (mPeriods * (Math.Pow(mPeriods, 2) - 1)));
                        mData.AddDataPoint(new SPValue(bar.Time, (100 * sp), idx));
                    }
                }
            }
            catch (Exception e)
            { Tracing.ErrorTrace("SpearmanIndicatorStudy.ComputeStudy(), Computation failed. {0}", e); }
            finally
            {
                // EndUpdate runs even after a logged failure, so the series always leaves update
                // mode.
                mData.EndUpdate();
            }


        }
        #endregion
    }
}
