using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies {
    /// <summary>
    /// Ichimoku cloud overlay defining support and resistance, trends and momentum.
    /// </summary>
    [Study("IHK", "Ichimoku Cloud (IHK)", StudyType.Overlay, StudyCategory.Overlay,
        Description = "An overlay that defines support and resistance, identifies trends, and gauges momentum.", Enabled = true)]
    [Configurable("Ichimoku Cloud", "An overlay that defines support and resistance, identifies trends, and gauges momentum.", UserDefaults = true)]
    class IchimokuCloudStudy : Study, IConfigurable2, IConfigurable {
        /// <summary>
        /// Use this to define a 'data point' for this study.
        /// </summary>
        public class LeadSpanAValue : IDataPointValue {
            /// <summary>
            /// Each point keeps the conversion index it was computed from, which ComputeStudy uses
            /// as the restart position.
            /// </summary>
            private readonly DateTime mTime;
            /// <summary>
            /// Gets the leading span A value.
            /// </summary>
            public readonly double LeadingA;
            /// <summary>
            /// Gets the parent data point index.
            /// </summary>
            public readonly int DataIndex;
            /// <summary>
            /// Creates a new data entry.
            /// </summary>
            /// <param name="time">Date and time.</param>
            /// <param name="leada">Leading span A.</param>
            /// <param name="idx">The data index.</param>
            public LeadSpanAValue(DateTime time, double leada, int idx) {
                mTime = time;
                LeadingA = leada;
                DataIndex = idx;
            }
            /// <see cref="IDataPointValue.Value"/>
            public double Value { get { return LeadingA; } }
            /// <see cref="IDataPoint.Time"/>
            public DateTime Time { get { return mTime; } }
            /// <see cref="IDataSourceValue.Value"/>
            object IDataSourceValue.Value { get { return this; } }
        }
        /// <summary>
        /// Gets/sets whether to display summaries.
        /// </summary>
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;
        /// <summary>
        /// Gets/sets whether to display the conversion line summary.
        /// </summary>
        [PropertyConfig("Display Conversion Value", "Display the conversion line value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayConvSummary { get; set; } = true;
        /// <summary>
        /// Gets/sets whether to display the conversion base line summary.
        /// </summary>
        [PropertyConfig("Display Base Value", "Display the base line value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayBaseSummary { get; set; } = true;
        /// <summary>
        /// Gets/sets whether to display the close line summary.
        /// </summary>
        [PropertyConfig("Display Close Value", "Display the close value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayCloseSummary { get; set; } = true;
        /// <summary>
        /// Gets/sets whether to display the lead span B line summary.
        /// </summary>
        [PropertyConfig("Display Lead Span B Value", "Display the lead span B value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayLeadBSummary { get; set; } = true;
        /// <summary>
        /// Gets/sets whether to display the lead span A line summary.
        /// </summary>
        [PropertyConfig("Display Lead Span A Value", "Display the lead span A value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayLeadASummary { get; set; } = true;
        /// <summary>
        /// Restore constructor.
        /// </summary>
        /// <param name="chart">ChartPanel this study is bound to.</param>
        /// <param name="interval">The interval size for this study.</param>
        /// <param name="market">The market for this symbol.</param>
        /// <param name="restoreID">The UID for this study from its chart template.</param>
        public IchimokuCloudStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, "IHK") {
        }
        /// <summary>
        /// Indicator constructor.
        /// </summary>
        /// <param name="series">Series of bar data.</param>
        public IchimokuCloudStudy(BarDataSeries series)
            : base(series) {
        }
        /// <summary>
        /// Gets/Sets the bar length of this study.
        /// </summary>
        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize { get { return BarInterval; } set { BarInterval = value; } }
        /// <summary>
        /// Gets/Sets the custom label for this study.
        /// </summary>
        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("IHK")]
        [DefaultOverridable(false)]
        public string Label { get { return CustomLabel; } set { if (value == String.Empty) value = "IHK"; CustomLabel = value; OnConfigChanged(); } }
        #region Configuration Options
        private int mConvPeriods = 9;
        private Color mConvLineColor = Color.Blue;
        private int mConvLineThickness = 1;
        private int mBasePeriods = 26;
        private Color mBaseLineColor = Color.Red;
        private int mBaseLineThickness = 1;
        private int mLeadSpanBPeriods = 52;
        private Color mLeadSpanALineColor = Color.Green;
        private Color mLeadSpanBLineColor = Color.Red;
        /// <summary>
        /// This colour is built from the components of the string shown, and the same string is
        /// the declared default for LagSpanLineColor.
        /// </summary>
        private Color mLagSpanLineColor = Color.FromArgb(0x2E, 0x69, 0x00);
        private int mLagSpanLineThickness = 2;
        /// <summary>
        /// Gets/Sets the number of periods to use for the conversion line calculation.
        /// </summary>
        [PropertyConfig("Conversion Line Periods", "(Tenkan-sen) Number of periods to use in computing the conversion line.", MinValue = 0, MaxValue = 10000)]
        [DefaultValue(9)]
        public int ConvPeriods {
            get { return mConvPeriods; }
            set {
                // The recompute is skipped when the value is unchanged, but listeners are still
                // told the configuration changed.
                var changed = (mConvPeriods != value);
                mConvPeriods = value;
                if (changed) {
                    RecomputeStudy();
                }
                OnConfigChanged();
            }
        }
        /// <summary>
        /// Gets/Sets the color of the conversion line.
        /// </summary>
        [PropertyConfig("Conversion Line Color", "The color to draw the conversion line.")]
        [DefaultValue(typeof(Color), "Blue")]
        public Color ConvLineColor { get { return mConvLineColor; } set { mConvLineColor = value; } }
        /// <summary>
        /// Gets/Sets the thickness of the conversion line.
        /// </summary>
        [PropertyConfig("Conversion Line Thickness", "The thickness of the conversion line.", MinValue = 1, MaxValue = 10)]
        [DefaultValue(1)]
        public int ConvLineThickness { get { return mConvLineThickness; } set { mConvLineThickness = value; } }
        /// <summary>
        /// Gets/Sets the number of periods to use for the base line (Kijun-Sen).
        /// </summary>
        [PropertyConfig("Base Line Periods", "(Kijun-sen) Number of periods to use for the base line.", MinValue = 0, MaxValue = 10000)]
        [DefaultValue(26)]
        public int BasePeriods {
            get { return mBasePeriods; }
            set {
                // The recompute is skipped when the value is unchanged, but listeners are still
                // told the configuration changed.
                var changed = (mBasePeriods != value);
                mBasePeriods = value;
                if (changed) {
                    RecomputeStudy();
                }
                OnConfigChanged();
            }
        }
        /// <summary>
        /// Gets/Sets the color of the base line.
        /// </summary>
        [PropertyConfig("Base Line Color", "The color to draw the base line.")]
        [DefaultValue(typeof(Color), "Red")]
        public Color BaseLineColor { get { return mBaseLineColor; } set { mBaseLineColor = value; } }
        /// <summary>
        /// Gets/Sets the thickness of the base line.
        /// </summary>
        [PropertyConfig("Base Line Thickness", "The thickness of the base line.", MinValue = 1, MaxValue = 10)]
        [DefaultValue(1)]
        public int BaseLineThickness { get { return mBaseLineThickness; } set { mBaseLineThickness = value; } }
        /// <summary>
        /// Gets/Sets the number of periods to use for the lead spans calulation.
        /// </summary>
        [PropertyConfig("Lead Span B Periods", "(Senkou Span A) The number of periods to use for the lead span A.", MinValue = 0, MaxValue = 10000)]
        [DefaultValue(52)]
        public int LeadSpanBPeriods {
            get { return mLeadSpanBPeriods; }
            set {
                // The recompute is skipped when the value is unchanged, but listeners are still
                // told the configuration changed.
                var changed = (mLeadSpanBPeriods != value);
                mLeadSpanBPeriods = value;
                if (changed) {
                    RecomputeStudy();
                }
                OnConfigChanged();
            }
        }
        /// <summary>
        /// Gets/Sets the color of the lead span A.
        /// </summary>
        [PropertyConfig("Lead Span A Color", "The color to draw the lead span A.")]
        [DefaultValue(typeof(Color), "Green")]
        public Color LeadSpanALineColor { get { return mLeadSpanALineColor; } set { mLeadSpanALineColor = value; } }
        /// <summary>
        /// Gets/Sets the color of the lead span B.
        /// </summary>
        [PropertyConfig("Lead Span B Color", "The color to draw the lead span B.")]
        [DefaultValue(typeof(Color), "Red")]
        public Color LeadSpanBLineColor { get { return mLeadSpanBLineColor; } set { mLeadSpanBLineColor = value; } }
        /// <summary>
        /// Gets/Sets the color of the lagging span line.
        /// </summary>
        [PropertyConfig("Lagging Span Line Color", "The color to draw the lagging span.")]
        [DefaultValue(typeof(Color), "0x2E6900")]
        public Color LagSpanLineColor { get { return mLagSpanLineColor; } set { mLagSpanLineColor = value; } }
        /// <summary>
        /// Gets/Sets the thickness of the lagging span line.
        /// </summary>
        [PropertyConfig("Lagging Span Line Thickness", "The thickness of the lagging span line.", MinValue = 1, MaxValue = 10)]
        [DefaultValue(2)]
        public int LagSpanLineThickness { get { return mLagSpanLineThickness; } set { mLagSpanLineThickness = value; } }
        #endregion Configuration Options
        private HighLowAvg mConv = null;
        private HighLowAvg mBase = null;
        private HighLowAvg mLeadB = null;
        private DataSeries<LeadSpanAValue> mData = new DataSeries<LeadSpanAValue>();
        /// <see cref="IStudy.Id"/>
        public override string Id { get { return UniqueId.ToString(); } }
        /// <summary>
        /// Gets the name of this study.
        /// </summary>
        public override string StudyName { get { return String.Format("{0}({1},{2},{3})", Label, mConvPeriods, mBasePeriods, mLeadSpanBPeriods); } }
        /// <summary>
        /// Gets the summary information for this study.
        /// </summary>
        /// <param name="time">The date and time where the mouse is hovering. DateTime.MaxValue represents no particular point in time (i.e. displaying the label).</param>
        protected override Summary GetSummary(DateTime time) {
            if (!DisplaySummary)
                return Summary.Empty;
            // No span A points means nothing has been computed yet, so only the study name is
            // shown and the per-line lookups below are never reached.
            if (mData.Count == 0)
                return new Summary(SummaryIcon.Line, StudyName);
            // Find the points 
            var ds = BarData;
            HighLowAvg.HLAValue convValue = null;
            HighLowAvg.HLAValue baseValue = null;
            HighLowAvg.HLAValue leadBValue = null;
            LeadSpanAValue leadAValue = null;
            IBarDataPoint cv = null;
            if (time != DateTime.MaxValue) { // nearest point
                convValue = mConv.Data.GetNearestItem(time) as HighLowAvg.HLAValue;
                baseValue = mBase.Data.GetNearestItem(time) as HighLowAvg.HLAValue;
                var idx = ds.IndexOf(time);
                // A time not found in the bar series is treated as lying past the end and falls
                // back to the last bar; when the series is empty this gives -1, which the range
                // check below rejects.
                if (idx < 0) {    // past eof
                    idx = ds.Count - 1;
                } else {  // bp ahead
                    // The lagging close line is drawn shifted back by the base periods, so the
                    // close shown under the mouse is the bar that many periods ahead, clamped to
                    // the last bar. With 26 base periods and the mouse on bar 100 of 110, bar 109
                    // is used.
                    idx = Math.Min(idx + mBasePeriods, ds.Count - 1);
                }
                if (idx >= 0 && idx < ds.Count) {
                    cv = ds[idx];
                }
                // Find the lead spans
                var ts = Chart.GetTimeScale();
                // The lead spans are plotted shifted forward by the base periods, so the hovered
                // bar's time index is moved back by that many slots before looking up span A and
                // span B; the hovered time can lie past the last bar, which is why the time scale
                // is used rather than the bar series.
                var tidx = (int)Math.Round(ts.GetTimeIndex(time), 0) - mBasePeriods;
                var timeB = ts.GetIndexTime(tidx);
                leadBValue = mLeadB.Data.GetNearestItem(timeB) as HighLowAvg.HLAValue;
                leadAValue = mData.GetNearestItem(timeB);
            } else { // latest point
                // This relies on the conversion and base series being non-empty whenever mData has
                // points, which holds because every span A point is built from a conversion point.
                convValue = mConv.Data[mConv.Data.Count-1] as HighLowAvg.HLAValue;
                baseValue = mBase.Data[mBase.Data.Count - 1] as HighLowAvg.HLAValue;
                cv = ds[ds.Count - 1];
            }
            List<String> values = new List<String>();
            if (DisplayConvSummary) {
                var convVal = convValue != null ? GetFormattedPrice(convValue.Average) : "";
                values.Add("Conv: " + convVal);
            }
            if (DisplayBaseSummary) {
                var baseVal = baseValue != null ? GetFormattedPrice(baseValue.Average) : "";
                values.Add("Base: " + baseVal);
            }
            if (DisplayCloseSummary) {
                var curVal = cv != null ? GetFormattedPrice(cv.Close) : "";
                values.Add("C: " + curVal);
            }
            if (DisplayLeadBSummary) {
                var leadBVal = leadBValue != null ? GetFormattedPrice(leadBValue.Average) : "";
                values.Add("LeadB: " + leadBVal);
            }
            if (DisplayLeadASummary) {
                var leadAVal = leadAValue != null ? GetFormattedPrice(leadAValue.LeadingA) : "";
                values.Add("LeadA: " + leadAVal);
            }
            if (values.Count > 0)
                return new Summary(SummaryIcon.Line, StudyName + " " + string.Join(" ", values));
            return new Summary(SummaryIcon.Line, StudyName);
        }
        private DataField mLeadADataField =
            new DataField<LeadSpanAValue, double>("LEADSPANA", v => v.LeadingA, true);
        /// <see cref="Study.DefaultPosition"/>
        public override StudyPosition DefaultPosition { get { return StudyPosition.Overlay; } }
        /// <see cref="Study.CreateValueScale"/>
        public override IValueScale CreateValueScale() { throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies."); }
        /// <see cref="Study.GetScaleValueRange"/>
        public override Range<double> GetScaleValueRange(TimeRange range) {
            var r = new Range<double>();
            if (mConv != null) {
                // Only the conversion line is null checked, because all three averages are always
                // created together.
                foreach (HighLowAvg.HLAValue v in mConv.Data.GetPointsBetween(range)) {
                    r = r.Expanded(v.Average);
                }
                foreach (HighLowAvg.HLAValue v in mBase.Data.GetPointsBetween(range)) {
                    r = r.Expanded(v.Average);
                }
                foreach (HighLowAvg.HLAValue v in mLeadB.Data.GetPointsBetween(range)) {
                    r = r.Expanded(v.Average);
                }
                foreach (var v in mData.PointsBetween(range)) {
                    r = r.Expanded(v.LeadingA);
                }
            }
            return r;
        }
        /// <see cref="Study.GetTimeRange"/>
        public override TimeRange GetTimeRange() {
            var dataRange = mData.SeriesTimeRange;
            var leadSpanBRange = mLeadB.Data.TimeRange;
            var baseRange = mBase.Data.TimeRange;
            var convRange = mConv.Data.TimeRange;
            // The range is the overlap of all four computed series, so it starts where the slowest
            // average, normally lead span B, first has a value.
            var range = dataRange.Intersect(leadSpanBRange);
            range = range.Intersect(baseRange);
            range = range.Intersect(convRange);
            var timeRange = new TimeRange(range.StartTime, range.EndTime);
            try {
                // Leading span B has been displaced by the base periods, so we need to edit them out of the range.
                var start = Chart.GetTimeScale().GetTimeIndex(range.StartTime);
                var end = Chart.GetTimeScale().GetTimeIndex(range.EndTime);
                var startTime = Chart.GetTimeScale().GetIndexTime(start - this.mBasePeriods);
                var endTime = Chart.GetTimeScale().GetIndexTime(end - this.mBasePeriods);
                timeRange = new TimeRange(startTime, endTime);
            } catch (Exception e) {
                Tracing.ErrorTrace("IchimokuCloudStudy.GetTimRange(), Error adjusting range: {0}", e);
            }
            // An empty range falls back to the whole bar series, but only once there are more bars
            // than the lead span B periods; otherwise the empty range is returned as is.
            if (timeRange.IsEmpty) {
                if (BarData.Count > this.mLeadSpanBPeriods) {
                    return BarData.SeriesTimeRange;
                }
            }
            return timeRange;
        }
        /// <summary>
        /// Gets the number of intervals prior to the mouse being hit before the study will be hit tested.
        /// </summary>
        public override Int32 PreceedingIntervals { get { return mLeadSpanBPeriods + mBasePeriods; } }
        /// <see cref="Study.OnUpdateStudy"/>
        protected override void OnUpdateStudy() {
            // The averages are created lazily on the first update; after that only new bars are
            // folded in through Update.
            if (mConv == null) {
                var provider = BarDataProvider;
                mConv = new HighLowAvg(provider, provider.DataDefinition["HIGH"], provider.DataDefinition["LOW"], mConvPeriods);
                mBase = new HighLowAvg(provider, provider.DataDefinition["HIGH"], provider.DataDefinition["LOW"], mBasePeriods);
                mLeadB = new HighLowAvg(provider, provider.DataDefinition["HIGH"], provider.DataDefinition["LOW"], mLeadSpanBPeriods);
                // Span A is derived from the conversion and base lines, so both must be recomputed
                // before ComputeStudy runs.
                mData.Clear();
                mConv.ReCompute();
                mBase.ReCompute();
                mLeadB.ReCompute();
                ComputeStudy(null);
            } else {
                // The last stored point's DataIndex is where an incremental pass resumes. That
                // point is computed again and added a second time, so AddDataPoint is expected to
                // replace an entry with the same time.
                var startpt = mData.GetLastItem();
                mConv.Update();
                mBase.Update();
                mLeadB.Update();
                ComputeStudy(startpt);
            }
        }
        /// <see cref="Study.OnRecomputeStudy"/>
        protected override void OnRecomputeStudy() {
            // A full recompute rebuilds every average from scratch so that changed period settings
            // take effect; the period setters call this only when the value really changes.
            var provider = BarDataProvider;
            mConv = new HighLowAvg(provider, provider.DataDefinition["HIGH"], provider.DataDefinition["LOW"], mConvPeriods);
            mBase = new HighLowAvg(provider, provider.DataDefinition["HIGH"], provider.DataDefinition["LOW"], mBasePeriods);
            mLeadB = new HighLowAvg(provider, provider.DataDefinition["HIGH"], provider.DataDefinition["LOW"], mLeadSpanBPeriods);
            mData.Clear();
            mConv.ReCompute();
            mBase.ReCompute();
            mLeadB.ReCompute();
            ComputeStudy(null);
        }
        /// <see cref="Study.Paint"/>
        public override void Paint(PaintArgs p) {
            // draw the study
            DrawChartPlot(p);
        }
        /// <see cref="Study.OnResetStudy"/>
        protected override void OnResetStudy() {
            mData.Clear();
        }
        /// <see cref="IConfigurable.ObjectName"/>
        public string ObjectName { get { return StudyName; } }
        /// <see cref="IConfigurable.ObjectId"/>
        public string ObjectId { get { return Id; } }
        /// <see cref="IConfigurable.Category"/>
        public string Category { get { return Panel.Category; } }
        /// <see cref="IConfigurable.ConfigCategory"/>
        public IConfigCategory ConfigCategory => new SimpleConfigCategory(UniqueId, StudyName);
        /// <see cref="IConfigurable2.FilterProperty"/>
        public bool FilterProperty(string propertyname) {
            return IsPropertyFiltered(propertyname);
        }
        /// <see cref="IConfigurable2.IsEnabled"/>
        public bool IsEnabled(string propertyname) {
            // The individual summary toggles are enabled only while the master summary switch is
            // on.
            if (propertyname == "DisplayConvSummary" ||
                propertyname == "DisplayBaseSummary" ||
                propertyname == "DisplayCloseSummary" ||
                propertyname == "DisplayLeadASummary" ||
                propertyname == "DisplayLeadBSummary")
                return DisplaySummary;
            return IsPropertyEnabled(propertyname);
        }
        /// <summary>
        /// Draws the chart plot for this study.
        /// </summary>
        /// <param name="p">Graphics information for this paint action.</param>
        private void DrawChartPlot(PaintArgs p) {
            // The hit cache is cleared only on buffered paints, so hit results from the last full
            // render remain valid for overlay repaints.
            if (p.IsBuffered)
                ClearHitCache();
            if (p.PlotRange.IsEmpty || mData.Count == 0)
                return;
            // The graphics state is saved before drawing and restored in finally, so a render
            // failure cannot leave a changed state for the next study.
            var state = p.Graphics.Save();
            var ds = BarData;
            try {
                using (new DisposableCollection()) {
                    var convPen = p.GC.GetPen(mConvLineColor, mConvLineThickness);
                    var basePen = p.GC.GetPen(mBaseLineColor, mBaseLineThickness);
                    var kijPen = p.GC.GetPen(mLagSpanLineColor, mLagSpanLineThickness);
                    var spanAPen = p.GC.GetPen(mLeadSpanALineColor, 1);
                    var spanBPen = p.GC.GetPen(mLeadSpanBLineColor, 1);
                    // The cloud is filled first so the lines drawn after it sit on top. The spans
                    // are shifted forward by the base periods, and 38 is passed as the fill
                    // setting.
                    this.DrawRibbonPlot(p, 1, mLeadSpanALineColor, mLeadSpanBLineColor, mLeadSpanBLineColor, mLeadSpanALineColor, 38, mData, mLeadADataField, mLeadB.Data, mLeadB.DataDefinition["AVG"], mBasePeriods);
                    this.DrawLinePlot(p, spanAPen, mData, mLeadADataField, mBasePeriods);
                    this.DrawLinePlot(p, spanBPen, mLeadB.Data, mLeadB.DataDefinition["AVG"], mBasePeriods);
                    this.DrawLinePlot(p, convPen, mConv.Data, mConv.DataDefinition.PrimaryField);
                    this.DrawLinePlot(p, basePen, mBase.Data, mBase.DataDefinition.PrimaryField);
                    // The lagging line is the bar series' primary field shifted back by the base
                    // periods.
                    this.DrawLinePlot(p, kijPen, ds, ds.DataDefinition.PrimaryField, -1 * mBasePeriods);
                }
            } catch (Exception e) {
                Tracing.ErrorTrace("BollingerBandWidth.DrawChartPlot(), Render failed. {0}", e);
            } finally {
                p.Graphics.Restore(state);
            }
        }
        /// <summary>
        /// Computes the leading span A values of the study.
        /// </summary>
        private void ComputeStudy(LeadSpanAValue startpt) {
            var startidx = 0;
            if (startpt != null) {
                startidx = startpt.DataIndex;
            }
            var bds = BarData;
            if (mConv == null || mBase == null || bds.Count == 0)
                return;
            // BeginUpdate and EndUpdate wrap the whole pass, and EndUpdate sits in finally so the
            // series is closed even when a computation error is logged.
            mData.BeginUpdate();
            try {
                var lineConv = mConv.Data;
                var lineBase = mBase.Data;
                var count = lineConv.Count;
                // i indexes the conversion series, and the base value is matched by time rather
                // than by index, because the two averages can start at different bars when their
                // periods differ.
                for (var i = startidx; i < count; ++i) {
                    var convVal = (HighLowAvg.HLAValue)lineConv[i];
                    var srcBase = lineBase[convVal.Time] as HighLowAvg.HLAValue;
                    // Times with no base value yet are skipped, so span A begins only once both
                    // lines exist.
                    if (srcBase == null) {   // not avail yet
                        continue;
                    }
                    // Span A is the midpoint of the conversion and base lines; for example,
                    // conversion 101.0 and base 99.0 give 100.0.
                    var leadA = (convVal.Average + srcBase.Average) / 2.0; // leading span A
                    // The conversion index is stored with each point so an update can resume from
                    // it.
                    mData.AddDataPoint(new LeadSpanAValue(convVal.Time, leadA, i));
                }
            } catch (Exception e) {
                Tracing.ErrorTrace("IchimokuCloudStudy.ComputeStudy(), Computation failed. {0}", e);
            } finally {
                mData.EndUpdate();
            }
        }
    }
}
