/*
 * Computes a rate-of-change oscillator on closing prices and an EMA of it, and draws both with a
 * zero line in a separate chart panel. OnUpdateStudy builds the two computations on its first call
 * and updates them incrementally after that. Changing Periods or MAPeriods calls RecomputeStudy,
 * which rebuilds both. The ROC computation writes its points into mData, which is also the series
 * this study exposes as a data provider; mData's update events are re-raised as DataSourceUpdated.
 * Summaries look up the ROC point for a time and the EMA value at that same bar time.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.ComponentModel;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.ChartData;

using DALLEDEX.T4Chart.Studies.Computations;

using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
	{
	[Study("ROC", "Rate of Change", StudyType.Indicator, StudyCategory.Oscillator,
		Description = "Momentum oscillator that measures the percent change in price from one period to the next.",
		Enabled = true)]
	[Configurable("Rate of Change Study",
		"Displays a momentum oscillator that measures the percent change in price from one period to the next.",
		UserDefaults = true)]
	[SupportsPiggyback("PiggybackMA")]
	class RateOfChangeStudy : Study, IConfigurable2, IConfigurable, IDataProvider
		{
		private int mPeriods = 12;
		private int mEMAPeriods = 26;
		private Color mROCLineColor = Color.Black;
		private int mROCLineThickness = 2;
		private Color mEMALineColor = Color.CornflowerBlue;
		private int mEMALineThickness = 1;
		/// <summary>
		/// Created together with mEMA in OnUpdateStudy or OnRecomputeStudy, and writes its output
		/// into mData. mEMA reads mROC.Data, so the two are always built and recomputed as a pair.
		/// </summary>
		private BarRateOfChange mROC = null;
		private DataSeries mData = new DataSeries();
		private EMA mEMA = null;
		[PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool DisplaySummary { get; set; } = true;
		[PropertyConfig("Arrange Vertically", "Whether to display the summaries vertically or on a single line.", CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool ArrangeSummariesVertically { get; set; } = true;
		[PropertyConfig("Display ROC Value", "Display the rate of change value.", CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool DisplayROCSummary { get; set; } = true;
		[PropertyConfig("Display EMA Value", "Display the EMA value.", CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool DisplayEMASummary { get; set; } = true;

		public RateOfChangeStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
			: base(chart, interval, market, restoreID, "ROC")
			{
			// mData is created with the field and not reassigned here, so this single subscription
			// covers the study's lifetime.
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
			}

		private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
			{
			if (DataSourceUpdated != null)
				{
				// The try/catch ensures a failing subscriber is only traced and does not break the
				// series update that raised the event.
				try { DataSourceUpdated(this, e); }
				catch (Exception ex) { Tracing.ErrorTrace("RateOfChangeStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex); }
				}
			}

		[RequiresRole(UserRole.Standard)]
		[PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
		[DefaultOverridable(false)]
		public BarInterval BarSize { get { return BarInterval; } set { BarInterval = value; } }
		[PropertyConfig("Custom Label", "Custom label for this study.")]
		[DefaultValue("ROC")]
		[DefaultOverridable(false)]
		public string Label
			{
			get { return CustomLabel; }
			set
				{
				// An empty label falls back to "ROC", so StudyName never renders as a bare "(12)".
				// A null value is not caught here and is stored as given.
				if (value == String.Empty)
					value = "ROC";
				CustomLabel = value;
				OnConfigChanged();
				}
			}
		[PropertyConfig("Periods", "The number of periods to use in computing the rate of change oscillator.", MinValue = 1, MaxValue = 10000)]
		[DefaultValue(12)]
		public int Periods
			{
			get { return mPeriods; }
			set
				{
				// A recompute happens only when the value actually differs, so assigning the
				// current value costs nothing.
				bool change = mPeriods != value;
				mPeriods = value;
				if (change)
					RecomputeStudy();
				}
			}
		[PropertyConfig("EMA Periods", "The number of periods to use in computing the EMA of the ROC.", MinValue = 1, MaxValue = 10000)]
		[DefaultValue(26)]
		public int MAPeriods
			{
			get { return mEMAPeriods; }
			set
				{
				bool change = mEMAPeriods != value;
				mEMAPeriods = value;
				if (change)
					RecomputeStudy();
				}
			}
		[PropertyConfig("ROC Line Color", "The color to draw the ROC line.")]
		[DefaultValue(typeof(Color), "Black")]
		public Color ROCLineColor
			{
			get { return mROCLineColor; }
			// Colors and thicknesses need no recompute, because DrawChartPlot builds new pens from
			// these fields on every paint.
			set { mROCLineColor = value; }
			}
		[PropertyConfig("ROC Line Thickness", "The thickness of the ROC line.", MinValue = 0, MaxValue = 7)]
		[DefaultValue(2)]
		public int ROCLineThickness
			{
			get { return mROCLineThickness; }
			set { mROCLineThickness = value; }
			}
		[PropertyConfig("EMA Line Color", "The color to draw the EMA line.")]
		[DefaultValue(typeof(Color), "CornflowerBlue")]
		public Color SignalLineColor
			{
			get { return mEMALineColor; }
			set { mEMALineColor = value; }
			}
		[PropertyConfig("EMA Line Thickness", "The thickness of the EMA line.", MinValue = 0, MaxValue = 7)]
		[DefaultValue(1)]
		public int EMALineThickness
			{
			get { return mEMALineThickness; }
			set { mEMALineThickness = value; }
			}

		public override string Id { get { return UniqueId.ToString(); } }
		public override string StudyName
			{
			// For example, Label "ROC" with 12 periods gives "ROC(12)".
			get { return String.Format("{0}({1})", Label, mPeriods); }
			}

		public override List<Summary> GetSummaries(DateTime time, double? value, bool forceNoVertical)
			{
			List<Summary> summaries = new List<Summary>();

			if (!DisplaySummary)
				return summaries;

			Summary blankSummary;
			// An EMA period of 1 means the EMA line is neither drawn nor summarized, so its part
			// is dropped from the label.
			if (mEMAPeriods == 1)
				blankSummary = new Summary(SummaryIcon.Line, String.Format("{0}({1})", Label, mPeriods), mROCLineColor);
			else
				blankSummary = new Summary(SummaryIcon.Line, String.Format("{0}({1}), EMA({2})", Label, mPeriods, mEMAPeriods), mROCLineColor);

			if (mData.Count == 0)
				{
				summaries.Add(blankSummary);
				return summaries;
				}

			// find the point before or at the given time
			BarRateOfChange.ROCValue obv = null;
			// DateTime.MaxValue is treated as "latest", so the last ROC point is used instead of a
			// time lookup.
			if (time != DateTime.MaxValue)
				obv = mData.GetNearestItem(time) as BarRateOfChange.ROCValue;
			else
				obv = mData.GetLastItem() as BarRateOfChange.ROCValue;

			// The EMA is indexed by the ROC point's time so both values describe the same bar. A
			// missing EMA value is shown as 0.
			EMA.EMAValue signal = mEMA.Data[obv.Time] as EMA.EMAValue;

			// if we want to display the summaries vertically and we aren't forcing no vertical summary
			if (ArrangeSummariesVertically && !forceNoVertical)
				{
				// The vertical branch has no final else. For example, with DisplayROCSummary off
				// and MAPeriods 1, nothing is added here, and the fallback at the end supplies
				// blankSummary. The horizontal branch instead adds StudyName.
				if (DisplayROCSummary && DisplayEMASummary && mEMAPeriods > 1)
					{
					summaries.Add(new Summary(SummaryIcon.Line, String.Format("{0}({1}) {2:N2}%", Label, mPeriods, obv.ROC), mROCLineColor));
					summaries.Add(new Summary(SummaryIcon.Line, String.Format("EMA({0}) {1:N2}%", mEMAPeriods, signal != null ? signal.EMA : 0), mEMALineColor));
					}
				else if (DisplayROCSummary)
					summaries.Add(new Summary(SummaryIcon.Line, String.Format("{0}({1}) {2:N2}%", Label, mPeriods, obv.ROC), mROCLineColor));
				else if (DisplayEMASummary && mEMAPeriods > 1)
					summaries.Add(new Summary(SummaryIcon.Line, String.Format("{0}({1}) EMA({2}) {3:N2}%", Label, mPeriods, mEMAPeriods, signal != null ? signal.EMA : 0), mEMALineColor));
				}
			// otherwise just display it as usual in a line
			else
				{
				if (DisplayROCSummary && DisplayEMASummary && mEMAPeriods > 1)
					summaries.Add(new Summary(SummaryIcon.Line, String.Format("{0}({1}) {2:N2}%, EMA({3}) {4:N2}%", Label, mPeriods, obv.ROC, mEMAPeriods, signal != null ? signal.EMA : 0), mROCLineColor));
				else if (DisplayROCSummary)
					summaries.Add(new Summary(SummaryIcon.Line, String.Format("{0}({1}) {2:N2}%", Label, mPeriods, obv.ROC), mROCLineColor));
				else if (DisplayEMASummary && mEMAPeriods > 1)
					summaries.Add(new Summary(SummaryIcon.Line, String.Format("{0}({1}) EMA({2}) {3:N2}%", Label, mPeriods, mEMAPeriods, signal != null ? signal.EMA : 0), mEMALineColor));
				else
					summaries.Add(new Summary(SummaryIcon.Line, StudyName, mROCLineColor));
				}

			// This fallback guarantees callers get at least one entry whenever DisplaySummary is
			// on.
			if (summaries.Count == 0)
				summaries.Add(blankSummary);

			return summaries;
			}

		public override StudyPosition DefaultPosition { get { return StudyPosition.Separate; } }
		public override IValueScale CreateValueScale()
			{
			ValueScaleOptions options = new ValueScaleOptions();
			ValueScale vScale = new ValueScale(Panel, options);
			// Two decimals match the N2 percentage format used in the summaries.
			vScale.Decimals = 2;
			return vScale;
			}
		public override Range<double> GetScaleValueRange(TimeRange range)
			{
			// Returns the range of the whole series, regardless of the requested time range.
			return mData.SeriesValueRange;
			}
		public override TimeRange GetTimeRange()
			{
			return mData.SeriesTimeRange;
			}
		public override int PreceedingIntervals
			{
			// ROC needs mPeriods earlier bars, and the EMA then runs over mEMAPeriods ROC values.
			// With the defaults that is 12 + 26 = 38 intervals.
			get { return mPeriods + mEMAPeriods; }
			}

		protected override void OnUpdateStudy()
			{
			// ROC must be computed before the EMA, because the EMA takes mROC.Data as its input.
			if (mROC == null)
				{
				BarDataProvider bdp = BarDataProvider;
				mROC = new BarRateOfChange(bdp, MAPriceType.Closing, mPeriods, mData);
				mEMA = new EMA(mROC.Data, mROC.DataDefinition["ROC"], mEMAPeriods);
				mROC.ReCompute();
				mEMA.ReCompute();
				}
			else
				{
				mROC.Update();
				mEMA.Update();
				}
			}

		protected override void OnRecomputeStudy()
			{
			BarDataProvider bdp = BarDataProvider;
			// Both objects are rebuilt so they pick up the current mPeriods and mEMAPeriods. They
			// still write into the same mData instance.
			mROC = new BarRateOfChange(bdp, MAPriceType.Closing, mPeriods, mData);
			mEMA = new EMA(mROC.Data, mROC.DataDefinition["ROC"], mEMAPeriods);
			mROC.ReCompute();
			mEMA.ReCompute();
			}

		public override void Paint(PaintArgs p)
			{
			DrawChartPlot(p);
			}

		protected override void OnResetStudy()
			{
			mData.Clear();
			// mEMA is assigned together with mROC, so a non-null mROC implies mEMA can be reset as
			// well.
			if (mROC != null)
				{
				mROC.Reset();
				mEMA.Reset();
				}
			}

		// implement IConfigurable
		#region IConfigurable Members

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
			return this.IsPropertyFiltered(propertyname);
			}

		public bool IsEnabled(string propertyname)
			{
			// The summary sub-options are editable only while DisplaySummary is on.
			if (propertyname == "ArrangeSummariesVertically" || propertyname == "DisplayROCSummary" || propertyname == "DisplayEMASummary")
				return DisplaySummary;
			return this.IsPropertyEnabled(propertyname);
			}

		#endregion

		// draw the study
		private void DrawChartPlot(PaintArgs p)
			{
			if (p.IsBuffered)
				ClearHitCache();

			// A line needs at least two points, and a null mROC means nothing has been computed
			// yet.
			if (p.PlotRange.IsEmpty || mROC == null || mData.Count < 2)
				return;
			// The state is restored in the finally block, so drawing changes to the Graphics do
			// not leak out even when rendering throws.
			GraphicsState gs = p.Graphics.Save();

			try
				{
				// The pens are added to the collection so that both are disposed when the using
				// block ends.
				using (DisposableCollection disposables = new DisposableCollection())
					{
					Pen ROCPen = new Pen(mROCLineColor, mROCLineThickness);
					ROCPen.EndCap = LineCap.Round;
					disposables.Add(ROCPen);
					Pen EMAPen = new Pen(mEMALineColor, mEMALineThickness);
					EMAPen.EndCap = LineCap.Round;
					disposables.Add(EMAPen);

					this.DrawZeroLine(p, 0);

					// The EMA is drawn first so that the ROC line paints over it.
					if (mEMAPeriods > 1)
						this.DrawLinePlot(p, EMAPen, mEMA.Data, mEMA.DataDefinition["EMA"]);
					this.DrawLinePlot(p, ROCPen, mROC.Data, mROC.DataDefinition["ROC"]);
					}
				}
			catch (Exception error)
				{
				Tracing.ErrorTrace("RateOfChangeStudy.DrawChartPlot(), Render failed. {0}", error);
				}

			finally
				{ p.Graphics.Restore(gs); }
			}

		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
		#region IDataProvider Members

		public DataDefinition DataDefinition
			{
			// The definition is the static one from BarRateOfChange, matching mData's ROC points.
			// The EMA series is not exposed through this provider.
			get { return BarRateOfChange.DataDef; }
			}

		public IDataSource Data
			{
			get { return mData; }
			}

		#endregion
		}
	}
