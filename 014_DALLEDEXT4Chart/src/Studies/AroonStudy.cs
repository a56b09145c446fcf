/*
 * Computes the Aroon Up/Down oscillator from the study's bar data and plots both lines in their
 * own panel on a fixed 0 to 100 scale. ComputeStudy fills mData with one AroonValue per bar, from
 * bar index Periods onward. OnRecomputeStudy clears mData and rebuilds it from the start,
 * OnUpdateStudy resumes from the last stored point, and OnResetStudy only clears it. Painting is
 * split in two: a buffered pass draws the guide lines and every segment except the newest, and an
 * unbuffered pass draws just the segment ending at the last point. GetSummaries reads the same
 * series for the legend text.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.ComponentModel;
using System.Windows.Forms;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
	[Study("AROON", "Aroon Up/Down", StudyType.Indicator, StudyCategory.Oscillator, Description="Shows whether a market is trending or oscillating.", Enabled=true)]
	[Configurable("AROON", "Aroon Up/Down", UserDefaults=true)]
	class AroonStudy : Study, IConfigurable2, IConfigurable
	{
		/// <summary>
		/// One computed point. Up and Down are percentages from 0 to 100, and DataIndex is the
		/// position of the source bar in BarData, which ComputeStudy uses to resume an incremental
		/// update.
		/// </summary>
		public class AroonValue : DALLEDEX.T4Chart.ChartData.IDataPointValue
		{
		    /// <summary>
		    /// The explicit data-source value is the point object itself, so consumers of that
		    /// interface receive both Up and Down together.
		    /// </summary>
		    object DALLEDEX.T4Chart.DataProvider.IDataSourceValue.Value { get { return this; } }
			private readonly DateTime mTime;
			public readonly int DataIndex;

			public readonly double Up = 0;
			public readonly double Down = 0;

			public AroonValue(DateTime time, double up, double down, int idx) 
			{ 
				mTime = time; 
				Up = up;
				Down = down;
				DataIndex = idx;
			}

			/// <summary>
			/// Generic single-value readers see only the Up line.
			/// </summary>
			public double Value { get { return Up; } }

			public DateTime Time { get { return mTime; } }
		}

		private int mPeriods = 25;
		private Color mAroonUpLineColor = Color.Green;
		private Color mAroonDownLineColor = Color.Red;

		#region Summary

		[PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup="Summaries"), DefaultValue(true)]
		public bool DisplaySummary { get; set; } = true;

		[PropertyConfig("Arrange Vertically", "Whether to display the summaries vertically or on a single line.", CustomGroup="Summaries"), DefaultValue(true)]
		public bool ArrangeSummariesVertically { get; set; } = true;

		[PropertyConfig("Display Up Value", "Display the up value.", CustomGroup="Summaries"), DefaultValue(true)]
		public bool DisplayUpSummary { get; set; } = true;

		[PropertyConfig("Display Down Value", "Display the down value.", CustomGroup="Summaries"), DefaultValue(true)]
		public bool DisplayDownSummary { get; set; } = true;

		#endregion

		private int mLineThickness = 1;
		/// <summary>
		/// Holds the computed points in time order, starting at the bar with index Periods, since
		/// earlier bars lack a full look-back window.
		/// </summary>
		private DataSeries mData = new DataSeries();

		public AroonStudy(ChartPanel chart, BarInterval interval, DALLEDEX.T4Chart.MarketData.IMarket market, string restoreID) : base(chart, interval, market, restoreID, "AROON") { }
		public AroonStudy(DALLEDEX.T4Chart.ChartData.BarDataSeries series) : base(series) { }

		[RequiresRole(UserRole.Standard), PropertyConfig("Bar Interval", "Bar size for this study.", Restorable=false), DefaultOverridable(false)]
		public BarInterval BarSize { get { return BarInterval; } set { BarInterval = value; } }

		[PropertyConfig("Custom Label", "Custom label for this study."), DefaultValue("AROON"), DefaultOverridable(false)]
		public string Label { get { return CustomLabel; } set { if ( value == string.Empty ) value = "AROON"; CustomLabel = value; OnConfigChanged(); } }

		[PropertyConfig("Periods", "The number of periods to use in computing the aroon indicator.", MinValue=1, MaxValue=10000), DefaultValue(25)]
		public int Periods 
		{ 
			get { return mPeriods; } 
			set 
			{ 
				// Rebuilding the series happens only when the period count actually changes, but
				// listeners are told of a config change on every assignment.
				bool changed = mPeriods != value;
				mPeriods = value;
				if ( changed )
					RecomputeStudy();
				OnConfigChanged(); 
			} 
		}

		[PropertyConfig("Aroon(UP) Line Color", "The color to draw the Aroon UP line."), DefaultValue(typeof(Color), "Green")]
		public Color AroonUpLineColor { get { return mAroonUpLineColor; } set { mAroonUpLineColor = value; } }

		[PropertyConfig("Aroon(Down) Line Color", "The color to draw the Aroon DOWN line."), DefaultValue(typeof(Color), "Red")]
		public Color AroonDownLineColor { get { return mAroonDownLineColor; } set { mAroonDownLineColor = value; } }

		[PropertyConfig("Line Thickness", "The thickness of the line.", MinValue=0, MaxValue=7), DefaultValue(1)]
		public int LineThickness { get { return mLineThickness; } set { mLineThickness = value; } }

		public override string Id { get { return UniqueId.ToString(); } }
		/// <summary>
		/// With the defaults this gives "AROON(25)".
		/// </summary>
		public override string StudyName { get { return string.Format("{0}({1})", Label, mPeriods); } }
		
		public override List<Summary> GetSummaries(DateTime time, double? value, bool forceNoVertical)
		{
			List<Summary> summaries = new List<Summary>();

			// When summaries are turned off, an empty list is returned rather than a title line.
			if ( !DisplaySummary ) return summaries;

			if ( mData.Count == 0 )
			{
				summaries.Add(new Summary(SummaryIcon.Line, StudyName));
				return summaries;
			}

			AroonValue data = null;
			// DateTime.MaxValue means no time was given, so the newest point is used. Any other
			// time picks the nearest stored point.
			if ( time != DateTime.MaxValue )
			{
				data = mData.GetNearestItem(time) as AroonValue;
			}
			else 
			{
				data = mData.GetLastItem() as AroonValue;
			}

			// Vertical layout gives a title line plus one colored line per enabled value.
			// Otherwise everything is joined onto one line, for example "AROON(25) Up: 80.00 Down:
			// 40.00".
			if ( ArrangeSummariesVertically && !forceNoVertical )
			{
				summaries.Add(new Summary(SummaryIcon.Empty, StudyName));
				if ( DisplayUpSummary ) summaries.Add(new Summary(SummaryIcon.Line, string.Format("Up: {0:N2}", data.Up), AroonUpLineColor));
				if ( DisplayDownSummary ) summaries.Add(new Summary(SummaryIcon.Line, string.Format("Down: {0:N2}", data.Down), AroonDownLineColor));
			}
			else
			{
				List<string> summaryValues = new List<string>();

				if ( DisplayUpSummary ) summaryValues.Add(string.Format("Up: {0:N2}", data.Up));
				if ( DisplayDownSummary ) summaryValues.Add(string.Format("Down: {0:N2}", data.Down));

				if ( summaryValues.Count > 0 )
					summaries.Add(new Summary(SummaryIcon.Line, StudyName + " " + string.Join(" ", summaryValues)));
				else
					summaries.Add(new Summary(SummaryIcon.Line, StudyName));
			}

			return summaries;
		}

		#region Default Position

		public override StudyPosition DefaultPosition { get { return StudyPosition.Separate; } }

		#endregion

		#region Value Scale

		public override IValueScale CreateValueScale()
		{
			var options = new DALLEDEX.T4Chart.Scales.ValueScaleOptions();
			options.BehaviorOptions |= ScaleBehavior.ScaleTight;			
			DALLEDEX.T4Chart.Scales.ValueScale scale = new DALLEDEX.T4Chart.Scales.ValueScale(Panel, options);
			return scale;
		}

		public override Range<double> GetScaleValueRange(TimeRange range)
		{
			// Aroon values are always percentages, so the scale is pinned to 0 to 100 whatever
			// time range is shown.
			return new Range<double>(0, 100);
		}

		#endregion

		#region TimeRange

		public override TimeRange GetTimeRange()
		{
			return mData.SeriesTimeRange;
		}

		#endregion

		public override int PreceedingIntervals
		{
			get
			{
				// The study needs this many earlier bars before its first value, matching the
				// look-back window used in ComputeStudy.
				return mPeriods;
			}
		}

		protected override void OnUpdateStudy()
		{
			// With no stored points a full computation starts at index Periods. Otherwise it
			// restarts at the last stored point's bar index, so that bar is computed again along
			// with any newer bars.
			if ( mData.Count == 0 )
				ComputeStudy(null);
			else 
			{
				var pt = mData.GetLastItem() as AroonValue;
				ComputeStudy(pt);
			}
		}

		protected override void OnRecomputeStudy()
		{
			// Clearing first means the rebuild starts from an empty series.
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

		#region IConfigurable Implementation

		public string ObjectName { get { return StudyName; } }
		public string ObjectId { get { return Id; } }
		public string Category { get { return Panel.Category; } }
		public IConfigCategory ConfigCategory { get { return Panel.ConfigCategory; } }	
		public bool FilterProperty(string propertyname) { return IsPropertyFiltered(propertyname); }
		/// <summary>
		/// The three summary sub-options are enabled only while DisplaySummary is on. Every other
		/// property defers to the base class rule.
		/// </summary>
		public bool IsEnabled(string propertyname) { if ( propertyname == "ArrangeSummariesVertically" || propertyname == "DisplayUpSummary" || propertyname == "DisplayDownSummary") return DisplaySummary; return IsPropertyEnabled(propertyname); }

		#endregion

		public DataSeries DataSeries
		{
			get
			{
				return mData;
			}
		}

		#region Draw Chart Plot

		private void DrawChartPlot(PaintArgs p)
		{
			// clear hit cache for re-draw of object at the end of existing data
			if ( p.IsBuffered )
				ClearHitCache();

			if ( p.PlotRange.IsEmpty || mData.Count == 0 ) return;

			// The graphics state is restored in the finally block so that a render error cannot
			// leave transforms or clipping changed for later painting.
			GraphicsState savedState = p.Graphics.Save();
			try
			{
				// Each pen is added to the collection so that all three are disposed when the
				// block ends.
				using (DisposableCollection dform = new DisposableCollection())
				{
					Pen pnUpLine = new Pen(mAroonUpLineColor, mLineThickness);
					pnUpLine.EndCap = LineCap.Round;
					dform.Add(pnUpLine);

					Pen pnDownLine = new Pen(mAroonDownLineColor, mLineThickness);
					pnDownLine.EndCap = LineCap.Round;
					dform.Add(pnDownLine);

					Pen pnGrey = new Pen(Color.DarkGray);
					pnGrey.DashStyle = DashStyle.Dash;
					dform.Add(pnGrey);

					AroonValue start = null;
					AroonValue ptLast = mData.GetLastItem() as AroonValue;

					if ( p.IsBuffered )
					{
						// Horizontal guide lines at 30, 50 and 70, with 50 drawn dashed. Value
						// positions are rounded to whole pixels.
						int pos30 = (int)Math.Round(p.ValueScale.ValuePosition(30.0), 0);
						int pos50 = (int)Math.Round(p.ValueScale.ValuePosition(50.0), 0);
						int pos70 = (int)Math.Round(p.ValueScale.ValuePosition(70.0), 0);
						p.Graphics.DrawLine(Pens.DarkGray,p.PlotRect.Left, pos30, p.PlotRect.Right, pos30);
						p.Graphics.DrawLine(pnGrey,p.PlotRect.Left, pos50, p.PlotRect.Right, pos50);
						p.Graphics.DrawLine(Pens.DarkGray,p.PlotRect.Left, pos70, p.PlotRect.Right, pos70);
					
						// Consecutive visible points are joined pairwise, with start trailing one
						// point behind. The loop stops at the newest point, so the final segment
						// is left to the unbuffered pass.
						foreach (AroonValue pt in mData.PointsBetween(p.PlotRange))
						{
							if ( pt == ptLast )
								break;

							if ( start == null )
							{
								start = pt;
								continue;
							}

							//Draw Up Line
							if ( start.Up >= 0 )
							{
								int ptStart = (int)Math.Round(p.TimeScale.GetTimePosition(start.Time), 0);
								int ptPivot = (int)Math.Round(p.TimeScale.GetTimePosition(pt.Time), 0);
								int ptLeftValue = (int)Math.Round(p.ValueScale.ValuePosition(start.Up), 0);
								int ptRightValue = (int)Math.Round(p.ValueScale.ValuePosition(pt.Up), 0);
								p.Graphics.DrawLine(pnUpLine, ptStart, ptLeftValue, ptPivot, ptRightValue);
								// Each drawn segment is registered as a hit region, so the line
								// can be found by position.
								RegisterObjectRegion(new LineRegion(ptStart, ptLeftValue, ptPivot, ptRightValue));
							}

							//Draw Down Line
							if ( start.Down >= 0 )
							{
								int ptStart = (int)Math.Round(p.TimeScale.GetTimePosition(start.Time), 0);
								int ptPivot = (int)Math.Round(p.TimeScale.GetTimePosition(pt.Time), 0);
								int ptLeftValue = (int)Math.Round(p.ValueScale.ValuePosition(start.Down), 0);
								int ptRightValue = (int)Math.Round(p.ValueScale.ValuePosition(pt.Down), 0);
								p.Graphics.DrawLine(pnDownLine, ptStart, ptLeftValue, ptPivot, ptRightValue);
								RegisterObjectRegion(new LineRegion(ptStart, ptLeftValue, ptPivot, ptRightValue));
							}

							start = pt;
						}
					}
					else
					{
						// The unbuffered pass draws only the segment from the point before the
						// newest to the newest, and only if that time span overlaps the visible
						// plot range.
						start = mData.GetPreceedingItem(ptLast.Time) as AroonValue;

						if ( start != null )
						{
							TimeRange intersect = new TimeRange(start.Time, ptLast.Time);
							if ( p.PlotRange.Intersects(intersect) )
							{
								//Draw Up Line
								if ( start.Up >=0 )
								{
									int ptStart = (int)Math.Round(p.TimeScale.GetTimePosition(start.Time), 0);
									int ptPivot = (int)Math.Round(p.TimeScale.GetTimePosition(ptLast.Time), 0);
									int ptLeftValue = (int)Math.Round(p.ValueScale.ValuePosition(start.Up), 0);
									int ptRightValue = (int)Math.Round(p.ValueScale.ValuePosition(ptLast.Up), 0);
									p.Graphics.DrawLine(pnUpLine, ptStart, ptLeftValue, ptPivot, ptRightValue);
									RegisterObjectRegion(new LineRegion(ptStart, ptLeftValue, ptPivot, ptRightValue));
								}

								//Draw Down Line
								if ( start.Down >=0 )
								{
									int ptStart = (int)Math.Round(p.TimeScale.GetTimePosition(start.Time), 0);
									int ptPivot = (int)Math.Round(p.TimeScale.GetTimePosition(ptLast.Time), 0);
									int ptLeftValue = (int)Math.Round(p.ValueScale.ValuePosition(start.Down), 0);
									int ptRightValue = (int)Math.Round(p.ValueScale.ValuePosition(ptLast.Down), 0);
									p.Graphics.DrawLine(pnDownLine, ptStart, ptLeftValue, ptPivot, ptRightValue);
									RegisterObjectRegion(new LineRegion(ptStart, ptLeftValue, ptPivot, ptRightValue));
								}

								// When the study runs on a different bar interval than the chart,
								// and the chart's last bar is later than the last study point, the
								// last values are carried forward as flat lines up to that bar.
								if ( !this.BarInterval.Equals(p.ChartInterval) && p.LastBarTime > ptLast.Time )
								{
									if ( ptLast.Up >= 0 )
									{
										int ptStart = (int)Math.Round(p.TimeScale.GetTimePosition(ptLast.Time), 0);
										int ptPivot = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);
										int ptLeftValue = (int)Math.Round(p.ValueScale.ValuePosition(ptLast.Up), 0);
										int ptRightValue = (int)Math.Round(p.ValueScale.ValuePosition(ptLast.Up), 0);
										p.Graphics.DrawLine(pnUpLine, ptStart, ptLeftValue, ptPivot, ptRightValue);
										RegisterObjectRegion(new LineRegion(ptStart, ptLeftValue, ptPivot, ptRightValue));
									}

									if ( ptLast.Down >= 0 )
									{
										int ptStart = (int)Math.Round(p.TimeScale.GetTimePosition(ptLast.Time), 0);
										int ptPivot = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);
										int ptLeftValue = (int)Math.Round(p.ValueScale.ValuePosition(ptLast.Down), 0);
										int ptRightValue = (int)Math.Round(p.ValueScale.ValuePosition(ptLast.Down), 0);
										p.Graphics.DrawLine(pnDownLine, ptStart, ptLeftValue, ptPivot, ptRightValue);
										RegisterObjectRegion(new LineRegion(ptStart, ptLeftValue, ptPivot, ptRightValue));
									}
								}
							}
						}
					}
				}
			}
			catch ( Exception err ) { Tracing.ErrorTrace("AroonStudy.DrawChartPlot(), Render error. {0}", err); }
			finally { p.Graphics.Restore(savedState); }
		}
		#endregion

		private void ComputeStudy(AroonValue startpt)
		{
			// The look-back reads BarData[i - Periods], so at least Periods + 1 bars are needed.
			// For example, with 25 periods, 26 bars are needed before the first value at index 25.
			if ( BarData.Count < mPeriods+1 ) return;

			int start = mPeriods;
			if ( startpt != null )
				start = startpt.DataIndex;

			// BeginUpdate and EndUpdate are paired through finally, so the series leaves update
			// mode even when the computation throws.
			mData.BeginUpdate();
			try
			{
				for (int i = start; i < BarData.Count; i++)
				{
					IBarDataPoint ptCurr = BarData[i];
					// Offsets count bars back from the current one, so 0 means the current bar
					// holds the extreme.
					int indexOfMax = 0;
					double maxValue = ptCurr.High;
					int indexOfMin = 0;
					double minValue = ptCurr.Low;

					// The window covers the current bar and the Periods bars before it. Using >=
					// and <= lets the older bar win a tie, which gives a larger offset and a lower
					// value.
					for (int j = 1; j < mPeriods + 1; j++)
					{
						IBarDataPoint point = BarData[i - j];
						if (point.High >= maxValue)
						{
							indexOfMax = j;
							maxValue = point.High;
						}
		
						if (point.Low <= minValue)
						{
							indexOfMin = j;
							minValue = point.Low;
						}
					}
					// Newer extremes give higher values. With 25 periods and the highest high 5
					// bars back, Up = (25 - 5) / 25 * 100 = 80. A high on the current bar gives
					// 100, and a high at the oldest bar in the window gives 0.
					double up = ((double)(mPeriods - indexOfMax) / (double)mPeriods) * 100;
					double down = ((double)(mPeriods - indexOfMin) / (double)mPeriods) * 100;

					// Storing the bar index with each point lets OnUpdateStudy resume from it
					// later.
					mData.AddDataPoint(new AroonValue(ptCurr.Time, up, down, i));
				}
			}
			catch ( Exception err )
			{
				// A failed computation is only traced, so points added before the failure stay in
				// the series.
				Tracing.ErrorTrace("AroonStudy.ComputeStudy(), Computation failed. {0}", err);
			}
			finally
			{
				mData.EndUpdate();
			}

		}
	}
}
