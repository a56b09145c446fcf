/*
 * Computes and draws a Percentage Price Oscillator in its own chart panel, using a chain of
 * computations fed by the bar data. Two closing-price EMAs, using the smaller and the larger of
 * the two period settings, feed a percent difference that is written into mData as the PPO line.
 * An EMA of that difference is the signal line, and the PPO minus the signal is the histogram.
 * OnUpdateStudy builds the chain once and then updates it stage by stage, while OnRecomputeStudy
 * rebuilds it. The three series are exposed through IDataProvider as one combined source and also
 * drive the summaries, the value scale and painting.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.DataProvider.Specialized;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;

// Default
// 12 Periods (x) - 26 Periods (x)  =  Percentage Price Oscillator. Plotted as a bar
// 9 Day EMA of PPO = Signal Line
// Histogram = PPO - PPO Signal Line

namespace DALLEDEX.T4Chart.Studies
{
    [DALLEDEX.T4Grid.Configuration.Configurable("Percentage Price Oscillator Study", "Displays a percentage difference of two EMAs that shows a future's momentum and direction.", UserDefaults = true)]
    [Study("PPO", "Percentage Price Oscillator", StudyType.Indicator, StudyCategory.Oscillator, Description = "Percentage difference of two EMAs that shows a future's momentum and direction.", Enabled = true)]
    class PercentagePriceOscillatorStudy : Study, DALLEDEX.T4Grid.Configuration.IConfigurable2, IDataProvider
    {
        #region Members
        /// <summary>
        /// The two periods need not be ordered, because both build paths take Math.Min and Math.Max
        /// of them; 26 and 12 give the same EMAs as 12 and 26.
        /// </summary>
        int mPeriods1 = 12;
        int mPeriods2 = 26;
        /// <summary>
        /// Also added to PreceedingIntervals, so it widens the history the study asks for.
        /// </summary>
        int mSignalLinePeriods = 9;                                                 // Number of Periods 
        Color mPPOLineColor = Color.Black;
        int mPPOLineThickness = 2;
        Color mSignalLineColor = Color.LightGreen;
        int mSignalLineThickness = 1;
        /// <summary>
        /// The histogram bars are filled with this color, and their outline is the same color
        /// darkened by 10.
        /// </summary>
        Color mHistogramColor = Color.LightGreen;

        /// <summary>
        /// These flags change only what is painted and which series count toward the value range;
        /// their setters neither recompute nor raise a config change.
        /// </summary>
        bool mShowPPOLine = true;
        bool mShowSignalLine = true;
        bool mShowHistogram = true;

        /// <summary>
        /// Null until the chain is first built; a null mEMA1 is what OnUpdateStudy, OnResetStudy
        /// and DrawChartPlot test to see whether the chain exists.
        /// </summary>
        BarMovingAverage mEMA1 = null;
        BarMovingAverage mEMA2 = null;
        /// <summary>
        /// Built with mData as its output series, so the percent-difference results land in mData,
        /// which summaries, range and time-range code read.
        /// </summary>
        Difference mPctDiff = null;
        /// <summary>
        /// Created once and kept across rebuilds of the chain, so the event subscription made in
        /// the constructor stays valid after a recompute.
        /// </summary>
        DataSeries mData = new DataSeries();
        /// <summary>
        /// Signal line: an EMA over the DIFF field of mPctDiff, using mSignalLinePeriods.
        /// </summary>
        DALLEDEX.T4Chart.Studies.Computations.EMA mPPOEMA = null;
        /// <summary>
        /// Histogram: a plain difference between the PPO DIFF field and the signal EMA field.
        /// </summary>
        Difference mPPOSigDiff = null;
        /// <summary>
        /// Stays null until BuildCombinedDataSource runs, so DataDefinition and Data depend on the
        /// study having been updated or recomputed first.
        /// </summary>
        CombinedDataSource mCombinedDS = null;
        #endregion

        /// <summary>
        /// When false, GetSummaries returns nothing and IsEnabled disables the four dependent
        /// summary options below.
        /// </summary>
        [DALLEDEX.T4Grid.Configuration.PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("Arrange Vertically", "Whether to display the summaries vertically or on a single line.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool ArrangeSummariesVertically { get; set; } = true;

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("Display Difference Value", "Display the difference value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayDiffSummary { get; set; } = true;

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("Display Signal Value", "Display the signal value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySignalSummary { get; set; } = true;

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("Display Signal Difference Value", "Display the signal difference value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySigDiffSummary { get; set; } = true;

        #region Public
        // Constructors
        public PercentagePriceOscillatorStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, "PPO")
        {
            // Relays every mData update to this study's own DataSourceUpdated subscribers.
            this.mData.DataSourceUpdated += (sender, e) => this.OnDataSourceUpdated(e);
        }
        #endregion


        /// <summary>
        /// Forwards a series update to subscribers, catching and tracing any handler exception so
        /// it does not propagate back into the series update.
        /// </summary>
        void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            if (this.DataSourceUpdated != null)
            {
                try
                {
                    this.DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("PercentagePriceOscillatorStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }

        #region Properties
        /// <summary>
        /// Thin pass-through to the base BarInterval; Restorable = false keeps it out of restored
        /// settings.
        /// </summary>
        [RequiresRole(UserRole.Standard)]
        [DALLEDEX.T4Grid.Configuration.PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize
        {
            get { return BarInterval; }
            set { BarInterval = value; }
        }

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("Custom Label", "Custom label for this study.")]
        [DefaultValue("PPO")]
        [DefaultOverridable(false)]
        public string Label
        {
            get
            {
                return CustomLabel;
            }
            set
            {
                // An empty label falls back to "PPO". A null value does not match String.Empty and
                // is stored as given.
                if (value == String.Empty)
                {
                    value = "PPO";
                }
                CustomLabel = value;
                // Of the setters in this class, only Label raises a config change.
                OnConfigChanged();
            }
        }

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("EMA 1 Periods", "The number of periods to use in computing the first moving average.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(12)]
        public int MAPeriods1
        {
            get
            {
                return mPeriods1;
            }
            set
            {
                // The chain is rebuilt only when the value really changes, so assigning the
                // current value, for example while restoring settings, costs nothing.
                bool recalc = mPeriods1 != value;
                mPeriods1 = value;

                if (recalc)
                {
                    RecomputeStudy();
                }
            }
        }

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("EMA 2 Periods", "The number of periods to use in computing the second moving average.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(26)]
        public int MAPeriods2
        {
            get
            {
                return mPeriods2;
            }
            set
            {
                // Same rule as MAPeriods1: a change triggers RecomputeStudy, and an equal value
                // does nothing.
                bool recalc = mPeriods2 != value;
                mPeriods2 = value;

                if (recalc)
                {
                    RecomputeStudy();
                }
            }
        }

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("Signal Line Periods", "The number of periods to use in computing the signal line.", MinValue = 1, MaxValue = 10000)]
        [DefaultValue(9)]
        public int SignalLinePeriods
        {
            get
            {
                return mSignalLinePeriods;
            }
            set
            {
                // Same rule for the signal period, which rebuilds the whole chain, not just the
                // signal EMA.
                bool recalc = mSignalLinePeriods != value;
                mSignalLinePeriods = value;

                if (recalc)
                {
                    RecomputeStudy();
                }
            }
        }

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("Show PPo Line", "Whether the PPO line should be displayed or not.")]
        [DefaultValue(true)]
        public bool ShowPPOLine
        {
            get
            {
                return mShowPPOLine;
            }
            set
            {
                mShowPPOLine = value;
            }
        }

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("PPO Line Color", "The color to draw the PPO line.")]
        [DefaultValue(typeof(Color), "Black")]
        public Color PPOLineColor
        {
            get
            {
                return mPPOLineColor;
            }
            set
            {
                mPPOLineColor = value;
            }
        }

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("PPO Line Thickness", "The thickness of the PPO line.", MinValue = 0, MaxValue = 7)]
        [DefaultValue(2)]
        public int PPOLineThickness
        {
            get
            {
                return mPPOLineThickness;
            }
            set
            {
                mPPOLineThickness = value;
            }
        }

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("Show Signal Line", "Whether the signal line should be displayed or not.")]
        [DefaultValue(true)]
        public bool ShowSignalLine
        {
            get
            {
                return mShowSignalLine;
            }
            set
            {
                mShowSignalLine = value;
            }
        }

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("Singal Line Color", "The color to draw the signal line.")]
        [DefaultValue(typeof(Color), "LightGreen")]
        public Color SignalLineColor
        {
            get
            {
                return mSignalLineColor;
            }
            set
            {
                mSignalLineColor = value;
            }
        }

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("Signal Line Thickness", "The thickness of the signal line.", MinValue = 0, MaxValue = 7)]
        [DefaultValue(1)]
        public int SignalLineThickness
        {
            get
            {
                return mSignalLineThickness;
            }
            set
            {
                mSignalLineThickness = value;
            }
        }

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("Show Histogram", "Whether the histogram should be displayed or not.")]
        [DefaultValue(true)]
        public bool ShowHistogram
        {
            get
            {
                return mShowHistogram;
            }
            set
            {
                mShowHistogram = value;
            }
        }

        [DALLEDEX.T4Grid.Configuration.PropertyConfig("Histogram Color", "The color to draw the histogram.")]
        [DefaultValue(typeof(Color), "LightGreen")]
        public Color HistogramColor
        {
            get
            {
                return mHistogramColor;
            }
            set
            {
                mHistogramColor = value;
            }
        }
        #endregion

        #region IChartElement
        /// <summary>
        /// The string form of the base UniqueId; ObjectId returns this too.
        /// </summary>
        public override string Id
        {
            get
            {
                return UniqueId.ToString();
            }
        }

        public override string StudyName
        {
            get
            {
                // With defaults this gives "PPO(12,26,9)". The periods appear in stored order, not
                // min/max order.
                return String.Format("{0}({1},{2},{3})", Label, mPeriods1, mPeriods2, mSignalLinePeriods);
            }
        }
        #endregion

        #region ChartElement
        /// <summary>
        /// Returns no lines when summaries are off and only the name line when there is no data.
        /// Otherwise it builds one vertical block or one joined line from the PPO point nearest the
        /// given time.
        /// </summary>
        public override List<Summary> GetSummaries(DateTime time, double? value, bool forceNoVertical)
        {
            List<Summary> results = new List<Summary>();

            if (!DisplaySummary)
            {
                return results;
            }
            else if (mData.Count == 0)
            {
                // With no data yet, only the study name is shown, with the PPO color.
                results.Add(new Summary(SummaryIcon.Line, StudyName, mPPOLineColor));
                return results;
            }
            else
            {
                // Get values
                Difference.DiffValue ppoValue = null;
                // DateTime.MaxValue is taken to mean the latest point rather than a time lookup.
                if (time != DateTime.MaxValue)
                {
                    ppoValue = mData.GetNearestItem(time) as Difference.DiffValue;
                }
                else
                {
                    ppoValue = mData.GetLastItem() as Difference.DiffValue;
                }
                // The signal and histogram values are looked up at the PPO point's own time.
                // Either cast can yield null, and each later format call then shows 0.
                DALLEDEX.T4Chart.Studies.Computations.EMA.EMAValue signalValue = mPPOEMA.Data[ppoValue.Time] as DALLEDEX.T4Chart.Studies.Computations.EMA.EMAValue;
                DALLEDEX.T4Chart.Studies.Computations.Difference.DiffValue histogramValue = mPPOSigDiff.Data[ppoValue.Time] as DALLEDEX.T4Chart.Studies.Computations.Difference.DiffValue;

                // The vertical layout is used only if the setting asks for it and the caller does
                // not force a single line.
                if (ArrangeSummariesVertically && !forceNoVertical)
                {
                    // The first vertical line carries just the name with no icon; each enabled
                    // value then gets its own line and icon (line, line, bar).
                    results.Add(new Summary(SummaryIcon.Empty, StudyName, mPPOLineColor));

                    if (DisplayDiffSummary)
                    {
                        results.Add(new Summary(SummaryIcon.Line, String.Format("Diff: {0:N2}", ppoValue.Difference), mPPOLineColor));
                    }
                    if (DisplaySignalSummary)
                    {
                        results.Add(new Summary(SummaryIcon.Line, String.Format("Sig: {0:N2}", signalValue != null ? signalValue.EMA : 0), mSignalLineColor));
                    }
                    if (DisplaySigDiffSummary)
                    {
                        results.Add(new Summary(SummaryIcon.Bar, String.Format("Delta: {0:N2}", histogramValue != null ? histogramValue.Difference : 0), mHistogramColor));
                    }
                }
                else
                {
                    // Joined form, for example "PPO(12,26,9) Diff: 1.23 Sig: 0.98 Delta: 0.25",
                    // with only the enabled parts included.
                    List<string> displaySummary = new List<string>();
                    if (DisplayDiffSummary)
                    {
                        displaySummary.Add(String.Format("Diff: {0:N2}", ppoValue.Difference));
                    }
                    if (DisplaySignalSummary)
                    {
                        displaySummary.Add(String.Format("Sig: {0:N2}", signalValue != null ? signalValue.EMA : 0));
                    }
                    if (DisplaySigDiffSummary)
                    {
                        displaySummary.Add(String.Format("Delta: {0:N2}", histogramValue != null ? histogramValue.Difference : 0));
                    }
                    if (displaySummary.Count > 0)
                    {
                        results.Add(new Summary(SummaryIcon.Line, StudyName + " " + String.Join(" ", displaySummary), mPPOLineColor));
                    }
                    else
                    {
                        // With every value option off, the single line is the study name alone.
                        results.Add(new Summary(SummaryIcon.Line, StudyName, mPPOLineColor));
                    }
                }

                return results;
            }
        }

        /// <summary>
        /// Draws below the price chart in its own panel rather than over prices.
        /// </summary>
        public override StudyPosition DefaultPosition
        {
            get
            {
                return StudyPosition.Separate;
            }
        }
        public override IValueScale CreateValueScale()
        {
            ValueScaleOptions options = new ValueScaleOptions();
            var result = new ValueScale(Panel, options);
            // Two decimals, matching the N2 format used in the summaries and data fields.
            result.Decimals = 2;
            return result;
        }

        /// <summary>
        /// Unions the value ranges of the visible series over the time range. For example, a PPO of
        /// -1..2 and a histogram of -0.5..0.7 give -1..2.
        /// </summary>
        public override DALLEDEX.T4Grid.Types.Range<double> GetScaleValueRange(TimeRange range)
        {
            DALLEDEX.T4Grid.Types.Range<double> result = DALLEDEX.T4Grid.Types.Range<double>.Empty;
            if (mShowPPOLine)
            {
                result = result.Expanded(mData.GetValueRange(range));
            }
            // The signal and histogram series count only if the computations exist and their Data
            // is a DataSeries; otherwise they are skipped.
            if (mShowSignalLine && mPPOEMA != null && mPPOEMA.Data is DataSeries)
            {
                result = result.Expanded(((DataSeries)mPPOEMA.Data).GetValueRange(range));
            }
            if (mShowHistogram && mPPOSigDiff != null && mPPOSigDiff.Data is DataSeries)
            {
                result = result.Expanded(((DataSeries)mPPOSigDiff.Data).GetValueRange(range));
            }

            // If every series is hidden, the PPO range is used so the scale is not left empty.
            if (result.IsEmpty)
            {
                result = mData.GetValueRange(range);
            }
            return result;
        }

        /// <summary>
        /// The time span is that of the PPO series alone.
        /// </summary>
        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        public override int PreceedingIntervals
        {
            get
            {
                // The longer EMA needs its periods before the PPO has values, and the signal EMA
                // needs more on top. With defaults this is Math.Max(12, 26) + 9 = 35.
                return Math.Max(mPeriods1, mPeriods2) + mSignalLinePeriods;
            }
        }

        /// <summary>
        /// The first call builds and fully computes the chain; later calls only call Update on each
        /// stage.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            if (mEMA1 == null)
            {
                var src = this.BarDataProvider;
                // The shorter period always goes to mEMA1 and the longer to mEMA2, whatever order
                // the settings hold.
                var min = Math.Min(this.mPeriods1, this.mPeriods2);
                var max = Math.Max(this.mPeriods1, this.mPeriods2);

                this.mEMA1 = new BarMovingAverage(src, MAType.EMA, MAPriceType.Closing, min);
                this.mEMA2 = new BarMovingAverage(src, MAType.EMA, MAPriceType.Closing, max);
                // The first build selects the EMA fields by the name "EMA", while OnRecomputeStudy
                // uses PrimaryField.
                this.mPctDiff = new Difference(this.mEMA1, this.mEMA1.DataDefinition["EMA"], this.mEMA2, this.mEMA2.DataDefinition["EMA"], Difference.DifferenceType.PercentDifference, mData);

                this.mPPOEMA = new Computations.EMA(this.mPctDiff, this.mPctDiff.DataDefinition["DIFF"], mSignalLinePeriods);
                this.mPPOSigDiff = new Difference(this.mPctDiff, this.mPctDiff.DataDefinition["DIFF"], this.mPPOEMA, this.mPPOEMA.DataDefinition["EMA"], Difference.DifferenceType.Difference);

                // The order matters: each stage reads the output of the ones before it, so
                // computing mPctDiff before both EMAs, or the signal before mPctDiff, would read
                // stale or empty input.
                this.mEMA1.ReCompute();
                this.mEMA2.ReCompute();
                this.mPctDiff.ReCompute();
                this.mPPOEMA.ReCompute();
                this.mPPOSigDiff.ReCompute();

                // Only built here on the first pass, so DataDefinition and Data become usable
                // after the first update.
                this.BuildCombinedDataSource();
            }
            else
            {
                // Incremental updates follow the same dependency order as the full computation.
                mEMA1.Update();
                mEMA2.Update();
                mPctDiff.Update();   // Populates the main mData series
                mPPOEMA.Update();
                mPPOSigDiff.Update();
            }
        }

        /// <summary>
        /// Replaces every stage with new objects built from the current periods, fully computes
        /// them in order and rebuilds the combined source. mData is reused as the output series.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            var src = this.BarDataProvider;
            var min = Math.Min(this.mPeriods1, this.mPeriods2);
            var max = Math.Max(this.mPeriods1, this.mPeriods2);

            this.mEMA1 = new BarMovingAverage(src, MAType.EMA, MAPriceType.Closing, min);
            this.mEMA2 = new BarMovingAverage(src, MAType.EMA, MAPriceType.Closing, max);
            // The EMA fields are selected with PrimaryField here, unlike the named "EMA" lookup in
            // OnUpdateStudy.
            this.mPctDiff = new Difference(this.mEMA1, this.mEMA1.DataDefinition.PrimaryField, this.mEMA2, this.mEMA2.DataDefinition.PrimaryField, Difference.DifferenceType.PercentDifference, mData);

            this.mPPOEMA = new Computations.EMA(this.mPctDiff, this.mPctDiff.DataDefinition["DIFF"], mSignalLinePeriods);
            this.mPPOSigDiff = new Difference(this.mPctDiff, this.mPctDiff.DataDefinition["DIFF"], this.mPPOEMA, this.mPPOEMA.DataDefinition["EMA"], Difference.DifferenceType.Difference);

            this.mEMA1.ReCompute();
            this.mEMA2.ReCompute();
            this.mPctDiff.ReCompute();
            this.mPPOEMA.ReCompute();
            this.mPPOSigDiff.ReCompute();

            // Must come after the new stages exist, because the combined source keeps references
            // to their Data; without it, Data and DataDefinition would expose the old chain.
            this.BuildCombinedDataSource();
        }

        /// <summary>
        /// Builds the combined data source that DataDefinition and Data read from.
        /// </summary>
        private void BuildCombinedDataSource()
        {
            // Three one-field definitions describe the exposed values as Diff, Sig and Delta, each
            // read from the value object and formatted with two decimals.
            DataDefinition ppodef = new DataDefinition("Difference", typeof(Difference.DiffValue));
            ppodef.AddDataField(new DataField<Difference.DiffValue, double>("Diff", val => val.Difference, isvisible: true, format: "{0:N2}"));
            DataDefinition emadef = new DataDefinition("Signal", typeof(DALLEDEX.T4Chart.Studies.Computations.EMA.EMAValue));
            emadef.AddDataField(new DataField<DALLEDEX.T4Chart.Studies.Computations.EMA.EMAValue, double>("Sig", val => val.EMA, isvisible: true, format: "{0:N2}"));
            DataDefinition diffdef = new DataDefinition("Delta", typeof(Difference.DiffValue));
            diffdef.AddDataField(new DataField<Difference.DiffValue, double>("Delta", val => val.Difference, isvisible: true, format: "{0:N2}"));

            // Each source is added under the same key as its field name, joining the PPO, signal
            // and histogram series into one provider.
            mCombinedDS = new CombinedDataSource("PPO");
            mCombinedDS.AddDataSource("Diff", this.mPctDiff.Data, ppodef);
            mCombinedDS.AddDataSource("Sig", this.mPPOEMA.Data, emadef);
            mCombinedDS.AddDataSource("Delta", this.mPPOSigDiff.Data, diffdef);
        }

        /// <summary>
        /// All drawing happens in DrawChartPlot.
        /// </summary>
        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }

        /// <summary>
        /// Clears the PPO series and resets every stage but keeps the objects, so the next
        /// OnUpdateStudy takes the Update path, not the full build.
        /// </summary>
        protected override void OnResetStudy()
        {
            mData.Clear();
            // Before the first build the stages are null, and only mData needs clearing.
            if (mEMA1 != null)
            {
                mEMA1.Reset();
                mEMA2.Reset();
                mPctDiff.Reset();
                mPPOEMA.Reset();
                mPPOSigDiff.Reset();
            }
        }
        #endregion

        #region IDataProvider
        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        /// <summary>
        /// Both members read mCombinedDS and so need the chain to have been built.
        /// </summary>
        public DataDefinition DataDefinition
        {
            get
            {
                return mCombinedDS.DataDefinition;
            }
        }

        public IDataSource Data
        {
            get { return mCombinedDS; }
        }

        #endregion

        #region IConfigurable
        public string ObjectName
        {
            get { return StudyName; }
        }

        public string ObjectId
        {
            get { return Id; }
        }

        /// <summary>
        /// Category and configuration category come from the owning panel.
        /// </summary>
        public string Category
        {
            get { return Panel.Category; }
        }

        public DALLEDEX.T4Grid.Configuration.IConfigCategory ConfigCategory
        {
            get { return Panel.ConfigCategory; }
        }

        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        /// <summary>
        /// Greys out the four summary options while DisplaySummary is off; every other property is
        /// decided by the base class.
        /// </summary>
        public bool IsEnabled(string propertyname)
        {
            if (propertyname == "ArrangeSummariesVertically" || 
                propertyname == "DisplayDiffSummary" || 
                propertyname == "DisplaySignalSummary" || 
                 propertyname == "DisplaySigDiffSummary")
            {
                return DisplaySummary;
            }

            return IsPropertyEnabled(propertyname);
        }
        #endregion

        /// <summary>
        /// Draws in layers: histogram first, then a dashed zero line, then the signal line, and the
        /// PPO line last so it sits on top.
        /// </summary>
        void DrawChartPlot(PaintArgs p)
        {
            if (p.IsBuffered)
            {
                // The hit cache is cleared only on buffered paints, before anything is drawn.
                ClearHitCache();
            }

            // At least two PPO points are needed to draw a line. This check runs before the
            // graphics state is saved, so an early return needs no restore.
            if (p.PlotRange.IsEmpty || mEMA1 == null || mData.Count < 2)
            {
                return;
            }

            // The outer save and restore undo any graphics changes made by the plot helpers, even
            // if one throws.
            System.Drawing.Drawing2D.GraphicsState state = p.Graphics.Save();
            try
            {
                // Every pen and brush made below, including the zero-line pen, is added here and
                // disposed when the block ends.
                using (DisposableCollection disposer = new DisposableCollection())
                {
                    Pen mAverageLinePen = new Pen(mPPOLineColor, mPPOLineThickness);
                    mAverageLinePen.EndCap = System.Drawing.Drawing2D.LineCap.Round;
                    disposer.Add(mAverageLinePen);

                    Pen mUpperControlLimitPen = new Pen(mSignalLineColor, mSignalLineThickness);
                    mUpperControlLimitPen.EndCap = System.Drawing.Drawing2D.LineCap.Round;
                    disposer.Add(mUpperControlLimitPen);
                    Pen mHistogramOutline = new Pen(DALLEDEX.T4Chart.Util.DrawingUtil.Darken(mHistogramColor, 10));
                    disposer.Add(mHistogramOutline);
                    Brush mHistogramBrush = new SolidBrush(mHistogramColor);
                    disposer.Add(mHistogramBrush);

                    if (mShowHistogram)
                    {
                        // The histogram is drawn from the DIFF field of the signal-difference
                        // computation.
                        this.DrawHistogramPlot(p, mHistogramOutline, mHistogramBrush, this.mPPOSigDiff.Data, this.mPPOSigDiff.DataDefinition["DIFF"]);
                    }

                    // A separate saved state limits the HighSpeed smoothing to the zero line, so
                    // the lines drawn after it use the outer settings.
                    System.Drawing.Drawing2D.GraphicsState state1 = p.Graphics.Save();
                    try
                    {
                        // draw the zero line
                        p.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighSpeed;
                        // The pixel position of value 0 is rounded to a whole pixel so the dashed
                        // line lands on one row.
                        float value = (int)Math.Round((double)p.ValueScale.ValuePosition(0), 0);
                        Pen zeroPen = new Pen(Color.Black);
                        zeroPen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash;
                        disposer.Add(zeroPen);
                        p.Graphics.DrawLine(zeroPen, p.PlotRect.Left, value, p.PlotRect.Right, value);
                    }
                    catch (Exception ex)
                    {
                        // A failure in the zero line is traced only, and drawing goes on to the
                        // signal and PPO lines.
                        Tracing.ErrorTrace("PercentagePriceOscillatorStudy.DrawChartPlot(), Render failed. {0}", ex);
                    }
                    finally
                    {
                        p.Graphics.Restore(state1);
                    }

                    if (mShowSignalLine)
                    {
                        this.DrawLinePlot(p, mUpperControlLimitPen, this.mPPOEMA.Data, this.mPPOEMA.DataDefinition["EMA"]);
                    }


                    if (mShowPPOLine)
                    {
                        this.DrawLinePlot(p, mAverageLinePen, this.mPctDiff.Data, this.mPctDiff.DataDefinition["DIFF"]);
                    }
                }
            }
            catch (Exception ex)
            {
                // Any other drawing failure is traced and not rethrown, so Paint never lets it
                // escape to the chart.
                Tracing.ErrorTrace("PercentagePriceOscillatorStudy.DrawChartPlot(), Render failed. {0}", ex);
            }
            finally
            {
                p.Graphics.Restore(state);
            }
        }
    }
}
