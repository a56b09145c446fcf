/*
 * Computes a %B series for the chart's bars and paints it in its own panel. Once enough bars
 * exist, each bar gets a moving average and a sample standard deviation of the chosen price over
 * the configured periods. The bar's close is then placed between bands set the configured number
 * of deviations either side of that average. Results are PBValue points in one DataSeries, which
 * feeds the value range, the summary text and painting. A full recompute clears the series and
 * starts from bar zero, while an update resumes from the last stored point using its bar index and
 * stored running sum.
 */
using System.Drawing;

using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
	/// <summary>
	/// Chart %B Study. The %B indicator indicates price relative to the upper and lower Bollinger Bands.
	/// </summary>
	[Study("%B", "%B Study", StudyType.Indicator, StudyCategory.PriceAndVolume,
		Description = "Quantifies price relative to Bollinger bands.", Enabled = true)]
	[Configurable("%B", "%B", UserDefaults = true)]
	internal class PercentBStudy : Study, IConfigurable2, IConfigurable
	{
		/// <summary>
		/// Indicates whether the summary should be displayed
		/// </summary>
		[PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.",
			CustomGroup = "Summaries"), System.ComponentModel.DefaultValue(true)]
		public bool DisplaySummary { get; set; } = true;

		/// <summary>
		/// Indicates whether the %B value is displayed in summary
		/// </summary>
		[PropertyConfig("Display %B Value", "Display the %B value.",
			CustomGroup = "Summaries"), System.ComponentModel.DefaultValue(true)]
		public bool DisplayPctBSummary { get; set; } = true;

		#region Private Members

		private MAPriceType mPriceType = MAPriceType.Closing;
		private int mPeriods = 20;
		private double mDeviations = 2;
		private Color mLineColor = Color.Green;
		private int mLineThickness = 1;

		/// <summary>
		/// Holds one PBValue per bar from index Periods-1 onward. It is cleared on reset and
		/// recompute, and only ComputeStudy adds to it.
		/// </summary>
		private DataSeries mData = new DataSeries();

		#endregion

		/// <summary>
		/// Value returns Percent, so the series value range, the summary and the plotted line all
		/// use %B rather than the average. The non-public IDataSourceValue.Value returns the point
		/// object itself.
		/// </summary>
		public class PBValue : IDataPointValue
		{
		    object DALLEDEX.T4Chart.DataProvider.IDataSourceValue.Value { get { return this; } }
			public readonly double SMA;			// simple moving average of whatever price base selected (typical, weighted, etc)
			public readonly double StdDev;		// standard deviation of the moving average
			/// <summary>
			/// Holds the window sum minus this bar's own price, so a later update can add back the
			/// bar's current price and rebuild the same window.
			/// </summary>
			public readonly double Accum;		// total accumulation of price base used for the SMA
			public readonly double Percent;		// the %B percentage value
			public readonly int DataIndex;		// chart data index for this point
			private readonly System.DateTime mTime;

			public PBValue(System.DateTime time, double sma, double std, double acc, double pct, int idx)
			{
				mTime = time;
				SMA = sma;
				StdDev = std;
				Accum = acc;
				Percent = pct;
				DataIndex = idx;
			}
			#region IDataPointValue Members

			public double Value
			{
				get
				{
					return Percent;
				}
			}

			#endregion

			#region IDataPoint Members

			public System.DateTime Time
			{
				get
				{
					return mTime;
				}
			}
			#endregion
		}


		public PercentBStudy(ChartPanel chart, BarInterval interval, DALLEDEX.T4Chart.MarketData.IMarket market, string restoreID)
			: base(chart, interval, market, restoreID, "%B")
		{
		}

		#region Properties

		[RequiresRole(UserRole.Standard)]
		[PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false)]
		[DefaultOverridable(false)]
		public BarInterval BarSize
		{
			get
			{
				return BarInterval;
			}
			set
			{
				BarInterval = value;
			}
		}

		/// <summary>
		/// Gets or sets the custom label for this study. This label will be display as the study name on the chart, if provided.
		/// </summary>
		[PropertyConfig("Custom Label", "Custom label for this study."), System.ComponentModel.DefaultValue("%B")]
		[DefaultOverridable(false)]
		public string Label
		{
			get
			{
				return CustomLabel;
			}
			set
			{
				// Only an empty string falls back to "%B"; null is stored as given.
				if (value == string.Empty)
					value = "%B";
				CustomLabel = value;
				OnConfigChanged();
			}
		}
		/// <summary>
		/// Gets or sets the price base to use for calculations.
		/// </summary>
		[PropertyConfig("Price Type", "The price to use in computing the Bollinger Bands [ Typical Price = (high + low + close)/3, Weighted Price = (high + low + close + close)/4 ].")]
		[System.ComponentModel.DefaultValue(MAPriceType.Closing)]
		public MAPriceType PriceType
		{
			get
			{
				return mPriceType;
			}
			set
			{
				// A recompute clears and rebuilds the whole series, so it runs only when the value
				// actually differs.
				bool need_recompute = (mPriceType != value);
				mPriceType = value;
				if (need_recompute)
					RecomputeStudy();
			}
		}

		/// <summary>
		/// Gets or sets the number of periods of averaging to do.
		/// </summary>
		[PropertyConfig("Periods", "The number of periods to use in computing the moving average.",
			MinValue = 1, MaxValue = 10000)]
		[System.ComponentModel.DefaultValue(20)]
		public int Periods
		{
			get
			{
				return mPeriods;
			}
			set
			{
				bool need_recompute = (mPeriods != value);
				mPeriods = value;
				if (need_recompute)
					RecomputeStudy();
				// Runs on every assignment, even when nothing is recomputed, so listeners see the
				// set.
				OnConfigChanged();
			}
		}
		/// <summary>
		/// Gets or sets the number of standard deviations to chart above and below the moving average in a Bollinger chart.
		/// </summary>
		[PropertyConfig("Std Deviations", "The number of standard deviations to chart above and below the moving average.",
			MinValue = 0, MaxValue = 20, ValueIncrement = 0.25, DisplayDecimals = 2)]
		[System.ComponentModel.DefaultValue(2.0)]
		public double StdDeviations
		{
			get
			{
				return mDeviations;
			}
			set
			{
				bool need_recompute = (mDeviations != value);
				mDeviations = value;
				if (need_recompute)
					RecomputeStudy();
				OnConfigChanged();
			}
		}

		[PropertyConfig("Line Color", "The color to draw the lines of this study.")]
		[System.ComponentModel.DefaultValue(typeof(Color), "Green")]
		public Color LineColor
		{
			get
			{
				return mLineColor;
			}
			set
			{
				mLineColor = value;
			}
		}

		[PropertyConfig("Line Thickness", "The thickness of the line.",
			MinValue = 0, MaxValue = 7)]
		[System.ComponentModel.DefaultValue(1)]
		public int LineThickness
		{
			get
			{
				return mLineThickness;
			}
			set
			{
				mLineThickness = value;
			}
		}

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
				// With the default settings this gives "%B(20/2)"; it also serves as ObjectName.
				return string.Format("{0}({1}/{2})", Label, mPeriods, mDeviations);
			}
		}

		protected override Summary GetSummary(System.DateTime time)
		{
			// A time of DateTime.MaxValue asks for the latest value instead of the nearest one.
			if (DisplaySummary == false)
				return Summary.Empty;
			else if (mData.Count == 0 || DisplayPctBSummary == false)	// return something interesting if there is no data, or %B value not to be displayed
				return new Summary(SummaryIcon.Line, StudyName, this.LineColor);
			
			PBValue val = null;
			if (time != System.DateTime.MaxValue)
				val = mData.GetNearestItem(time) as PBValue;
			else
				val = mData.GetLastItem() as PBValue;

			return new Summary(SummaryIcon.Line, string.Format("{0} {1:N2}", StudyName, val.Value), this.LineColor); 
		}

		/// <summary>
		/// Gets the default studies panel position. In this case, Separate.
		/// </summary>
		public override StudyPosition DefaultPosition
		{
			get
			{
				return StudyPosition.Separate;
			}
		}

		/// <summary>
		/// Creates the appropriate value scale for the study.
		/// </summary>
		public override IValueScale CreateValueScale()
		{
			ValueScaleOptions options = new ValueScaleOptions();
			// The tight scale and 0.5 minor unit line up with the reference lines at 0, 0.5 and 1.
			// Two decimals match the N2 summary format.
			options.BehaviorOptions |= ScaleBehavior.ScaleTight;
			options.FixedMinorUnit = 0.5;
			ValueScale vs = new ValueScale(Panel, options);
			vs.Decimals = 2;
			return vs;
		}

		#endregion

		#region Abstract Member Impl

		public override Range<double> GetScaleValueRange(TimeRange range)
		{
			return mData.GetValueRange(range);
		}

		public override TimeRange GetTimeRange()
		{
			return mData.SeriesTimeRange;
		}

		public override int PreceedingIntervals
		{
			get
			{
				// The study needs this many earlier bars before its first value can be produced.
				return this.Periods;
			}
		}

		protected override void OnUpdateStudy()
		{
			// With no points yet, it runs a full pass from bar zero. Otherwise it resumes at the
			// last point's bar, so that bar is computed again with its latest price.
			if (mData.Count == 0)
				ComputeStudy(null);
			else
			{
				PBValue pt = mData.GetLastItem() as PBValue;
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

		#region IConfigurable Members

		public string ObjectName
		{
			get
			{
				return StudyName;
			}
		}

		public string ObjectId
		{
			get
			{
				return Id;
			}
		}

		public string Category
		{
			get
			{
				return Panel.Category;
			}
		}

		public IConfigCategory ConfigCategory
		{
			get
			{
				return Panel.ConfigCategory;
			}
		}

		public bool FilterProperty(string propertyname)
		{
			return IsPropertyFiltered(propertyname);
		}

		public bool IsEnabled(string propertyname)
		{
			// The %B value option only applies when the summary itself is shown.
			if (propertyname == "DisplayPctBSummary")
				return DisplaySummary;
			else
				return IsPropertyEnabled(propertyname);
		}
		#endregion

		public DataSeries DataSeries
		{
			get
			{
				return mData;
			}
		}

		#region Private Implementation

		private void DrawChartPlot(PaintArgs p)
		{
			// Hit regions are registered again as lines are drawn below, so a full buffered paint
			// drops the old ones first.
			if (p.IsBuffered)
				ClearHitCache();

			if (p.PlotRange.IsEmpty || mData.Count == 0)
				return;

			// The graphics state is restored in the finally block even if drawing throws. Errors
			// are traced instead of propagated.
			System.Drawing.Drawing2D.GraphicsState state = p.Graphics.Save();
			try
			{
				try
				{
					// The collection disposes the pen added to it when drawing ends.
					using (DisposableCollection dl = new DisposableCollection())
					{
						this.DrawZeroLine(p, 0, LineStyle.Solid);

						this.DrawZeroLine(p, 0.50, LineStyle.Dash);
						this.DrawZeroLine(p, 1, LineStyle.Dash);

						Pen line = new Pen(mLineColor, mLineThickness);
						line.EndCap = System.Drawing.Drawing2D.LineCap.Round;
						dl.Add(line);

						PBValue last = null;

						PBValue pbLast = mData.GetLastItem() as PBValue;

						// A buffered paint redraws every segment in the visible range. Otherwise
						// only the segment ending at the newest point is drawn.
						if (p.IsBuffered)		// not a simple invalidate, need access to entire plot range imediately
						{
							foreach (PBValue i in mData.PointsBetween(p.PlotRange))
							{
								if (i == pbLast)	// we want to jump to the current running averages, which is the last value, so do not draw up to but not including last
									break;

								// The first point in range only sets the start of the next
								// segment.
								if (last == null)
								{
									last = i;
								}
								else
								{
									int px0 = (int)System.Math.Round(p.TimeScale.GetTimePosition(last.Time), 0);
									int px1 = (int)System.Math.Round(p.TimeScale.GetTimePosition(i.Time), 0);
									int py0 = (int)System.Math.Round(p.ValueScale.ValuePosition(last.Value), 0);
									int py1 = (int)System.Math.Round(p.ValueScale.ValuePosition(i.Value), 0);

									p.Graphics.DrawLine(line, px0, py0, px1, py1);
									this.RegisterObjectRegion(new LineRegion(px0, py0, px1, py1));
									last = i;
								}
							}
						}
						else
						{
							// Nothing is drawn until a second point exists, because a segment
							// needs a preceding item.
							last = mData.GetPreceedingItem(pbLast.Time) as PBValue;
							if (last != null)
							{
								TimeRange tr = new TimeRange(last.Time, pbLast.Time);
								if (p.PlotRange.Intersects(tr))
								{
									int px0 = (int)System.Math.Round(p.TimeScale.GetTimePosition(last.Time), 0);
									int px1 = (int)System.Math.Round(p.TimeScale.GetTimePosition(pbLast.Time), 0);
									int py0 = (int)System.Math.Round(p.ValueScale.ValuePosition(last.Value), 0);
									int py1 = (int)System.Math.Round(p.ValueScale.ValuePosition(pbLast.Value), 0);

									p.Graphics.DrawLine(line, px0, py0, px1, py1);
									this.RegisterObjectRegion(new LineRegion(px0, py0, px1, py1));
									// When the study's bar size differs from the chart's, the
									// newest value is extended flat to the chart's last bar time.
									if (false == this.BarInterval.Equals(p.ChartInterval) && p.LastBarTime > pbLast.Time)	// don't want to draw again if intervals match, b/c we already drew the last bar
									{
										px0 = (int)System.Math.Round(p.TimeScale.GetTimePosition(pbLast.Time), 0);
										px1 = (int)System.Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);
										py0 = (int)System.Math.Round(p.ValueScale.ValuePosition(pbLast.Value), 0);
										py1 = (int)System.Math.Round(p.ValueScale.ValuePosition(pbLast.Value), 0);
										p.Graphics.DrawLine(line, px0, py0, px1, py1);
										this.RegisterObjectRegion(new LineRegion(px0, py0, px1, py1));
									}
								}
							}
						}
					}
				}
				catch(System.Exception ex)
				{
					Tracing.ErrorTrace("PercentBStudy.DrawChartPlot(), Render failed. {0}", ex);
				}
			}
			finally
			{
				p.Graphics.Restore(state);
			}
		}

		private void ComputeStudy(PBValue startpt)
		{
			// Fewer bars than Periods means no full window exists, so the series stays as it is.
			if (BarData.Count < mPeriods)
				return;

			int start = 0;
			double sum = 0;
			if (startpt != null)
			{
				// Resuming sets sum to the stored Accum, which lacks this bar's price. The loop's
				// first step adds the bar's current price back, restoring the full window.
				start = startpt.DataIndex;
				sum = startpt.Accum;
			}

			mData.BeginUpdate();
			try
			{
				for (int ib = start; ib < BarData.Count; ++ib)
				{
					var bar = BarData[ib];
					double val = GetBarPrice(bar);

					sum += val;
					// The window sum holds the prices of bars ib-Periods+1 through ib. For Periods
					// 3 and prices 10, 11, 12, 13, bar 2 gives sum 33 and average 11, and stores
					// Accum 23.
					if (ib >= (mPeriods - 1))
					{
						double avg = sum / mPeriods;
						double var = 0;
						// The deviation is a sample one, dividing by Periods-1. With a single
						// period it stays 0.
						if (mPeriods > 1)
						{
							for (int ip = 0; ip < mPeriods; ip++)
							{
								var += System.Math.Pow(GetBarPrice(BarData[ib - ip]) - avg, 2);
							}
							var /= (mPeriods - 1);
							var = System.Math.Sqrt(var);
						}
						// The band width is the upper band minus the lower band, or 2·k·σ. For
						// average 11, σ 1 and k 2, the lower band is 9 and the width is 4. A close
						// of 12 gives (12-9)/4 = 0.75, a close at 13 gives 1 and a close at 9
						// gives 0.
						double range = this.mDeviations * var * 2;
						double lowerband = (avg - this.mDeviations * var);
						// %B always uses the bar's close, while the average and deviation use the
						// configured price type.
						double pctb = (bar.Close - lowerband) / range;

						mData.AddDataPoint(new PBValue(bar.Time, avg, var, sum - val, pctb, ib));

						// Drops the oldest price so the sum holds only Periods-1 bars before the
						// next bar is added. In the example above, 33 minus 10 leaves 23.
						sum -= GetBarPrice(BarData[ib - mPeriods + 1]);
					}
				}
			}
			catch(System.Exception ex)
			{
				// A failure stops the pass but keeps the points already added. EndUpdate still
				// runs in the finally block.
				Tracing.ErrorTrace("PercentBStudy.ComputeStudy(), Computation failed. {0}", ex);
			}
			finally
			{
				mData.EndUpdate();
			}
		}

		/// <summary>
		/// Gets the data value to use in computation.
		/// </summary>
		/// <param name="bar">Data point from the chart.</param>
		/// <returns></returns>
		private double GetBarPrice(IBarDataPoint bar)
		{
			// Close is the default, so any price type not listed below also uses the close.
			double val = bar.Close;
			switch (mPriceType)
			{
				case MAPriceType.Opening:
					val = bar.Open;
					break;
				case MAPriceType.High:
					val = bar.High;
					break;
				case MAPriceType.Low:
					val = bar.Low;
					break;
				case MAPriceType.Closing:
					val = bar.Close;
					break;
				case MAPriceType.Average:
					val = (bar.High + bar.Low) / 2;
					break;
				case MAPriceType.Typical:
					val = (bar.High + bar.Low + bar.Close) / 3;
					break;
				case MAPriceType.Weighted:
					val = (bar.High + bar.Low + bar.Close + bar.Close) / 4;
					break;
			}
			return val;
		}
		#endregion
	}
}
