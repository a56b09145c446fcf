/*
 * Computes a full stochastic oscillator over the study's bar series and draws it in its own panel
 * on a fixed 0–100 scale. For each bar with a full window of Periods bars, a raw %K places the
 * close within that window's high–low range; its average over KSmoothingPeriods gives K, and K's
 * average over DSmoothingPeriods gives D, with -1 marking values that cannot be formed yet.
 * Results live in one DataSeries of STOValue points that is shared by computation, painting,
 * summaries and the IDataProvider surface. A recompute clears the series and starts at bar 0,
 * while an update drops points newer than the base data point and resumes from the last one kept.
 * Painting draws history in the buffered pass and only the newest segment in the unbuffered pass.
 */
namespace DALLEDEX.T4Chart.Studies {
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Drawing.Drawing2D;
	using System.ComponentModel;
	using System.Linq;
	using System.Timers;

	using DALLEDEX;
	using DALLEDEX.T4Chart.ChartData;
	using DALLEDEX.T4Chart.DataProvider;
	using DALLEDEX.T4Chart.MarketData;
	using DALLEDEX.T4Grid.Configuration;
	using DALLEDEX.T4Chart.Util;

	/// <summary>
	/// The study's output is bounded to 0–100 and shown in a separate panel, so its scale never
	/// depends on the price data of the main chart.
	/// </summary>
	[Study("STO", "Full Stochastic Oscillator", StudyType.Indicator, StudyCategory.Oscillator, Description = "A full stochastic oscillator.", Enabled = true)]
	[Configurable("STO", "Full Stochastic Oscillator", UserDefaults = true)]
	[ChartTypeSupported(ChartType.Renko, true)]
	[ChartTypeSupported(ChartType.PointAndFigure, true)]
	[SupportsPiggyback("PiggybackMA")]
	class StochasticOscillatorFullStudy : Study, IConfigurable2, IConfigurable, IDataProvider {
		
		// Summary Options
		private Boolean displaysummary_ = true;
		private Boolean arrangeVertical_ = true;
		private Boolean displaypctKsummary_ = true;
		private Boolean displaypctDsummary_ = true;
	    
		/// <summary>
		/// One definition shared by every instance; its STOk and STOd fields are added once by the
		/// static constructor.
		/// </summary>
		private static readonly DataDefinition DataDef = new DataDefinition("STO", typeof(STOValue));
        


		#region Config Parameters

		[PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup="Summaries")]
		[System.ComponentModel.DefaultValue(true)]
		public Boolean DisplaySummary {
			get {
				return displaysummary_;
			}
			set {
				displaysummary_ = value;
			}
		}

		[PropertyConfig("Arrange Vertically", "Whether to display the summaries vertically or on a single line.", CustomGroup="Summaries")]
		[System.ComponentModel.DefaultValue(true)]
		public Boolean ArrangeSummariesVertically {
			get {
				return arrangeVertical_;
			}
			set {
				arrangeVertical_ = value;
			}
		}
		
		[PropertyConfig("Display %K Value", "Display the oscillator value.", CustomGroup="Summaries")]
		[System.ComponentModel.DefaultValue(true)]
		public Boolean DisplayPctKSummary {
			get {
				return displaypctKsummary_;
			}
			set {
				displaypctKsummary_ = value;
			}
		}

		[PropertyConfig("Display %D Value", "Display the oscillator value.", CustomGroup="Summaries")]
		[System.ComponentModel.DefaultValue(true)]
		public Boolean DisplayPctDSummary {
			get {
				return displaypctDsummary_;
			}
			set {
				displaypctDsummary_ = value;
			}
		}
		#endregion

		#region Constructor
		public StochasticOscillatorFullStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
			: base(chart, interval, market, restoreID, "STO") {

			// Re-raises the series' own update events through OnDataSourceUpdated, so
			// IDataProvider subscribers see this study as the sender.
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

		public StochasticOscillatorFullStudy(BarDataSeries series)
			: base(series) {
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}
        #endregion

        #region Event Handlers

        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e) {
			
			// An exception from a subscriber is traced and swallowed, so one failing listener does
			// not abort the series update that raised the event.
			if (DataSourceUpdated != null) {
				try {
					DataSourceUpdated(this, e);
				} catch (Exception ex) {
					Tracing.ErrorTrace("StochasticOscillatorFullStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
				}
			}
			
		}
		#endregion

		#region IStudy interface members

		[DALLEDEX.T4Chart.Configuration.RequiresRole(UserRole.Standard)]
		[PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
		[DefaultOverridable(false)]
		public BarInterval BarSize {
			set { this.BarInterval = value; }
			get { return this.BarInterval; }
		}

		[PropertyConfig("Custom Label", "Custom label for this study.")]
		[System.ComponentModel.DefaultValue("STO")]
		[DefaultOverridable(false)]
		public string Label {
			set {
				// Only an empty string falls back to "STO"; null is stored as given.
				if (value == string.Empty) value = "STO";
				this.CustomLabel = value;
				this.OnConfigChanged();
			}
			
			get { 
				return this.CustomLabel;
			}
		}
		[PropertyConfig("Periods", "The number of periods to use in computing the stochastics.", MinValue=1, MaxValue=10000)]
		[System.ComponentModel.DefaultValue(14)]
		public int Periods {
			set {
				// The 1–10000 range is only declared on the attribute and the setter does not
				// clamp. A recompute runs only when the value really changes, while
				// OnConfigChanged fires on every assignment.
				bool changed = (mPeriods != value);
				mPeriods = value;
				if (changed)
					this.RecomputeStudy();
				this.OnConfigChanged();
			}
			get { return mPeriods; }
		}

		[PropertyConfig("K Smoothing Periods", "The number of periods to smooth the K value.", MinValue=1, MaxValue=10000)]
		[System.ComponentModel.DefaultValue(3)]
		public int KSmoothingPeriods {
			set {
				bool changed = (mKSmoothing != value);
				mKSmoothing = value;
				if (changed) this.RecomputeStudy();
				this.OnConfigChanged();
			}
			get { return mKSmoothing; }
		}

		[PropertyConfig("D Smoothing Periods", "The number of periods to smooth the D value..", MinValue=1, MaxValue=10000)]
		[System.ComponentModel.DefaultValue(3)]
		public int DSmoothingPeriods {
			set {
				bool changed = (mDSmoothing != value);
				mDSmoothing = value;
				if (changed) this.RecomputeStudy();
				this.OnConfigChanged();
			}
			get { return mDSmoothing; }
		}


		[PropertyConfig("K Line Color", "The color to draw the K line of this study.")]
		[System.ComponentModel.DefaultValue(typeof(Color), "Black")]
		public Color KLineColor {
			// Colours and thickness take effect at the next paint and trigger no recompute,
			// because they do not alter computed values.
			set { mKLineColor = value; }
			get { return mKLineColor; }
		}


		[PropertyConfig("D Line Color", "The color to draw the D line of this study.")]
		[System.ComponentModel.DefaultValue(typeof(Color), "Red")]
		public Color DLineColor {
			set { mDLineColor = value; }
			get { return mDLineColor; }
		}

		[PropertyConfig("Line Thickness", "The thickness of the line.", MinValue = 0, MaxValue = 7)]
		[System.ComponentModel.DefaultValue(1)]
		public int LineThickness {
			set { mLineThickness = value; }
			get { return mLineThickness; }
		}


		public override string Id {
			get { return this.UniqueId.ToString(); }
		}
		public override string StudyName {
			// With the defaults this reads "STO (14,3,3)".
			get { return String.Format("{0} ({1},{2},{3})", Label, mPeriods, mKSmoothing, mDSmoothing); }
		}
		public override List<Summary> GetSummaries(DateTime time,  double? value, bool forceNoVertical)
		{
			List<Summary> sum = new List<Summary>();

			if (!DisplaySummary)
				return sum;

			// With no computed points only the study name is shown, since there is no K or D to
			// format.
			if (mData.Count == 0) {
				sum.Add(new Summary(SummaryIcon.Line, this.StudyName, KLineColor));
				return sum;
			}

			STOValue stov = null;
			
			// DateTime.MaxValue is the signal to show the latest values rather than those nearest
			// a cursor time.
			if (time != DateTime.MaxValue)
				stov = mData.GetNearestItem(time);
			else
				stov = mData.GetLastItem();

			// Vertical layout gives the name with %K on one row and %D on its own row in the D
			// colour; otherwise everything is joined on one row, e.g. "STO (14,3,3) %K: 23.45 %D:
			// 30.10".
			if (ArrangeSummariesVertically && !forceNoVertical) {
				if (DisplayPctKSummary)
					sum.Add(new Summary(SummaryIcon.Line, String.Format("{0} %K: {1:N2}", StudyName, stov.K), mKLineColor));
				else
					sum.Add(new Summary(SummaryIcon.Line, StudyName, mKLineColor));

				if (DisplayPctDSummary)
					sum.Add(new Summary(SummaryIcon.Line, String.Format("%D: {0:N2}", stov.D), mDLineColor));
			} else {
				List<String> strs = new List<string>();
				if (DisplayPctKSummary)
					strs.Add(String.Format("%K: {0:N2}", stov.K));
				if (DisplayPctDSummary)
					strs.Add(String.Format("%D: {0:N2}", stov.D));

				if (strs.Count > 0)
					sum.Add(new Summary(SummaryIcon.Line, String.Format("{0} {1}", StudyName, String.Join(" ", strs)), mKLineColor));
				else
					sum.Add(new Summary(SummaryIcon.Line, StudyName, mKLineColor));
			}
			

			return sum;
		}

		public override StudyPosition DefaultPosition { get { return StudyPosition.Separate; } }
		
		public override DALLEDEX.T4Chart.Scales.IValueScale CreateValueScale()
		{
			DALLEDEX.T4Chart.Scales.ValueScaleOptions valueopts = new DALLEDEX.T4Chart.Scales.ValueScaleOptions();
			// ScaleTight keeps the value scale fitted to the reported range.
			valueopts.BehaviorOptions |= ScaleBehavior.ScaleTight;
			
			DALLEDEX.T4Chart.Scales.ValueScale vscale = new DALLEDEX.T4Chart.Scales.ValueScale(this.Panel, valueopts);
			
			return vscale;
		}
		
		public override DALLEDEX.T4Grid.Types.Range<double> GetScaleValueRange(TimeRange range) {
			// Always 0 to 100 whatever the visible time range, because the oscillator is a
			// percentage of the high–low range.
			return new DALLEDEX.T4Grid.Types.Range<double>(0, 100);
		}

		public override TimeRange GetTimeRange() {
			return mData.SeriesTimeRange;
		}

		/// <summary>
		/// Reports Periods as the number of earlier intervals this study asks for, matching the
		/// window the raw %K needs.
		/// </summary>
		public override int PreceedingIntervals { get { return Periods; } }

		/// <summary>
		/// A first update with no data computes everything; later updates resume from a kept point
		/// instead of starting again.
		/// </summary>
		protected override void OnUpdateStudy() {

			if (mData.Count == 0)
				ComputeStudy(null);
			else {
				// We wil need to compute based on last valid start time.
				BarDataSeries series = BarData;		// note that this does not clone, it gets a reference to the barseries

				STOValue lastPoint = null;

				if (series != null) {

					// Points later than the base data point's time are removed from the end of the
					// series one by one, so values for bars that may have changed are computed
					// again.
					IBarDataPoint lastbase = series.GetExData("BaseDataPoint") as IBarDataPoint;


					if (lastbase != null) {
						STOValue mylastptvalid = mData.GetLastItem();

						while (mylastptvalid != null) {
							if (mylastptvalid.Time <= lastbase.Time)
								break;

							mData.RemoveDataPoint(mylastptvalid);

							mylastptvalid = mData.GetLastItem();
						}

						lastPoint = mylastptvalid;
					}
				}

				// With no bar series or no base data point, the update resumes from the last
				// stored point.
				if (lastPoint == null)
					lastPoint = mData.GetLastItem();
				
				// ComputeStudy starts at lastPoint's DataIndex, so that bar is computed again
				// along with every later one.
				ComputeStudy(lastPoint);
			}
		}

		protected override void OnRecomputeStudy() {
			// Clearing first means ComputeStudy(null) rebuilds the series from bar 0 with empty
			// queues.
			mData.Clear();
			ComputeStudy(null);
		}

		public override void Paint(PaintArgs p) {
			DrawChartPlot(p);
		}

		protected override void OnResetStudy() {
			mData.Clear();
		}
		
		public string ObjectName { get { return StudyName; } }
		public string ObjectId { get { return Id; } }
		public string Category { get { return Panel.Category; } }
		public IConfigCategory ConfigCategory { get { return Panel.ConfigCategory; } }

		public bool FilterProperty(String propertyname) {
			return IsPropertyFiltered(propertyname);
		}
		public bool IsEnabled(String propertyname) {
			// The %K and %D summary options are editable only while the summary itself is turned
			// on.
			if (propertyname == "DisplayPctKSummary" || propertyname == "DisplayPctDSummary")
				return DisplaySummary;

			return IsPropertyEnabled(propertyname);
		}
		#endregion

		#region Public  Properties

		public DataSeries<STOValue> DataSeries {
			get { return mData; }
		}
		#endregion
		
		#region Chart Plot Method

		/// <summary>
		/// The buffered pass draws guide lines and every segment except the one ending at the last
		/// point; the unbuffered pass draws only that last segment, so the newest bar can be
		/// redrawn without repainting history.
		/// </summary>
		private void DrawChartPlot(PaintArgs p) {
			// Hit regions are cleared only in the buffered pass, where all segments are registered
			// again.
			if (p.IsBuffered)
				ClearHitCache();


			if (p.PlotRange.IsEmpty || mData.Count == 0)
				return;

			// The graphics state is restored in finally, so a render error leaves no change to the
			// shared Graphics object.
			GraphicsState saved = p.Graphics.Save();
			try {
				// Pens added to the collection are disposed when the block ends, including after
				// an exception.
				using (var disposables = new DisposableCollection()) {
					Pen kpen = new Pen(mKLineColor, mLineThickness);
					kpen.EndCap = LineCap.Round;
					disposables.Add(kpen);
	
					Pen dpen = new Pen(mDLineColor, mLineThickness);
					dpen.EndCap = LineCap.Round;
					disposables.Add(dpen);
	
					// Bounds draw
					Pen boundPen = new Pen(Color.DarkGray);
					boundPen.DashStyle = DashStyle.Dash;
					disposables.Add(boundPen);
	
					STOValue prev = null;
					STOValue lastrec = mData.GetLastItem();
	
					if (p.IsBuffered) {
						// Guide lines at 20, 50 and 80; the outer two are solid dark grey and the
						// middle one is dashed.
						int cpos = (int)Math.Round(p.ValueScale.ValuePosition(20), 0);
						int midpos = (int)Math.Round(p.ValueScale.ValuePosition(50), 0);
						int tpos = (int)Math.Round(p.ValueScale.ValuePosition(80), 0);
	
						p.Graphics.DrawLine(Pens.DarkGray, p.PlotRect.Left, cpos, p.PlotRect.Right, cpos);
						p.Graphics.DrawLine(boundPen, p.PlotRect.Left, midpos, p.PlotRect.Right, midpos);
						p.Graphics.DrawLine(Pens.DarkGray, p.PlotRect.Left, tpos, p.PlotRect.Right, tpos);


						foreach (STOValue cstoval in mData.PointsBetween(p.PlotRange)) {
							// The segment ending at the last point is left to the unbuffered pass,
							// so the loop stops before drawing it.
							if (cstoval == lastrec)
								break;
							
							if (prev == null) {
								prev = cstoval;
							} else {
								// A start value of -1 means D was not yet defined at that bar, so
								// no segment is drawn from it.
								if (prev.D >= 0) {
									int csx1 = (int)Math.Round(p.TimeScale.GetTimePosition(prev.Time), 0);
									int csx2 = (int)Math.Round(p.TimeScale.GetTimePosition(cstoval.Time), 0);
									int csy1 = (int)Math.Round(p.ValueScale.ValuePosition(prev.D), 0);
									int csy2 = (int)Math.Round(p.ValueScale.ValuePosition(cstoval.D), 0);
	
									p.Graphics.DrawLine(dpen, csx1, csy1, csx2, csy2);
									RegisterObjectRegion(new LineRegion(csx1, csy1, csx2, csy2));
								}
								if (prev.K >= 0) {
									int csx1 = (int)Math.Round(p.TimeScale.GetTimePosition(prev.Time), 0);
									int csx2 = (int)Math.Round(p.TimeScale.GetTimePosition(cstoval.Time), 0);
									int csy1 = (int)Math.Round(p.ValueScale.ValuePosition(prev.K), 0);
									int csy2 = (int)Math.Round(p.ValueScale.ValuePosition(cstoval.K), 0);
	
									p.Graphics.DrawLine(kpen, csx1, csy1, csx2, csy2);
									RegisterObjectRegion(new LineRegion(csx1, csy1, csx2, csy2));
								}
								prev = cstoval;
							}
						}
					} else {
						// The unbuffered pass needs the point just before the last one to draw the
						// final segment.
						prev = mData.GetPreceedingItem(lastrec.Time);
						if (prev != null) {
							TimeRange myrange = new TimeRange(prev.Time, lastrec.Time);
							// The segment is skipped when it lies fully outside the visible time
							// range.
							if (p.PlotRange.Intersects(myrange)) {
								if (prev.D >= 0) {
									int csx1 = (int)Math.Round(p.TimeScale.GetTimePosition(prev.Time), 0);
									int csx2 = (int)Math.Round(p.TimeScale.GetTimePosition(lastrec.Time), 0);
									int csy1 = (int)Math.Round(p.ValueScale.ValuePosition(prev.D), 0);
									int csy2 = (int)Math.Round(p.ValueScale.ValuePosition(lastrec.D), 0);
									p.Graphics.DrawLine(dpen, csx1, csy1, csx2, csy2);
									RegisterObjectRegion(new LineRegion(csx1, csy1, csx2, csy2));
								}
								if (prev.K >= 0) {
									int csx1 = (int)Math.Round(p.TimeScale.GetTimePosition(prev.Time), 0);
									int csx2 = (int)Math.Round(p.TimeScale.GetTimePosition(lastrec.Time), 0);
									int csy1 = (int)Math.Round(p.ValueScale.ValuePosition(prev.K), 0);
									int csy2 = (int)Math.Round(p.ValueScale.ValuePosition(lastrec.K), 0);
									p.Graphics.DrawLine(kpen, csx1, csy1, csx2, csy2);
									RegisterObjectRegion(new LineRegion(csx1, csy1, csx2, csy2));
								}

								// when chart interval != study interval, the stoch value pin-spikes at the last bar of the chart.
								// we'll do this last update on the last bar of the chart.
								if (!BarInterval.Equals(p.ChartInterval) && p.LastBarTime > lastrec.Time) {
									// Both ends use lastrec's values, so the extension out to the
									// chart's last bar is a horizontal line.
									if (lastrec.D >= 0) {
										int csx1 = (int)Math.Round(p.TimeScale.GetTimePosition(lastrec.Time), 0);
										int csx2 = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);
										int csy1 = (int)Math.Round(p.ValueScale.ValuePosition(lastrec.D), 0);
										int csy2 = (int)Math.Round(p.ValueScale.ValuePosition(lastrec.D), 0);
										p.Graphics.DrawLine(dpen, csx1, csy1, csx2, csy2);
										RegisterObjectRegion(new LineRegion(csx1, csy1, csx2, csy2));
									}
									if (lastrec.K >= 0) {
										int csx1 = (int)Math.Round(p.TimeScale.GetTimePosition(lastrec.Time), 0);
										int csx2 = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);
										int csy1 = (int)Math.Round(p.ValueScale.ValuePosition(lastrec.K), 0);
										int csy2 = (int)Math.Round(p.ValueScale.ValuePosition(lastrec.K), 0);
										p.Graphics.DrawLine(kpen, csx1, csy1, csx2, csy2);
										RegisterObjectRegion(new LineRegion(csx1, csy1, csx2, csy2));
									}
								}
							}
						}
					}
				}
			} catch (Exception ex) {
				Tracing.ErrorTrace("StochasticOscillatorFullStudy.DrawChartPlot(), Render error. {0}", ex);
			} finally {
				p.Graphics.Restore(saved);
			}
		}

		#endregion

	

		#region Study Computations

		/// <summary>
		/// One computed bar: KFast is the raw %K, K and D are the smoothed lines, and -1 marks a
		/// line not yet defined. DataIndex is the bar's index in the bar series, used to resume
		/// computation. Value exposes K, while IDataSourceValue.Value returns the whole point.
		/// </summary>
		public class STOValue : IDataPointValue, IDataPoint, IDataSourceValue {
			private readonly DateTime mTime;
			
			public readonly double KFast;  
			public readonly double K = -1.0;
			public readonly double D = -1.0;
			public readonly int DataIndex;

			public STOValue(DateTime time, double kfast, double k, double d, int idx) {
				this.mTime = time;
				this.KFast = kfast;
				this.K = k;
				this.D = d;
				this.DataIndex = idx;
			}

			public double Value {
				get { return K; }
			}

			public DateTime Time {
				get { return mTime; }
			}

			object IDataSourceValue.Value {
				get { return this; }
			}
		}

		private int mPeriods = 14;
		private int mKSmoothing = 3;
		private int mDSmoothing = 3;
		private Color mKLineColor = Color.Black;
		private Color mDLineColor = Color.Red;
		private int mLineThickness = 1;

		/// <summary>
		/// Owned by this study; cleared on reset and recompute and trimmed from the end on update.
		/// </summary>
		private DataSeries<STOValue> mData = new DataSeries<STOValue>();

		/// <summary>
		/// Walks bars from startpt's DataIndex, or from 0 when startpt is null, adding a point for
		/// each bar that has a full window. Four rolling queues hold highs, lows, raw %K and K.
		/// </summary>
		private void ComputeStudy(STOValue startpt) {

			int startIndex = 0;

			Queue<double> hqueue = new Queue<double>();
			Queue<double> lqueue = new Queue<double>();
			Queue<double> kfqueue = new Queue<double>();
			Queue<double> kqueue = new Queue<double>();

			BarDataSeries series = BarData;		// note that this does not clone, it gets a reference to the barseries

			if (series != null) {
				// BeginUpdate and EndUpdate bracket the whole pass, with EndUpdate in finally so
				// the batch closes even on failure.
				mData.BeginUpdate();

				try {
					// populate the initial queues for computing moving average
					if (startpt != null) {
						startIndex = startpt.DataIndex;

						// Refills the queues from up to the longest window of earlier bars.
						// Example: Periods 14, smoothing 3 and 3, startIndex 100 gives cstart 87;
						// bars 87–99 are loaded, and bar 100 completes a 14-bar window.
						int pereq = Math.Max(mPeriods, Math.Max(mKSmoothing, mDSmoothing));
						int cstart = Math.Max(0, startIndex - pereq + 1);

						for (int i = cstart; i < startIndex; i++) {
							IBarDataPoint cdp = series[i];

							hqueue.Enqueue(cdp.High);
							lqueue.Enqueue(cdp.Low);

							// Stored points are looked up by time so the smoothing queues resume
							// with earlier values; only defined K (>= 0) goes into the K queue.
							STOValue stov = mData[cdp.Time] as STOValue;

							if (stov != null) {
								kfqueue.Enqueue(stov.KFast);
								if (kfqueue.Count > mKSmoothing)
									kfqueue.Dequeue();

								if (stov.K >= 0) {
									kqueue.Enqueue(stov.K);
									if (kqueue.Count > mDSmoothing)
										kqueue.Dequeue();
								}
							}
						}
					}

					for (int j = startIndex; j < series.Count; j++) {
						IBarDataPoint pt = series[j];

						hqueue.Enqueue(pt.High);
						lqueue.Enqueue(pt.Low);

						// Highs and lows are trimmed together, so both queues always cover the
						// same bars.
						while (hqueue.Count > mPeriods) {
							hqueue.Dequeue();
							lqueue.Dequeue();
						}

						// No point is added until Periods bars are present, so the first Periods-1
						// bars have no value.
						if (hqueue.Count == mPeriods) {
							double mx = (double)hqueue.Peek();
							foreach (double h in hqueue) {
								mx = Math.Max(mx, h);
							}

							double mn = (double)lqueue.Peek();
							foreach (double l in lqueue) {
								mn = Math.Min(mn, l);
							}

							// A flat window (high equals low) yields 50. Example: high 110, low
							// 100, close 108 gives 100 * 8 / 10 = 80.
							double val = 50;

							if (mx != mn)
								val = 100 * ((pt.Close - mn) / (mx - mn));

							kfqueue.Enqueue(val);
							while (kfqueue.Count > mKSmoothing)
								kfqueue.Dequeue();

							// K averages the last KSmoothingPeriods raw values and D averages the
							// last DSmoothingPeriods K values. With 14, 3 and 3, bar 13 gets K and
							// D of -1, K first appears at bar 15, and D first appears at bar 17.
							if (kfqueue.Count == mKSmoothing) {
								double kv = 0;
								foreach (double kf in kfqueue) {
									kv += kf;
								}
								kv /= mKSmoothing;

								kqueue.Enqueue(kv);
								while (kqueue.Count > mDSmoothing)
									kqueue.Dequeue();

								if (kqueue.Count == mDSmoothing) {
									double dv = 0;
									foreach (double k in kqueue) {
										dv += k;
									}
									dv /= mDSmoothing; 
									mData.AddDataPoint(new STOValue(series[j].Time, val, kv, dv, j));

								} else {
									mData.AddDataPoint(new STOValue(series[j].Time, val, kv, -1, j));
								}

							} else {
								mData.AddDataPoint(new STOValue(series[j].Time, val, -1, -1, j));
							}

						}

					}
				} catch (Exception ex) {
					// A failure is traced, and points already added during this pass stay in the
					// series.
					Tracing.ErrorTrace("StochasticOscillatorFullStudy.ComputeStudy(), Computation failed. {0}", ex);
				} finally {
					mData.EndUpdate();
				}
			}

		}

		#endregion

		// IDataProvider implementation - exposed methods and events from the underlying DataSeries object
		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
		
		public DataDefinition DataDefinition { get { return DataDef; } }
		public IDataSource Data { get { return mData; } }

		static StochasticOscillatorFullStudy() {
			
			// STOk and STOd expose K and D to data consumers, formatted to two decimals.
			DataDef.AddDataField(new DataField<STOValue, double>("STOk", v => v.K, true, "{0:N2}", false, true));
			DataDef.AddDataField(new DataField<STOValue, double>("STOd", v => v.D, true, "{0:N2}", false, true));


		}

	}
}
