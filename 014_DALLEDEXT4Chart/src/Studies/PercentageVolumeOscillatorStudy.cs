using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.DataProvider.Specialized;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid.Types.Extensions;
using PVO = DALLEDEX.T4Chart.Studies.Computations.Difference;

namespace DALLEDEX.T4Chart.Studies
{
	[StudyAttribute("PVO", "Percentage Volume Oscillator", StudyType.Indicator, StudyCategory.Oscillator,
		Description = "Percentage difference of two volume EMAs that can be used to identify periods of expanding or " +
		              "contracting volume.",
		Enabled = true)]
	[Configurable("Percentage Volume Oscillator Study",
		"Displays a percentage difference of two volume EMAs that can be used to identify periods of " +
		"expanding or contracting volume.", UserDefaults = true)]
	internal class PercentageVolumeOscillatorStudy : Study, IConfigurable2, IConfigurable, IDataProvider
	{
		#region Implementation Data
		[PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.",
			CustomGroup = "Summaries"), DefaultValue(true)]
		public bool DisplaySummary { get; set; } = true;

		[PropertyConfig("Arrange Vertically", "Whether to display the summaries vertically or on a single line.",
			CustomGroup = "Summaries"), DefaultValue(true)]
		public bool ArrangeSummariesVertically { get; set; } = true;

		[PropertyConfig("Display Difference Value", "Display the difference value.", CustomGroup = "Summaries"),
		 DefaultValue(true)]
		public bool DisplayDiffSummary { get; set; } = true;

		[PropertyConfig("Display Signal Value", "Display the signal value.", CustomGroup = "Summaries"),
		 DefaultValue(true)]
		public bool DisplaySignalSummary { get; set; } = true;

		[PropertyConfig("Display Signal Difference Value", "Display the signal difference value.", CustomGroup = "Summaries"),
		 DefaultValue(true)]
		public bool DisplaySigDiffSummary { get; set; } = true;

		private int mPeriods1 = 12;
		private int mPeriods2 = 26;
		private int mSignalLinePeriods = 9;
		private Color mPVOLineColor = Color.Black;
		private int mPVOLineThickness = 2;
		private Color mSignalLineColor = Color.RosyBrown;
		private int mSignalLineThickness = 1;
		private Color mHistogramColor = Color.RosyBrown;
		private bool mShowPVOLine = true;
		private bool mShowSignalLine = true;
		private bool mShowHistogram = true;
		private EMA mEMA1 = null;
		private EMA mEMA2 = null;
		private PVO mPctDiff = null;
		private DataSeries mData = new DataSeries();
		private EMA mPVOEMA = null;
		private PVO mPVOSigDiff = null;

		private CombinedDataSource mCombinedDS = null;
		#endregion

		#region Construction
		public PercentageVolumeOscillatorStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
			: base(chart, interval, market, restoreID, "PVO")
		{
			mData.DataSourceUpdated +=
				(sender, e) => OnDataSourceUpdated(e);
		}
		#endregion

		#region Event Handlers
		/// <summary>
		/// Exceptions from subscribers are traced and swallowed so a faulty consumer cannot break
		/// this study's data updates.
		/// </summary>
		private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
		{
			// forward the data source update event
			if (DataSourceUpdated != null)
			{
				try
				{
					DataSourceUpdated(this, e);
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace("PercentageVolumeOscillatorStudy.OnDataSourceUpdated(), Event handler raised an " +
					                   "unhandled exception: {0}", ex);
				}
			}
		}

		#endregion

		#region Public Properties

		/// <summary>
		/// Bar Size Property => defer to bar interval property of base class.
		/// </summary>
		[RequiresRole(UserRole.Standard)]
		[PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
		[DefaultOverridable(false)]
		public BarInterval BarSize
		{
			get { return BarInterval; }
			set { BarInterval = value; }
		}

		[PropertyConfig("Custom Label", "Custom label for this study.")]
		[DefaultValue("PVO")]
		[DefaultOverridable(false)]
		public string Label
		{
			get { return CustomLabel; }
			set
			{
				// An empty label falls back to the default so the study name shown in summaries is
				// never blank.
				if (value == string.Empty)
				{
					value = "PVO";
				}

				CustomLabel = value;
				OnConfigChanged();
			}
		}

		[PropertyConfig("EMA 1 Periods", "The number of periods to use in computing the first moving average.",
			MinValue = 1, MaxValue = 10000),
		 DefaultValue(12)]
		public int MAPeriods1
		{
			get { return mPeriods1; }
			set
			{
				// The study is only recomputed when the period really changes, since a rebuild
				// recalculates every stage from the whole bar history.
				bool changed = (mPeriods1 != value);
				mPeriods1 = value;
				if (changed)
					RecomputeStudy();
			}
		}

		[PropertyConfig("EMA 2 Periods", "The number of periods to use in computing the second moving average.",
			MinValue = 1, MaxValue = 10000),
		 DefaultValue(26)]
		public int MAPeriods2
		{
			get { return mPeriods2; }
			set
			{
				bool changed = (mPeriods2 != value);
				mPeriods2 = value;
				if (changed)
					RecomputeStudy();
			}
		}

		[PropertyConfig("Signal Line Periods", "The number of periods to use in computing the signal line.",
			MinValue = 1, MaxValue = 10000),
		 DefaultValue(9)]
		public int SignalLinePeriods
		{
			get { return mSignalLinePeriods; }
			set
			{
				bool changed = (mSignalLinePeriods != value);
				mSignalLinePeriods = value;
				if (changed)
					RecomputeStudy();
			}
		}

		[PropertyConfig("Show PVO Line", "Whether the PVO line should be displayed or not."), DefaultValue(true)]
		public bool ShowPVOLine
		{
			get { return mShowPVOLine; }
			set { mShowPVOLine = value; }
		}

		[PropertyConfig("PVO Line Color", "The color to draw the PVO line."), DefaultValue(typeof(Color), "Black")]
		public Color PVOLineColor
		{
			get { return mPVOLineColor; }
			set { mPVOLineColor = value; }
		}

		[PropertyConfig("PVO Line Thickness", "The thickness of the PVO line.", MinValue = 0, MaxValue = 7),
		 DefaultValue(2)]
		public int PVOLineThickness
		{
			get { return mPVOLineThickness; }
			set { mPVOLineThickness = value; }
		}

		[PropertyConfig("Show Signal Line", "Whether the signal line should be displayed or not."), DefaultValue(true)]
		public bool ShowSignalLine
		{
			get { return mShowSignalLine; }
			set { mShowSignalLine = value; }
		}

		[PropertyConfig("Singal Line Color", "The color to draw the signal line."),
		 DefaultValue(typeof(Color), "RosyBrown")]
		public Color SignalLineColor
		{
			get { return mSignalLineColor; }
			set { mSignalLineColor = value; }
		}

		[PropertyConfig("Signal Line Thickness", "The thickness of the signal line.", MinValue = 0, MaxValue = 7),
		 DefaultValue(1)]
		public int SignalLineThickness
		{
			get { return mSignalLineThickness; }
			set { mSignalLineThickness = value; }
		}

		[PropertyConfig("Show Histogram", "Whether the histogram should be displayed or not."), DefaultValue(true)]
		public bool ShowHistogram
		{
			get { return mShowHistogram; }
			set { mShowHistogram = value; }
		}

		[PropertyConfig("Histogram Color", "The color to draw the histogram."),
		 DefaultValue(typeof(Color), "RosyBrown")]
		public Color HistogramColor
		{
			get { return mHistogramColor; }
			set { mHistogramColor = value; }
		}

		public override string Id => UniqueId.ToString();
		#endregion

		#region IStudy Implementation
		public override string StudyName =>
			string.Format("{0}({1},{2},{3})", Label, mPeriods1, mPeriods2, mSignalLinePeriods);

		public override List<Summary> GetSummaries(DateTime time, double? value, bool forceNoVertical)
		{
			// create the summary list
			List<Summary> summaries = new List<Summary>();

			// if summary display is off
			if (!DisplaySummary)
			{
				return summaries;
			}

			// if the plot is empty
			if (mData.Count == 0)
			{
				// add a summary for this study with no value
				summaries.Add(new Summary(SummaryIcon.Line, StudyName, mPVOLineColor));
				return summaries;
			}

			// get the difference value for this time
			PVO.DiffValue diff;
			// DateTime.MaxValue stands for "no cursor time" and selects the latest bar instead of
			// the nearest one.
			if (time != DateTime.MaxValue)
			{
				diff = mData.GetNearestItem(time) as PVO.DiffValue;
			}
			else
			{
				diff = mData.GetLastItem() as PVO.DiffValue;
			}

			// get the signal line value
			EMA.EMAValue emaValue = mPVOEMA.Data[diff.Time] as EMA.EMAValue;

			// get the signal difference value for this time
			PVO.DiffValue sigdiffValue = mPVOSigDiff.Data[diff.Time] as PVO.DiffValue;

			// if we are to arrange vertically
			if (ArrangeSummariesVertically && !forceNoVertical)
			{
				// add the label
				summaries.Add(new Summary(SummaryIcon.Empty, StudyName, mPVOLineColor));

				// add the diff value
				if (DisplayDiffSummary)
				{
					summaries.Add(new Summary(SummaryIcon.Line, string.Format("Diff: {0:N2}", diff.Difference),
						mPVOLineColor));
				}

				// add the signal value
				if (DisplaySignalSummary)
				{
					summaries.Add(new Summary(SummaryIcon.Line, string.Format("Sig: {0:N2}", emaValue?.EMA ?? 0),
						mSignalLineColor));
				}

				// add the signal diff value
				if (DisplaySigDiffSummary)
				{
					summaries.Add(new Summary(SummaryIcon.Bar, string.Format("Delta: {0:N2}", sigdiffValue?.Difference ?? 0),
						mHistogramColor));
				}

				// return the summaries
				return summaries;
			}

			// otherwise we are concatenating all information on a single line
			else
			{
				// create a list of strings to concatenate
				List<string> values = new List<string>();

				// add the diff value
				if (DisplayDiffSummary)
				{
					values.Add(string.Format("Diff: {0:N2}", diff.Difference));
				}

				// add the signal value
				if (DisplaySignalSummary)
				{
					values.Add(string.Format("Sig: {0:N2}", emaValue?.EMA ?? 0));
				}

				// add the signal diff value
				if (DisplaySigDiffSummary)
				{
					values.Add(string.Format("Delta: {0:N2}", sigdiffValue?.Difference ?? 0));
				}

				// only add the line if there are values
				if (values.Count > 0)
				{
					// add a summary for this study
					summaries.Add(new Summary(SummaryIcon.Line,
						$"{StudyName} {string.Join(" ", values)}",
						mPVOLineColor));
				}
				else
				{
					summaries.Add(new Summary(SummaryIcon.Line, StudyName, mPVOLineColor));
				}

				// return the summaries
				return summaries;
			}
		}

		public override StudyPosition DefaultPosition => StudyPosition.Separate;

		public override IValueScale CreateValueScale()
		{
			// create the options for this scale
			ValueScaleOptions options = new ValueScaleOptions();

			// create the scale
			ValueScale scale = new ValueScale(Panel, options);

			// specify a default number of decimals
			scale.Decimals = 2;

			// return the new scale
			return scale;
		}

		public override Range<double> GetScaleValueRange(TimeRange range)
		{
			// start with an empty range
			Range<double> valueRange = Range<double>.Empty;

			// if displaying PVO line then expand range with it
			if (mShowPVOLine)
			{
				valueRange = valueRange.Expanded(mData.GetValueRange(range));
			}

			// if displaying Signal line then expand range with it
			if (mShowSignalLine && mPVOEMA != null && mPVOEMA.Data is DataSeries)
			{
				valueRange = valueRange.Expanded(((DataSeries) mPVOEMA.Data).GetValueRange(range));
			}

			// if displaying Histogram then expand range with it
			if (mShowHistogram && mPVOSigDiff != null && mPVOSigDiff.Data is DataSeries)
			{
				valueRange = valueRange.Expanded(((DataSeries) mPVOSigDiff.Data).GetValueRange(range));
			}

			// check if we got an empty range
			if (valueRange.IsEmpty)
			{
				valueRange = mData.GetValueRange(range);
			}

			// return the range
			return valueRange;
		}

		public override TimeRange GetTimeRange()
		{
			// return the time range of the data
			return mData.SeriesTimeRange;
		}

		/// <summary>
		/// The signal line is an EMA of the PVO, so it needs the longest volume EMA warmed up
		/// first; with the defaults 26 + 9 gives 35 bars of history.
		/// </summary>
		public override int PreceedingIntervals =>
			// the longest average plus the signal line periods
			Math.Max(mPeriods1, mPeriods2) + mSignalLinePeriods;
		#endregion

		#region Painting

		public override void Paint(PaintArgs p)
		{
			// draw the PVO study
			DrawChartPlot(p);
		}
		#endregion

		#region Implementation
		protected override void OnUpdateStudy()
		{
			// if core data does not exist yet, create and compute
			if (mEMA1 == null)
			{
				// cache the provider and the periods
				BarDataProvider bd = BarDataProvider;
				// The two EMA periods are sorted so mEMA1 is always the shorter one, whichever way
				// round the user entered them; with 26 and 12 the percent difference is still
				// taken as EMA(12) against EMA(26), so swapping the settings gives the same
				// oscillator.
				int per1 = Math.Min(mPeriods1, mPeriods2);
				int per2 = Math.Max(mPeriods1, mPeriods2);

				// generate the deps
				mEMA1 = new EMA(bd.Data, bd.DataDefinition["VOLUME"], per1);
				mEMA2 = new EMA(bd.Data, bd.DataDefinition["VOLUME"], per2);
				// mData is handed in as the output series of the percent difference, so mData is
				// the PVO line itself; its DataSourceUpdated event is what this study forwards to
				// consumers, and the summary and time range read from it.
				mPctDiff = new PVO(mEMA1, mEMA1.DataDefinition["EMA"], mEMA2, mEMA2.DataDefinition["EMA"],
					PVO.DifferenceType.PercentDifference, mData);
				mPVOEMA = new EMA(mPctDiff, mPctDiff.DataDefinition["DIFF"], mSignalLinePeriods);
				mPVOSigDiff = new PVO(mPctDiff, mPctDiff.DataDefinition["DIFF"], mPVOEMA, mPVOEMA.DataDefinition["EMA"],
					PVO.DifferenceType.Difference);

				// force a recompute
				mEMA1.ReCompute();
				mEMA2.ReCompute();
				mPctDiff.ReCompute();
				mPVOEMA.ReCompute();
				mPVOSigDiff.ReCompute();

				this.BuildCombinedDataSource();
			}
			else
			{
				// update all
				mEMA1.Update();
				mEMA2.Update();
				mPctDiff.Update();
				mPVOEMA.Update();
				mPVOSigDiff.Update();
			}
		}

		protected override void OnRecomputeStudy()
		{
			// cache the provider and the periods
			BarDataProvider bd = BarDataProvider;
			int per1 = Math.Min(mPeriods1, mPeriods2);
			int per2 = Math.Max(mPeriods1, mPeriods2);

			// generate the deps
			mEMA1 = new EMA(bd.Data, bd.DataDefinition["VOLUME"], per1);
			mEMA2 = new EMA(bd.Data, bd.DataDefinition["VOLUME"], per2);
			mPctDiff = new PVO(mEMA1, mEMA1.DataDefinition["EMA"], mEMA2, mEMA2.DataDefinition["EMA"],
				PVO.DifferenceType.PercentDifference, mData);
			mPVOEMA = new EMA(mPctDiff, mPctDiff.DataDefinition["DIFF"], mSignalLinePeriods);
			mPVOSigDiff = new PVO(mPctDiff, mPctDiff.DataDefinition["DIFF"], mPVOEMA, mPVOEMA.DataDefinition["EMA"],
				PVO.DifferenceType.Difference);

			// recompute all
			mEMA1.ReCompute();
			mEMA2.ReCompute();
			mPctDiff.ReCompute();
			mPVOEMA.ReCompute();
			mPVOSigDiff.ReCompute();

			this.BuildCombinedDataSource();
		}

		/// <summary>
		/// Builds the combined data source that DataDefinition and Data read from.
		/// </summary>
		private void BuildCombinedDataSource()
		{
			// create the PVO data definition
			DataDefinition pvodef = new DataDefinition("Difference", typeof (PVO.DiffValue));
			pvodef.AddDataField(new DataField<PVO.DiffValue, double>("Diff", (v) => v.Difference, true, "{0:N2}", false, true));

			// create the signal line data definition
			DataDefinition sgldef = new DataDefinition("Signal", typeof (EMA.EMAValue));
			sgldef.AddDataField(new DataField<EMA.EMAValue, double>("Sig", (v) => v.EMA, true, "{0:N2}", false, true));

			// create the delta data definition
			DataDefinition deldef = new DataDefinition("Delta", typeof (PVO.DiffValue));
			deldef.AddDataField(new DataField<PVO.DiffValue, double>("Delta", (v) => v.Difference, true, "{0:N2}", false, true));

			// create the combined data set
			mCombinedDS = new CombinedDataSource("PVO");
			mCombinedDS.AddDataSource("Diff", mPctDiff.Data, pvodef);
			mCombinedDS.AddDataSource("Sig", mPVOEMA.Data, sgldef);
			mCombinedDS.AddDataSource("Delta", mPVOSigDiff.Data, deldef);

		}

		protected override void OnResetStudy()
		{
			// reset the data
			mData.Clear();

			// if the deps exist
			if (mEMA1 != null)
			{
				// reset them
				mEMA1.Reset();
				mEMA2.Reset();
				mPctDiff.Reset();
				mPVOEMA.Reset();
				mPVOSigDiff.Reset();
			}
		}

		public string ObjectName => StudyName;

		public string ObjectId => Id;

		public string Category => Panel.Category;

		public IConfigCategory ConfigCategory => Panel.ConfigCategory;

		public bool FilterProperty(string propertyname)
		{
			return IsPropertyFiltered(propertyname);
		}

		public bool IsEnabled(string propertyname)
		{
			// The summary detail options are only editable while summaries are displayed at all.
			if (propertyname == "ArrangeSummariesVertically" ||
			    propertyname == "DisplayDiffSummary" ||
			    propertyname == "DisplaySignalSummary" ||
			    propertyname == "DisplaySigDiffSummary")
			{
				// these properties are dependent on the DisplaySummary prop
				return DisplaySummary;
			}
			else
			{
				return IsPropertyEnabled(propertyname);
			}

		}

		private void DrawChartPlot(PaintArgs p)
		{
			// a buffered paint should clear the plot's hit cache
			if (p.IsBuffered)
				ClearHitCache();

			// if we could not get a valid range then bail
			if (p.PlotRange.IsEmpty || mEMA1 == null || mData.Count < 2)
				return;

			// The outer state is restored in finally so any setting changed while drawing never
			// leaks to later studies, even after an error.
			GraphicsState gstate = p.Graphics.Save();
			try
			{
				// catch rendering errors
				try
				{
					// create some pens and a brush
					using (DisposableCollection disposables = new DisposableCollection())
					{
						// create and cache the pvo line
						Pen pvopen = new Pen(mPVOLineColor, mPVOLineThickness);
						pvopen.EndCap = LineCap.Round;
						disposables.Add(pvopen);

						// create and cache the signal line
						Pen signalpen = new Pen(mSignalLineColor, mSignalLineThickness);
						signalpen.EndCap = LineCap.Round;
						disposables.Add(signalpen);

						// create and cache the histogram lines
						Pen hispen = new Pen(mHistogramColor.Darken(10));
						disposables.Add(hispen);

						// create and cache the histogram brush
						Brush hisbrush = new SolidBrush(mHistogramColor);
						disposables.Add(hisbrush);

						// if we are to draw the histogram
						if (mShowHistogram)
							// draw the histogram plot
							this.DrawHistogramPlot(p, hispen, hisbrush, mPVOSigDiff.Data, mPVOSigDiff.DataDefinition["DIFF"]);

						// save the graphics state
						GraphicsState gstate2 = p.Graphics.Save();

						try
						{
							// catch rendering errors
							try
							{
								// set the smoothing mode
								p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;

								// determine the zero line y position
								float zeroY = (int)Math.Round(p.ValueScale.ValuePosition(0), 0);

								// create the zero pen, black, width of 1, dashed
								Pen zeroPen = new Pen(Color.Black);
								zeroPen.DashStyle = DashStyle.Dash;
								disposables.Add(zeroPen);

								// draw the zero line
								p.Graphics.DrawLine(zeroPen, p.PlotRect.Left, zeroY, p.PlotRect.Right, zeroY);
							}
							catch (Exception e)
							{
								Tracing.ErrorTrace("PercentageVolumeOscillatorStudy.DrawChartPlot(), Render failed. {0}", e);
							}
						}
						finally
						{
							p.Graphics.Restore(gstate2);
						}

						// if we are to draw the signal line
						if (mShowSignalLine)
						{
							// draw the signal line plot
							this.DrawLinePlot(p, signalpen, mPVOEMA.Data, mPVOEMA.DataDefinition["EMA"]);
						}

						// if we are to draw the PVO line
						if (mShowPVOLine)
						{
							// draw the line plot
							this.DrawLinePlot(p, pvopen, mPctDiff.Data, mPctDiff.DataDefinition["DIFF"]);
						}
					}
				}
				catch (Exception e)
				{
					Tracing.ErrorTrace("PercentageVolumeOscillatorStudy.DrawChartPlot(), Render failed. {0}", e);
				}

			}
			finally
			{
				p.Graphics.Restore(gstate);
			}
		}
		#endregion

		#region IDataProvider
		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		public DataDefinition DataDefinition => mCombinedDS.DataDefinition;

		public IDataSource Data => mCombinedDS;
		#endregion
	}
}
