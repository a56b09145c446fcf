/*
 * Plots a smoothed linear regression line of the chosen bar price with bands a set number of
 * standard errors above and below it, overlaid on the price chart. The work is a chain of
 * computations: a BarLinearRegression over the bar data, and two simple moving averages over its
 * "a" and "STDERR" fields. ComputeStudy copies those two averages, index by index, into BANDValue
 * points in mData. The chain is built on the first update and after any change to price type,
 * periods or smoothing. Later updates advance all three computations before mData is extended. The
 * band width multiplier is applied only when summarising and drawing, so changing it needs no
 * recomputation.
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
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
    [Study("STDERR", "Standard Error Bands (STDERR)", StudyType.Overlay, StudyCategory.Overlay,
           Description = "Plot of a standard error levels above and below a linear regression plot.", Enabled = true)]
    [Configurable("Standard Error Bands", "Plot of a standard error levels above and below a linear regression plot.", UserDefaults = true)]
    internal class StandardErrorBandsStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        #region Data
        /// <summary>
        /// One smoothed point. LREG is the smoothed regression "a" value and StdErr is the smoothed
        /// standard error before the multiplier is applied. DataIndex is the index in the smoothing
        /// average's data, which ComputeStudy uses to resume.
        /// </summary>
        public class BANDValue : IDataPointValue, IDataSourceValue
        {
            private readonly DateTime mTime;
            public readonly double LREG;
            public readonly double StdErr;
            public readonly int DataIndex;

            public BANDValue(DateTime time, double lreg, double stderr, int idx)
            {
                mTime = time;
                LREG = lreg;
                StdErr = stderr;
                DataIndex = idx;
            }

            public double Value
            { get { return LREG; } }

            public DateTime Time
            { get { return mTime; } }
            /// <summary>
            /// The data source view hands out the whole point, so the LREG and STDERR field getters
            /// can both be applied to it.
            /// </summary>
            object IDataSourceValue.Value
            { get { return this; } }
        }

        private MAPriceType mPriceType = MAPriceType.Closing;
        private int mPeriods = 21;
        private double mErrors = 2;
        private int mSmoothingPeriods = 3;
        private Color mLineColor = Color.CadetBlue;
        private int mLineThickness = 1;
        /// <summary>
        /// The regression and its two averages are built together and reset together. A null mREG
        /// means the chain must be rebuilt on the next OnUpdateStudy.
        /// </summary>
        private BarLinearRegression mREG = null;
        private MovingAverage mMA = null;
        private MovingAverage mERRMA = null;
        private DataSeries mData = new DataSeries();
        #endregion

        #region Config params

        #region Display Summary Params
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.",
                        CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display LREG Value", "Display the linear regression value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayLREGSummary { get; set; } = true;

        [PropertyConfig("Display Band Values", "Display the band values.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayBandSummary { get; set; } = true;
        #endregion
        #endregion

        #region Constructors
        static StandardErrorBandsStudy()
        {
            // Registers two fields on the shared definition, LREG read from BANDValue.LREG and
            // STDERR read from BANDValue.StdErr, both formatted to two decimals. DrawChartPlot
            // looks them up by these names.
            DataDef = new DataDefinition("STDERR", typeof(BANDValue));
            DataDef.AddDataField(new DataField<BANDValue, double>("LREG", v => v.LREG, true, "{0:N2}", true, true));
            DataDef.AddDataField(new DataField<BANDValue, double>("STDERR", v => v.StdErr, false, "{0:N2}", true, true));
        }

        public StandardErrorBandsStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID) :
            base(chart, interval, market, restoreID, "STDERR")
        {
            // Relays every change of mData to this study's own DataSourceUpdated subscribers.
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }
        #endregion

        #region Data events
        void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            // Exceptions thrown by subscribers are logged and swallowed, so they do not abort the
            // data update that raised the event.
            if (DataSourceUpdated != null)
            {
                try
                { DataSourceUpdated(this, e); }
                catch (Exception ex)
                { Tracing.ErrorTrace("StandardErrorBandsStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex); }
            }
        }
        #endregion

        #region IConfigurable implementation
        #region Config Param UI Properties
        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize { get { return BarInterval; } set { BarInterval = value; } }

        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("STDERR"),DefaultOverridable(false)]
        public string Label
        {
            get { return CustomLabel; }
            set
            {
                // Only an empty string falls back to the default label; null is stored as given.
                if (value == string.Empty) value = "STDERR";
                CustomLabel = value;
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
                
                // A new price type changes the regression input. Nulling mREG makes the next
                // OnUpdateStudy rebuild the whole chain even if it runs before a recompute.
                var recompute = mPriceType != value;
                mPriceType = value;
                if (recompute)
                {
                    mREG = null;
                    RecomputeStudy();
                }

            }
        }
        [PropertyConfig("Periods", "The number of periods to use in computing the linear regression.", MinValue = 2, MaxValue = 10000)]
        [DefaultValue(21)]
        public int Periods
        {
            get { return mPeriods; }
            set
            {                
                var recompute = mPeriods != value;
                mPeriods = value;

                if (recompute)
                {
                    // The regression depends on the period count, so the chain is discarded and
                    // rebuilt on a change, and the config change is reported on every set.
                    mREG = null;
                    RecomputeStudy();
                }
                OnConfigChanged();
            }
        }

        [PropertyConfig("Smoothing Periods", "The number of periods to smooth the linear regression.", MinValue = 0, MaxValue = 10000)]
        [DefaultValue(3)]
        public int SmoothingPeriods
        {
            get { return mSmoothingPeriods; }
            set
            {
                var recompute = mSmoothingPeriods != value;
                mSmoothingPeriods = value;
                if (recompute)
                {
                    // Smoothing values below 1 are treated as 1 when the averages are built, so 0
                    // means no smoothing. A change still discards the chain so the new length
                    // takes effect.
                    mREG = null;
                    RecomputeStudy();
                }
                OnConfigChanged();
            }
        }

        [PropertyConfig("Std Errors", "The number of standard errors between the bands and the linear regression line.",
                        MinValue = 0, MaxValue = 20, ValueIncrement = 0.25, DisplayDecimals = 2)]
        [DefaultValue(2.0)]
        public double StdErrors
        {
            get { return mErrors; }
            set
            {
                // No recompute is needed because stored points keep the raw standard error, and
                // the multiplier is applied at summary and draw time.
                mErrors = value; OnConfigChanged();
            }
        }

        [PropertyConfig("Line Color", "The color to the lines of this study.")]
        [DefaultValue(typeof(Color), "CadetBlue")]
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

            if (mData.Count == 0)
                return new Summary(SummaryIcon.Line, StudyName, LineColor);

            // DateTime.MaxValue means no specific time, and in that case the latest point is
            // summarised.
            BANDValue val = null;
            if (time != DateTime.MaxValue)
            {
                val = mData.GetNearestItem(time) as BANDValue;
            }
            else
            {
                val = mData.GetLastItem() as BANDValue;
            }
            // Values are listed lower band, regression, upper band. For example, LREG 100, StdErr
            // 1.5 and 2 errors show 97 - 100 - 103, with either part omitted when its display flag
            // is off.
            var displayvalues = new List<string>();
            // add band values
            if (DisplayBandSummary) displayvalues.Add(GetFormattedPrice(val.LREG - mErrors * val.StdErr));
            // add linear zc value
            if (DisplayLREGSummary) displayvalues.Add(GetFormattedPrice(val.LREG));
            // add band value
            if (DisplayBandSummary) displayvalues.Add(GetFormattedPrice(val.LREG + mErrors * val.StdErr));

            if (displayvalues.Count > 0)
                return new Summary(SummaryIcon.Line, StudyName + " " + string.Join(" - ", displayvalues), LineColor );
            else
                return new Summary(SummaryIcon.Line, StudyName, LineColor);            
        }

        public override StudyPosition DefaultPosition
        {
            get
            {
                return StudyPosition.Overlay;
            }
        }

        public override IValueScale CreateValueScale()
        {
            // An overlay draws on the price panel's scale, so it never creates a scale of its own,
            // and GetScaleValueRange accordingly reports an empty range.
            throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies."); ;
        }
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
             return Range<double>.Empty;
        }

        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        public override int PreceedingIntervals
        {
            // The regression needs mPeriods bars and the smoothing needs mSmoothingPeriods more on
            // top of that, so the defaults ask for 24 bars of history.
            get { return mPeriods + mSmoothingPeriods; }
        }

       

        protected override void OnUpdateStudy()
        {


            // On the first update, or after a setting or reset cleared the chain, the regression
            // and both averages are created and fully recomputed. The regression is recomputed
            // first because both averages read its output.
            if (mREG == null)
            {
                // create regression computation
                BarDataProvider provider = BarDataProvider;
                mREG = new BarLinearRegression(provider, mPriceType, mPeriods);
                // create smoothing computation
                mMA = new MovingAverage(mREG, mREG.DataDefinition["a"], MAType.SMA, mSmoothingPeriods < 1 ? 1 : mSmoothingPeriods);
                // create stderr computation
                mERRMA = new MovingAverage(mREG, mREG.DataDefinition["STDERR"], MAType.SMA, mSmoothingPeriods < 1 ? 1 : mSmoothingPeriods);
                // recompute regression
                mREG.ReCompute();
                mMA.ReCompute();
                mERRMA.ReCompute();
            }
            else
            {
                // update regression
                mREG.Update();
                mMA.Update();
                mERRMA.Update();
            }
            // update study
            if (mData.Count == 0)
            {
                ComputeStudy(null);
            }
            else
            {
                var lastpt = mData.GetLastItem() as BANDValue;
                ComputeStudy(lastpt);
            }
        }
        protected override void OnRecomputeStudy()
        {
            BarDataProvider provider = BarDataProvider;
            // Always builds a fresh chain, whatever mREG currently holds, so a recompute picks up
            // every current setting.
            mREG = new BarLinearRegression(provider, mPriceType, mPeriods);
            // create smoothing computation
            mMA = new MovingAverage(mREG, mREG.DataDefinition["a"], MAType.SMA, mSmoothingPeriods < 1 ? 1 : mSmoothingPeriods);
            // create stderr computation
            mERRMA = new MovingAverage(mREG, mREG.DataDefinition["STDERR"], MAType.SMA, mSmoothingPeriods < 1 ? 1 : mSmoothingPeriods);
            // recompute regression
            mREG.ReCompute();
            mMA.ReCompute();
            mERRMA.ReCompute();

            ComputeStudy(null);
        }

        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        protected override void OnResetStudy()
        {            
                        
            // Clears stored points, then resets and drops all three computations so the next
            // update starts from a new chain.
            mData.Clear();
            if (mREG != null)
            {
                mREG.Reset();
                mMA.Reset();
                mERRMA.Reset();
                mREG = null;
                mMA = null;
                mERRMA = null;
            }
           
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
            get
            {
                // Each study gets its own category, identified by its unique id and current name,
                // rather than sharing the panel's category.
                return new SimpleConfigCategory(UniqueId, StudyName);
            }
        }
        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        public bool IsEnabled(string propertyname)
        {
            switch (propertyname)
            {
                case "DisplayLREGSummary":
                case "DisplayBandSummary":
                    return this.DisplaySummary;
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
        #endregion

        #region Study drawing methods
        private void DrawChartPlot(PaintArgs p)
        {
            if (p.IsBuffered) ClearHitCache();

            // Nothing is drawn until the regression exists and has produced data.
            if (p.PlotRange.IsEmpty || mREG == null || mREG.Data.Count == 0)
                return;

            // The graphics state is saved and restored in finally, so drawing changes do not carry
            // over to the rest of the chart, even after a render error.
            var lastgs = p.Graphics.Save();
            try
            {
                using (var disposer = new DisposableCollection()) // disposes all pens etc on exit
                {
                    var pen1 = new Pen(mLineColor, mLineThickness);
                    pen1.EndCap = LineCap.Round;
                    disposer.Add(pen1);
                    // The second pen matches the first in colour and thickness but is dashed. Both
                    // pens are passed to DrawBandPlot together with the two field definitions and
                    // the error multiplier.
                    var pen2 = new Pen(mLineColor, mLineThickness);
                    pen2.EndCap = LineCap.Round;
                    pen2.DashStyle = DashStyle.Dash;
                    disposer.Add(pen2);
                    this.DrawBandPlot(p, pen1, pen2, mData, DataDefinition["LREG"], DataDefinition["STDERR"], mErrors);
                }             
            }
            catch (Exception ex)
            { Tracing.ErrorTrace("StandardErrorBandsStudy.DrawChartPlot(), Exception during rendering: {0}", ex.ToString()); }
            finally
            {
                p.Graphics.Restore(lastgs);
            }
        }
        #endregion

        #region Compute Study
        private void ComputeStudy(BANDValue startpt)
        {
            // Without smoothed data there is nothing to copy, which also covers the period before
            // the chain has been built.
            if (mMA == null || mMA.Data.Count == 0)
                return;

            int startidx = 0;

            if (startpt != null)
                startidx = startpt.DataIndex;

            mData.BeginUpdate();
            try
            {
                // Iterates the smoothed regression and reads the same index from the error
                // average. This relies on both averages being built over the same regression with
                // the same smoothing length, so that their points line up index for index.
                for (int idx = startidx; idx < mMA.Data.Count; idx++)
                {
                    var ma = mMA.Data[idx] as MovingAverage.MAValue;
                    var err = mERRMA.Data[idx] as MovingAverage.MAValue;
                    mData.AddDataPoint(new BANDValue(ma.Time, ma.MA, err.MA, idx));
                }
            }
            catch (Exception e)
            { Tracing.ErrorTrace("StandardErrorBandsStudy.ComputeStudy(), Computation failed. {0}", e); }
            finally
            {
                mData.EndUpdate();
            }
        }
        #endregion
    }
}
