/*
 * Computes and draws the MACD oscillator from the chart's bar data through a chain of computation
 * stages: two EMAs of the chosen bar price with the shorter and longer period, their difference
 * written into mData as the MACD line, an EMA of that difference as the signal line, and the
 * difference between the MACD line and the signal line as the histogram. OnUpdateStudy builds the
 * chain on its first call and updates it on later calls, while OnRecomputeStudy rebuilds it when a
 * period or the price type changes. Painting draws the histogram, a dashed zero line, the signal
 * line and then the MACD line. The three series are exposed as one combined data source through
 * IDataProvider, which can be read only once the chain has been built.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Design;
using System.Drawing.Drawing2D;
using System.Xml;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.DataProvider.Specialized;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Util;
using DrawingUtil = DALLEDEX.T4Chart.Util.DrawingUtil;

namespace DALLEDEX.T4Chart.Studies
{
	/// <summary>
	/// The Study attribute registers this class as an oscillator indicator, and the two
	/// ChartTypeSupported attributes are passed true for Renko and Point-and-Figure charts.
	/// </summary>
	[Study("MACD", "Moving Average Convergence/Divergence (MACD)", StudyType.Indicator, StudyCategory.Oscillator, Description = "Difference of two EMAs that shows a future's momentum and direction.", Enabled = true)]
	[DALLEDEX.T4Grid.Configuration.Configurable("Moving Average Convergence/Divergence", "Displays a MACD study.", UserDefaults = true)]
	[DALLEDEX.T4Chart.ChartTypeSupportedAttribute(ChartType.Renko, true)]
	[DALLEDEX.T4Chart.ChartTypeSupportedAttribute(ChartType.PointAndFigure, true)]
	class MACDStudy : Study, DALLEDEX.T4Grid.Configuration.IConfigurable2, DALLEDEX.T4Grid.Configuration.IConfigurable, IDataProvider
	{
		/// <summary>
		/// Both EMAs read this bar price; changing it through PriceType rebuilds the whole chain.
		/// </summary>
		private MAPriceType mPriceType = MAPriceType.Closing;
		/// <summary>
		/// The order of the two periods does not matter, because the chain takes their Min and Max,
		/// so 26 and 12 compute the same result as 12 and 26.
		/// </summary>
		private int mPeriods1 = 12;
		private int mPeriods2 = 26;
		/// <summary>
		/// Period of the EMA taken over the MACD line to form the signal line.
		/// </summary>
		private int mSignalLinePeriods = 9;

		private System.Drawing.Color mMACDLineColor = Color.Black;
		private int mMACDLineThickness = 2;

		private System.Drawing.Color mSignalLineColor = Color.Purple;
		private int mSignalLineThickness = 1;

		/// <summary>
		/// Used for histogram bars only in single-color mode, and always as the color of the Delta
		/// summary entry.
		/// </summary>
		private System.Drawing.Color mHistogramColor = Color.Orchid;

		/// <summary>
		/// These flags control both drawing and which series GetScaleValueRange takes into account.
		/// </summary>
		private bool mShowMACDLine = true;
		private bool mShowSignalLine = true;
		private bool mShowHistogram = true;

		/// <summary>
		/// A null value means the chain has not been built yet; OnUpdateStudy, OnResetStudy and
		/// DrawChartPlot all test it.
		/// </summary>
		private BarMovingAverage mEMA1 = null;
		private BarMovingAverage mEMA2 = null;
		/// <summary>
		/// Writes its output into mData, so mData holds the MACD line values.
		/// </summary>
		private Difference mDiff = null;

		//
		// Main data model.
		//
		private DataSeries mData = new DataSeries();

		//
		// Signal line, and difference (delta) between
		// the signal line and the primary line components.
		//
		private EMA mMACDEMA = null;
		/// <summary>
		/// Difference between the MACD line and the signal line, drawn as the histogram.
		/// </summary>
		private Difference mMACDSigDiff = null;
		/// <summary>
		/// Null until BuildCombinedDataSource runs; DataDefinition and Data both read it.
		/// </summary>
		private CombinedDataSource mCombinedDS = null;

		/// <summary>
		/// FilterProperty uses this flag to switch between the single histogram color and the
		/// positive/negative color pair.
		/// </summary>
		[PropertyConfig("2-Color Histogram", "Whether to display a two color histogram, or use a single color.")]
		[System.ComponentModel.DefaultValue(false)]
		public bool TwoColorHistogram { get; set; } = false;

		/// <summary>
		/// The comparison is value &gt;= 0, so a histogram value of exactly zero is drawn in this
		/// color.
		/// </summary>
		[PropertyConfig("Histogram + Color", "The color to draw positive values on the histogram.")]
		[System.ComponentModel.DefaultValue(typeof(System.Drawing.Color), "Magenta")]
		public System.Drawing.Color HistogramPosColor { get; set; } = Color.Magenta;

		[PropertyConfig("Histogram - Color", "The color to draw negative values on the histogram.")]
		[System.ComponentModel.DefaultValue(typeof(System.Drawing.Color), "DarkViolet")]
		public System.Drawing.Color HistogramNegColor { get; set; } = Color.DarkViolet;

		/// <summary>
		/// When false, GetSummaries returns an empty list, and IsEnabled disables the other summary
		/// options.
		/// </summary>
		[PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.",
			CustomGroup = "Summaries")]
		[System.ComponentModel.DefaultValue(true)]
		public bool DisplaySummary { get; set; } = true;

		[PropertyConfig("Arrange Vertically", "Whether to display the summaries vertically or on a single line.",
			CustomGroup = "Summaries")]
		[System.ComponentModel.DefaultValue(true)]
		public bool ArrangeSummariesVertically { get; set; } = true;

		[PropertyConfig("Display Difference Value", "Display the difference value.",
			CustomGroup = "Summaries")]
		[System.ComponentModel.DefaultValue(true)]
		public bool DisplayDiffSummary { get; set; } = true;

		[PropertyConfig("Display Signal Value", "Display the signal value.",
			CustomGroup = "Summaries")]
		[System.ComponentModel.DefaultValue(true)]
		public bool DisplaySignalSummary { get; set; } = true;

		[PropertyConfig("Display Signal Difference Value", "Display the signal difference value.",
			CustomGroup = "Summaries")]
		[System.ComponentModel.DefaultValue(true)]
		public bool DisplaySigDiffSummary { get; set; } = true;

		/// <summary>
		/// Both constructors subscribe to mData updates so that changes to the MACD line are
		/// re-raised as this study's DataSourceUpdated event.
		/// </summary>
		public MACDStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
			: base(chart, interval, market, restoreID, string.Empty)
		{
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

		public MACDStudy(BarDataSeries series)
			: base(series)
		{
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

		/// <summary>
		/// Re-raises the event with this study as sender; an exception from a handler is logged and
		/// swallowed, so it does not propagate back into the code that updated mData.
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
					Tracing.ErrorTrace(
						"MACDStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
				}
			}
		}

		#region Properties

		/// <summary>
		/// label used for display in charts
		/// </summary>
		[PropertyConfig("Custom Label", "Custom label for this study.")]
		[System.ComponentModel.DefaultValue("")]
		[DALLEDEX.T4Grid.Configuration.DefaultOverridable(false)]
		public string Label
		{
			// The getter returns the custom label only; an empty label leaves StudyName to show
			// the generated name.
			get { return this.CustomLabel; }
			set { this.CustomLabel = value; }
		}

		/// <summary>
		/// The setter rebuilds the chain only when the value actually changes, so assigning the
		/// current value does nothing.
		/// </summary>
		[PropertyConfig("Price Type", "The price to use in computing the exponential moving average [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].")]
		[System.ComponentModel.DefaultValue(MAPriceType.Closing)]
		public MAPriceType PriceType
		{
			get { return mPriceType; }
			set
			{
				bool update = mPriceType != value;
				mPriceType = value;
				if (update)
					RecomputeStudy();
			}
		}

		/// <summary>
		/// The 1 to 10000 bounds are declared only in the PropertyConfig attribute; the setter
		/// itself does not check them.
		/// </summary>
		[PropertyConfig("EMA 1 Periods", "The number of periods to use in computing the first moving average.", MinValue = 1, MaxValue = 10000)]
		[System.ComponentModel.DefaultValue(12)]
		public int MAPeriods1
		{
			get { return mPeriods1; }
			set
			{
				bool update = mPeriods1 != value;
				mPeriods1 = value;
				if (update)
					RecomputeStudy();
			}
		}

		[PropertyConfig("EMA 2 Periods", "The number of periods to use in computing the second moving average.", MinValue = 1, MaxValue = 10000)]
		[System.ComponentModel.DefaultValue(26)]
		public int MAPeriods2
		{
			get { return mPeriods2; }
			set
			{
				bool update = mPeriods2 != value;
				mPeriods2 = value;
				if (update)
					RecomputeStudy();
			}
		}

		[PropertyConfig("Signal Line Periods", "The number of periods to use in computing the signal line.", MinValue = 1, MaxValue = 10000)]
		[System.ComponentModel.DefaultValue(9)]
		public int SignalLinePeriods
		{
			get { return mSignalLinePeriods; }
			set
			{
				bool update = mSignalLinePeriods != value;
				mSignalLinePeriods = value;
				if (update)
					RecomputeStudy();
			}
		}

		/// <summary>
		/// Visibility changes only affect painting and the scale range, so no recompute is needed.
		/// </summary>
		[PropertyConfig("Show MACD Line", "Whether the MACD line should be displayed or not.")]
		[System.ComponentModel.DefaultValue(true)]
		public bool ShowMACDLine
		{
			get { return mShowMACDLine; }
			set { mShowMACDLine = value; }
		}

		[PropertyConfig("MACD Line Color", "The color to draw the MACD line.")]
		[System.ComponentModel.DefaultValue(typeof(System.Drawing.Color), "Black")]
		public System.Drawing.Color MACDLineColor
		{
			get { return mMACDLineColor; }
			set { mMACDLineColor = value; }
		}

		/// <summary>
		/// Exposed as LineThickness but backed by the MACD line thickness field, with 0 to 7 as the
		/// configured range.
		/// </summary>
		[PropertyConfig("MACD Line Thickness", "The thickness of the MACD line.", MinValue = 0, MaxValue = 7)]
		[System.ComponentModel.DefaultValue(2)]
		public int LineThickness
		{
			get { return mMACDLineThickness; }
			set { mMACDLineThickness = value; }
		}

		[PropertyConfig("Show Signal Line", "Whether the signal line should be displayed or not.")]
		[System.ComponentModel.DefaultValue(true)]
		public bool ShowSignalLine
		{
			get { return mShowSignalLine; }
			set { mShowSignalLine = value; }
		}

		[PropertyConfig("Singal Line Color", "The color to draw the signal line.")]
		[System.ComponentModel.DefaultValue(typeof(System.Drawing.Color), "Purple")]
		public System.Drawing.Color SignalLineColor
		{
			get { return mSignalLineColor; }
			set { mSignalLineColor = value; }
		}

		[PropertyConfig("Signal Line Thickness", "The thickness of the signal line.", MinValue = 0, MaxValue = 7)]
		[System.ComponentModel.DefaultValue(1)]
		public int SignalLineThickness
		{
			get { return mSignalLineThickness; }
			set { mSignalLineThickness = value; }
		}

		[PropertyConfig("Show Histogram", "Whether the histogram should be displayed or not.")]
		[System.ComponentModel.DefaultValue(true)]
		public bool ShowHistogram
		{
			get { return mShowHistogram; }
			set { mShowHistogram = value; }
		}

		[PropertyConfig("Histogram Color", "The color to draw the MACD histogram.")]
		[System.ComponentModel.DefaultValue(typeof(System.Drawing.Color), "Orchid")]
		public System.Drawing.Color HistogramColor
		{
			get { return mHistogramColor; }
			set { mHistogramColor = value; }
		}
		#endregion

		#region Study Implementation

		/// <summary>
		/// The identifier comes from the study's UniqueId, so it does not depend on the label or
		/// the periods.
		/// </summary>
		public override string Id
		{
			get { return UniqueId.ToString(); }
		}

		/// <summary>
		/// Without a custom label the default settings produce "MACD(12,26,9)"; the raw fields are
		/// used, so periods of 26 and 12 show as "MACD(26,12,9)" while computing the same values as
		/// 12 and 26.
		/// </summary>
		public override string StudyName
		{
			get
			{
				if (this.CustomLabel == string.Empty)
					return string.Format("MACD({0},{1},{2})", mPeriods1, mPeriods2, mSignalLinePeriods);
				return this.CustomLabel;
			}
		}

		/// <summary>
		/// A time of DateTime.MaxValue asks for the latest values, and any other time selects the
		/// MACD point nearest to it.
		/// </summary>
		public override List<Summary> GetSummaries(DateTime time, double? value, bool forceNoVertical)
		{
			var summaryList = new List<Summary>();

			if (!DisplaySummary)
				return summaryList;

			// With no data yet, only the study name is returned, so the legend still shows the
			// study.
			if (mData.Count == 0)
			{
				summaryList.Add(new Summary(SummaryIcon.Line, StudyName, this.mMACDLineColor));
				return summaryList;
			}

			Difference.DiffValue diffValue = null;
			if (time != DateTime.MaxValue)
				diffValue = mData.GetNearestItem(time) as Difference.DiffValue;
			else
				diffValue = mData.GetLastItem() as Difference.DiffValue;

			// The signal and delta values are looked up by the MACD point's own time, so all three
			// figures describe the same bar; a missing entry is shown as 0.
			EMA.EMAValue macdEmaValue = mMACDEMA.Data[diffValue.Time] as EMA.EMAValue;
			Difference.DiffValue diffMacdEmaValue = mMACDSigDiff.Data[diffValue.Time] as Difference.DiffValue;

			// In vertical mode the name comes first with an empty icon, and each enabled value
			// gets its own entry with the color of its plot.
			if (ArrangeSummariesVertically && !forceNoVertical)
			{
				summaryList.Add(new Summary(SummaryIcon.Empty, StudyName, this.mMACDLineColor));
				if (DisplayDiffSummary)
					summaryList.Add(new Summary(SummaryIcon.Line, string.Format("Diff: {0:N2}", diffValue.Difference),
						this.mMACDLineColor));
				if (DisplaySignalSummary)
					summaryList.Add(new Summary(SummaryIcon.Line, string.Format("Sig: {0:N2}", macdEmaValue != null ? macdEmaValue.EMA : 0),
						this.mSignalLineColor));
				if (DisplaySigDiffSummary)
					summaryList.Add(new Summary(SummaryIcon.Bar, string.Format("Delta: {0:N2}", diffMacdEmaValue != null ? diffMacdEmaValue.Difference : 0),
						this.mHistogramColor));
			}
			else
			{
				// In single-line mode the enabled values are joined after the name with N2
				// formatting, so a difference of 1.2345 shows as "Diff: 1.23".
				var strList = new List<string>();
				if (DisplayDiffSummary)
					strList.Add(string.Format("Diff: {0:N2}", diffValue.Difference));
				if (DisplaySignalSummary)
					strList.Add(string.Format("Sig: {0:N2}", macdEmaValue != null ? macdEmaValue.EMA : 0));
				if (DisplaySigDiffSummary)
					strList.Add(string.Format("Delta: {0:N2}", diffMacdEmaValue != null ? diffMacdEmaValue.Difference : 0));
				// When all three value options are off, only the plain name remains.
				if (strList.Count > 0)
					summaryList.Add(new Summary(SummaryIcon.Line, StudyName + " " + string.Join(" ", strList), this.mMACDLineColor));
				else
					summaryList.Add(new Summary(SummaryIcon.Line, StudyName, this.mMACDLineColor));
			}

			return summaryList;
		}

		public override StudyPosition DefaultPosition
		{
			get { return StudyPosition.Separate; }
		}

		/// <summary>
		/// The study draws in its own panel with a value scale showing one decimal place.
		/// </summary>
		public override IValueScale CreateValueScale()
		{
			ValueScaleOptions options = new ValueScaleOptions();

			var scale = new ValueScale(this.Panel, options);
			scale.Decimals = 1;
			return scale;
		}

		/// <summary>
		/// Expands an empty range by the range of each visible series; if nothing is visible, it
		/// falls back to the MACD line so the scale is never built from an empty range.
		/// </summary>
		public override Range<double> GetScaleValueRange(TimeRange range)
		{
			Range<double> overallRange = Range<double>.Empty;

			if (mShowMACDLine)
				overallRange = overallRange.Expanded(mData.GetValueRange(range));
			if (mShowSignalLine)
			{
				// The range is taken only when the stage's output is a DataSeries, since
				// GetValueRange is called on that type.
				if (mMACDEMA != null && mMACDEMA.Data is DataSeries)
					overallRange = overallRange.Expanded(((DataSeries)mMACDEMA.Data).GetValueRange(range));
			}
			if (mShowHistogram)
			{
				if (mMACDSigDiff != null && mMACDSigDiff.Data is DataSeries)
					overallRange = overallRange.Expanded(((DataSeries)mMACDSigDiff.Data).GetValueRange(range));
			}

			if (overallRange.IsEmpty)
				overallRange = mData.GetValueRange(range);

			return overallRange;
		}

		public override TimeRange GetTimeRange()
		{
			return mData.SeriesTimeRange;
		}

		/// <summary>
		/// Enough earlier bars to seed the longer EMA and then the signal EMA; the defaults give 26
		/// + 9 = 35.
		/// </summary>
		public override int PreceedingIntervals
		{
			get { return Math.Max(mPeriods1, mPeriods2) + this.mSignalLinePeriods; }
		}

		/// <summary>
		/// The first call builds and fully computes the chain; later calls only append new bars
		/// through Update.
		/// </summary>
		protected override void OnUpdateStudy()
		{
			if (mEMA1 == null)
			{
				var barData = this.BarDataProvider;

				// Taking Min and Max makes mEMA1 always the shorter-period average, whatever order
				// the user gave the periods in.
				int period1 = Math.Min(mPeriods1, mPeriods2);
				int period2 = Math.Max(mPeriods1, mPeriods2);
				mEMA1 = new BarMovingAverage(barData, MAType.EMA, mPriceType, period1);
				mEMA2 = new BarMovingAverage(barData, MAType.EMA, mPriceType, period2);

				// mData is passed as the output series, so the MACD line lands in the series that
				// fires this study's update event.
				this.mDiff = new Difference(mEMA1, mEMA1.DataDefinition.PrimaryField, mEMA2,
					mEMA2.DataDefinition.PrimaryField,
					Difference.DifferenceType.Difference, mData);

				// The signal line is an EMA over the "DIFF" field of the MACD stage.
				this.mMACDEMA = new EMA(mDiff, mDiff.DataDefinition["DIFF"], mSignalLinePeriods);

				this.mMACDSigDiff = new Difference(mDiff, mDiff.DataDefinition["DIFF"], mMACDEMA,
					mMACDEMA.DataDefinition["EMA"], Difference.DifferenceType.Difference);

				// Each stage reads the one before it, so the stages are recomputed upstream first;
				// reversing the order would compute from stale inputs.
				this.mEMA1.ReCompute();
				this.mEMA2.ReCompute();
				this.mDiff.ReCompute();
				this.mMACDEMA.ReCompute();
				this.mMACDSigDiff.ReCompute();

				this.BuildCombinedDataSource();
			}
			else
			{
				// Workaround for bars that don't revert to their own time
				// when retreating from a higher time interval to a lower time interval...
				var barDataSeries = this.BarData;
				// When the bars carry a BaseDataPoint, every stage is trimmed back to the time of
				// the last MACD point, so all stages end at the same bar before Update extends
				// them.
				if (barDataSeries != null)
				{
					var baseDataPoint = barDataSeries.GetExData("BaseDataPoint") as IBarDataPoint;
					if (baseDataPoint != null)
					{
						var lastValue = this.mDiff.Data.GetLastItem();
						if (lastValue != null)
						{
							this.mEMA1.Data.PurgePointsFollowing(lastValue.Time);
							this.mEMA2.Data.PurgePointsFollowing(lastValue.Time);
							this.mDiff.Data.PurgePointsFollowing(lastValue.Time);
							this.mMACDEMA.Data.PurgePointsFollowing(lastValue.Time);
							this.mMACDSigDiff.Data.PurgePointsFollowing(lastValue.Time);
						}
					}
				}

				// Updates follow the same upstream-first order as the recompute.
				this.mEMA1.Update();
				this.mEMA2.Update();
				this.mDiff.Update();
				this.mMACDEMA.Update();
				this.mMACDSigDiff.Update();
			}
		}

		/// <summary>
		/// A recompute rebuilds every stage with the current periods and price type, and the
		/// combined data source that DataDefinition and Data read from.
		/// </summary>
		protected override void OnRecomputeStudy()
		{
			// Replaces every stage with new objects built from the current settings, while mData
			// stays the MACD output series and keeps its event subscription.
			var barData = this.BarDataProvider;

			int period1 = Math.Min(mPeriods1, mPeriods2);
			int period2 = Math.Max(mPeriods1, mPeriods2);
			mEMA1 = new BarMovingAverage(barData, MAType.EMA, mPriceType, period1);
			mEMA2 = new BarMovingAverage(barData, MAType.EMA, mPriceType, period2);

			this.mDiff = new Difference(mEMA1, mEMA1.DataDefinition.PrimaryField, mEMA2,
										mEMA2.DataDefinition.PrimaryField,
										Difference.DifferenceType.Difference, mData);

			this.mMACDEMA = new EMA(mDiff, mDiff.DataDefinition["DIFF"], mSignalLinePeriods);

			this.mMACDSigDiff = new Difference(mDiff, mDiff.DataDefinition["DIFF"], mMACDEMA,
											   mMACDEMA.DataDefinition["EMA"], Difference.DifferenceType.Difference);

			this.mEMA1.ReCompute();
			this.mEMA2.ReCompute();
			this.mDiff.ReCompute();
			this.mMACDEMA.ReCompute();
			this.mMACDSigDiff.ReCompute();

			// Rebuilt because the old combined source still points at the replaced stages' series.
			this.BuildCombinedDataSource();
		}

		/// <summary>
		/// Builds the combined data source that DataDefinition and Data read from.
		/// </summary>
		private void BuildCombinedDataSource()
		{
			// Each definition exposes a single double field read from the value type of one stage.
			DataDefinition diffDefinition = new DataDefinition("Difference", typeof(DALLEDEX.T4Chart.Studies.Computations.Difference.DiffValue));
			diffDefinition.AddDataField(new DataField<Difference.DiffValue, double>("Diff",
				(v) => v.Difference,
				true,
				"{0:N2}",
				false,
				true));

			DataDefinition emaDefinition = new DataDefinition("Signal", typeof(EMA.EMAValue));
			emaDefinition.AddDataField(new DataField<EMA.EMAValue, double>("Sig",
				(v) => v.EMA,
				true,
				"{0:N2}",
				false,
				true));

			DataDefinition sigDiffDefinition = new DataDefinition("Delta", typeof(Difference.DiffValue));
			sigDiffDefinition.AddDataField(new DataField<Difference.DiffValue, double>("Delta",
				(v) => v.Difference,
				true,
				"{0:N2}",
				false,
				true));

			// The keys "Diff", "Sig" and "Delta" name the MACD line, signal line and histogram
			// series in the combined source.
			mCombinedDS = new CombinedDataSource("MACD");
			mCombinedDS.AddDataSource("Diff", mDiff.Data, diffDefinition);
			mCombinedDS.AddDataSource("Sig", mMACDEMA.Data, emaDefinition);
			mCombinedDS.AddDataSource("Delta", mMACDSigDiff.Data, sigDiffDefinition);
		}

		public override void Paint(PaintArgs p)
		{
			DrawChartPlot(p);
		}

		/// <summary>
		/// Clears the MACD line and resets each stage only if the chain exists; the stages are
		/// kept, so the next update goes down the Update path.
		/// </summary>
		protected override void OnResetStudy()
		{
			mData.Clear();
			if (mEMA1 != null)
			{
				mEMA1.Reset();
				mEMA2.Reset();
				mDiff.Reset();
				mMACDEMA.Reset();
				mMACDSigDiff.Reset();
			}
		}
		#endregion

		#region IConfigurable Implementation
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
			get { return this.Panel.Category; }
		}

		public IConfigCategory ConfigCategory
		{
			get { return this.Panel.ConfigCategory; }
		}

		/// <summary>
		/// The single histogram color returns the flag and the positive/negative pair returns its
		/// inverse, so the two groups always get opposite answers; other properties defer to the
		/// base check.
		/// </summary>
		public bool FilterProperty(string propertyname)
		{
			if (propertyname == "HistogramColor")
				return this.TwoColorHistogram;
			else if (propertyname == "HistogramPosColor"
				|| propertyname == "HistogramNegColor")
				return !this.TwoColorHistogram;

			return IsPropertyFiltered(propertyname);
		}

		/// <summary>
		/// The layout and per-value summary options depend on DisplaySummary; all other properties
		/// defer to the base check.
		/// </summary>
		public bool IsEnabled(string propertyname)
		{
			if (
				propertyname == "ArrangeSummariesVertically"
				|| propertyname == "DisplayDiffSummary"
				|| propertyname == "DisplaySignalSummary"
				|| propertyname == "DisplaySigDiffSummary")
				return this.DisplaySummary;

			return this.IsPropertyEnabled(propertyname);
		}

		#endregion

		/// <summary>
		/// Returns the MACD line series itself, not the combined source.
		/// </summary>
		public DataSeries DataSeries
		{
			get { return mData; }
		}

		private void DrawChartPlot(PaintArgs p)
		{
			// A buffered paint clears the hit cache before drawing.
			if (p.IsBuffered)
			{
				ClearHitCache();
			}

			// Drawing needs a built chain and at least two MACD points, since a line needs two
			// ends.
			if (p.PlotRange.IsEmpty || (mEMA1 == null) || mData.Count < 2)
				return;

			// The graphics state is restored in finally, even when drawing throws.
			GraphicsState savedGState = p.Graphics.Save();

			try
			{
				// Pens and brushes added to this collection are disposed when the using block
				// ends.
				using (DisposableCollection drawingItems = new DisposableCollection())
				{
					Pen macdLinePen = new Pen(this.mMACDLineColor, this.mMACDLineThickness);
					macdLinePen.EndCap = LineCap.Round;
					drawingItems.Add(macdLinePen);

					Pen sigLinePen = new Pen(this.mSignalLineColor, this.mSignalLineThickness);
					sigLinePen.EndCap = LineCap.Round;
					drawingItems.Add(sigLinePen);

					//
					// Histogram drawing brushes
					//
					Pen histogramPen = new Pen(DrawingUtil.Darken(this.mHistogramColor, 10));
					drawingItems.Add(histogramPen);

					Brush histogramBrush = new SolidBrush(this.mHistogramColor);
					drawingItems.Add(histogramBrush);

					// Chooses a brush for each histogram value; in two-color mode 0.5 and 0 use
					// the positive color and -0.2 uses the negative one.
					Func<IDataPointValue, GraphicsCache, Brush> getBrushFn =
						(v, gc) =>
						{
							if (this.TwoColorHistogram)
							{
								return v.Value >= 0
								? gc.GetBrush(this.HistogramPosColor)
								: gc.GetBrush(this.HistogramNegColor);
							}
							else
								return gc.GetBrush(this.HistogramColor);
						};

					// Histogram outlines use the chart's gridline color, taken from the graphics
					// cache.
					var histogramPenFn = (Func<IDataPointValue, GraphicsCache, Pen>)((v, gc) => gc.GetPen(Chart.ChartProperties.GridlineColor));

					// The histogram is drawn first so the lines and the zero line appear on top of
					// it.
					if (mShowHistogram)
						this.DrawHistogramPlot(p, histogramPenFn, getBrushFn, mMACDSigDiff.Data, mMACDSigDiff.DataDefinition["DIFF"], 1);

					// A nested save keeps the HighSpeed smoothing change limited to the zero line.
					GraphicsState basisGState = p.Graphics.Save();
					try
					{
						p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;

						// Add a line for the zero basis
						float iBasisY = (int)Math.Round(p.ValueScale.ValuePosition(0));
						Pen basisPen = new Pen(base.Panel.Chart.DisplayProperties.ForeColor);
						basisPen.DashStyle = DashStyle.Dash;
						drawingItems.Add(basisPen);
						p.Graphics.DrawLine(basisPen, p.PlotRect.Left, iBasisY, p.PlotRect.Right, iBasisY);
					}
					catch (Exception exception)
					{
						Tracing.ErrorTrace("PercentagePriceOscillatorStudy.DrawChartPlot(), Render failed. {0}", exception);
					}
					finally
					{
						p.Graphics.Restore(basisGState);
					}

					// Draw the signal line
					if (mShowSignalLine)
						this.DrawLinePlot(p, sigLinePen, mMACDEMA.Data, mMACDEMA.DataDefinition["EMA"]);

					// Draw the MACD line
					if (mShowMACDLine)
						this.DrawLinePlot(p, macdLinePen, mDiff.Data, mDiff.DataDefinition["DIFF"]);
				}
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("PercentagePriceOscillatorStudy.DrawChartPlot(), Render failed. {0}", e);
			}
			finally
			{
				p.Graphics.Restore(savedGState);
			}
		}

		#region IDataProvider Members

		/// <summary>
		/// Raised from OnDataSourceUpdated whenever mData, the MACD line, reports an update.
		/// </summary>
		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		/// <summary>
		/// This property and Data read mCombinedDS, which is assigned when the chain is built.
		/// </summary>
		public DataDefinition DataDefinition
		{
			get { return mCombinedDS.DataDefinition; }
		}

		/// <summary>
		/// Returns the combined Diff, Sig and Delta source, so it must be built before this is
		/// read.
		/// </summary>
		public IDataSource Data
		{
			get { return mCombinedDS; }
		}

		#endregion
	}
}
