/*
 * Builds horizontal support and resistance levels from turns in the closing price. When the
 * close-to-close direction flips, the prior bar's close is stored as an open level. A later close
 * that crosses back through that level adds a point with an end time for it. Recompute clears the
 * series and scans from the second bar, while update resumes from the last stored point so only
 * the tail is rebuilt. Paint draws each level to its end time, or to the plot's right edge while
 * it has none, and registers each segment for hit testing.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
	[Study("PIV", "Pivot Lines", StudyType.Overlay, StudyCategory.Overlay,
		Description = "Displays support and resistance guides defined by price pivots.",
		Enabled = true)]
	[Configurable("Pivot Lines", "Displays price pivots.", UserDefaults = true)]
	class PivotLinesStudy : Study, IConfigurable2, IConfigurable
	{
		/// <summary>
		/// Holds both open levels (EndTime null) and closed ones; ComputeStudy fills it, and
		/// painting and the scale range read it.
		/// </summary>
		DataSeries<PIVValue> mData = new DataSeries<PIVValue>();

		public PivotLinesStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
			: base(chart, interval, market, restoreID, "PIV")
		{
		}


		#region Overridden methods

		public override string Id => UniqueId.ToString();


		public override string StudyName => $"{Label}";


		public override List<Summary> GetSummaries(DateTime time, double? value, bool forceNoVertical)
		{
			var list = new List<Summary>();

			return list;
		}


		public override StudyPosition DefaultPosition => StudyPosition.Overlay;


		public override IValueScale CreateValueScale()
		{
			throw new NotSupportedException("Overlay studies do not support creating value scales. " +
				"They should always be secondary studies.");
		}


		public override Range<double> GetScaleValueRange(TimeRange range)
		{
			return mData.GetValueRange(range);
		}


		public override TimeRange GetTimeRange()
		{
			return BarData.SeriesTimeRange;
		}


		public override int PreceedingIntervals => 2;


		protected override void OnUpdateStudy()
		{
			// With stored points, computation resumes at the last one: the purge and the restart
			// at its DataIndex with its saved direction recreate that point, so only later bars
			// are re-evaluated.
			if (mData.Count == 0)
			{
				ComputeStudy(null);
			}
			else
			{
				var last = mData.GetLastItem();
				ComputeStudy(last);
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

		#region IConfigurable

		public string ObjectName => StudyName;


		public string ObjectId => Id;


		public string Category => Panel.Category;


		public IConfigCategory ConfigCategory => new SimpleConfigCategory(UniqueId, StudyName);


		public bool FilterProperty(string propertyname)
		{
			return IsPropertyFiltered(propertyname);
		}


		public bool IsEnabled(string propertyname)
		{
			return IsPropertyEnabled(propertyname);
		}

		#endregion

		enum PivotDirection
		{
			Clear = 0,
			Blue = 1,
			Red = 2
		}

		/// <summary>
		/// Direction is the trend before the flip: Blue means closes were rising, so Value is a
		/// peak; Red means a trough. DataIndex is the bar where the flip was seen, which lets
		/// computation resume there.
		/// </summary>
		class PIVValue : IDataPointValue
		{
			public PIVValue(DateTime time, double price, PivotDirection dir, int idx)
			{
				Time = time;
				Value = price;
				EndTime = null;
				Direction = dir;
				DataIndex = idx;
			}


			public PIVValue(DateTime time, DateTime endTime, double price, PivotDirection dir, int idx)
				: this(time, price, dir, idx)
			{
				EndTime = endTime;
			}


			public DateTime Time { get; }

			public double Value { get; }

			public PivotDirection Direction { get; }

			public DateTime? EndTime { get;}

			public int DataIndex { get; }

			object DataProvider.IDataSourceValue.Value => this;
		}



		#region State

		[PropertyConfig("Bar Interval", "Bar size for this study.", Restorable = false), DefaultOverridable(false)]
		[RequiresRole(UserRole.Standard)]
		public BarInterval BarSize
		{
			get { return this.BarInterval; }
			set { this.BarInterval = value; }
		}


		[PropertyConfig("Custom Label", "Custom label for this study.")]
		[DefaultValue("PIV"), DefaultOverridable(false)]
		public string Label
		{
			get { return this.CustomLabel; }
			set
			{
				// Only an empty string falls back to the default label; null is stored as given.
				if (value == string.Empty)
					value = "PIV";

				this.CustomLabel = value;
				this.OnConfigChanged();
			}
		}


		[PropertyConfig("Piv Down Color", "Line color when the market pivots down.")]
		[DefaultValue(typeof(Color), "LightBlue")]
		public Color PivDownLineColor { get; set; } = Color.LightBlue;

		[PropertyConfig("Piv Up Color", "Line color when the market pivots up.")]
		[DefaultValue(typeof(Color),"Pink")]
		public Color PivUpLineColor { get; set; } = Color.Pink;


		[PropertyConfig("Line Thickness", "The thickness of the lines.", MinValue = 1, MaxValue = 10)]
		[DefaultValue(1)]
		public int LineThickness { get; set; }



		#endregion

		#region Support functions

		void DrawChartPlot(PaintArgs p)
		{
			// The buffered pass draws nothing and only clears the hit regions, which the
			// unbuffered pass below registers again for the lines it draws.
			if (p.IsBuffered)
			{
				ClearHitCache();
				return;
			}

			if (p.PlotRange.IsEmpty || mData.Count == 0)
				return;

			var gstate = p.Graphics.Save();
			try
			{
				var pdPen = p.GC.GetPen(this.PivDownLineColor, this.LineThickness);
				var puPen = p.GC.GetPen(this.PivUpLineColor, this.LineThickness);

				foreach (var pt in mData)
				{

					// first check data
					if (pt.EndTime != null &&
						(p.PlotRange.Contains(pt.Time) || p.PlotRange.Contains(pt.EndTime.Value) ||
						 (pt.Time < p.PlotRange.StartTime && pt.EndTime.Value > p.PlotRange.EndTime)))
					{
						// Reached for closed levels with either end inside the plot range, or
						// spanning the whole range; positions are rounded to whole pixels.
						var value = (int)Math.Round(p.ValueScale.ValuePosition((double) pt.Value), 0);
						var stime = (int)Math.Round(p.TimeScale.GetTimePosition(pt.Time), 0);
						var etime = (int)Math.Round(p.TimeScale.GetTimePosition(pt.EndTime.Value), 0);

						// Red levels are troughs after which the market turned up, so they take
						// the up color; Blue levels take the down color.
						p.Graphics.DrawLine(pt.Direction == PivotDirection.Red ? puPen : pdPen,
							stime, value, etime, value);

						RegisterObjectRegion(new LineRegion(stime, value, etime, value));

					}
					else if (pt.EndTime == null &&
						pt.Time < p.PlotRange.EndTime)

					{
						// Open levels that start before the range end run from their start to the
						// plot's right edge.
						var value = (int)Math.Round(p.ValueScale.ValuePosition((double)pt.Value), 0);
						var stime = (int)Math.Round(p.TimeScale.GetTimePosition(pt.Time), 0);

						p.Graphics.DrawLine(pt.Direction == PivotDirection.Red ? puPen : pdPen,
							stime, value, p.PlotRect.Right, value);

						RegisterObjectRegion(new LineRegion(stime, value, (int)p.PlotRect.Right, value));
					}
				}
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("PivotLinesStudy.DrawChartPlot(), Render failed. {0}", e);
			}
			finally
			{
				p.Graphics.Restore(gstate);
			}
		}


		void ComputeStudy(PIVValue startpt)
		{
			var bars = this.BarData;

			// Fewer than three bars leave the series unchanged.
			if (bars.Count < 3)
				return;

			int startIndex;
			PivotDirection pivotDir;

			if (startpt != null)
			{
				startIndex = startpt.DataIndex;
				pivotDir = startpt.Direction;
			}
			else
			{
				var first = bars[0];
				var second = bars[1];

				// The starting direction comes from the first two closes; equal closes give Clear,
				// and no pivot is recorded while the previous direction is Clear.
				if (second.Close > first.Close)
					pivotDir = PivotDirection.Blue;
				else if (second.Close < first.Close)
					pivotDir = PivotDirection.Red;
				else
					pivotDir = PivotDirection.Clear;

				startIndex = 1;
			}

			mData.BeginUpdate();

			// The cutoff is 1 ms before startpt.Time, so a point stamped exactly at that time also
			// falls after it and is purged before the loop recreates it.
			if (startpt != null)
				mData.PurgePointsFollowing(startpt.Time.AddMilliseconds(-1));

			try
			{
				for (int i = startIndex; i < bars.Count; i++)
				{
					var pt1 = bars[i - 1];
					var pt2 = bars[i];

					//check for bar close (last bar)
					var now = HighResolutionDateTime.Now;
					// Current time rounded down to its interval start; a time-based last bar
					// starting at or after it is still forming and is skipped, so a partial close
					// cannot create a pivot.
					var last = bars.Args.RoundDownToInterval(bars.Market.GetTradeDate(now), now);
					if (i == bars.Count - 1 && bars.Args.IsTimeBased && last <= pt2.Time)
						break;

					PivotDirection dir;

					// Equal closes keep the previous direction, so a flat run is not treated as a
					// turn.
					if (pt2.Close > pt1.Close)
						dir = PivotDirection.Blue;
					else if (pt2.Close < pt1.Close)
						dir = PivotDirection.Red;
					else
						dir = pivotDir;

					// Example: closes 10, 12, 11 give Blue at i=1; at i=2 dir is Red, so a Blue
					// level at 12 is stored with bar 2's time and index 2.
					if (pivotDir != PivotDirection.Clear && dir != PivotDirection.Clear && dir != pivotDir)
					{
						var plt = new PIVValue(pt2.Time, pt1.Close, pivotDir, i);

						mData.AddDataPoint(plt);
					}

					pivotDir = dir;
				}

				// now check for plines that can be closed
				var plist = mData.Where(dp => dp.EndTime == null).ToList();
				if (plist.Count > 0)
				{
					// The scan starts one bar after the earliest open level and stops before the
					// last bar.
					startIndex = plist[0].DataIndex;

					for (int i = startIndex + 1; i < bars.Count - 1; i++)
					{
						var pt = bars[i];
						var remlist = new List<PIVValue>();
						foreach (PIVValue item in plist)
						{
							// Only bars later than a level's start can close it.
							if (item.Time < pt.Time)
							{
								// A Blue peak closes when a close reaches or exceeds it, a Red
								// trough when a close is at or below it; closing adds a point with
								// the same start and the bar's CloseTime.
								if (item.Direction == PivotDirection.Blue && pt.Close >= item.Value)
								{
									mData.AddDataPoint(new PIVValue(item.Time, pt.CloseTime, item.Value, item.Direction,
										item.DataIndex));
									remlist.Add(item);
								}
								else if (item.Direction == PivotDirection.Red && pt.Close <= item.Value)
								{
									mData.AddDataPoint(new PIVValue(item.Time, pt.CloseTime, item.Value, item.Direction,
										item.DataIndex));
									remlist.Add(item);
								}
							}
						}

						// remove closed pivot levels.
						foreach (PIVValue p in remlist)
						{
							// Closed levels are removed after the inner loop, because removing
							// from plist while enumerating it would throw.
							plist.Remove(p);
						}
					}
				}

			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("PivotLinesStudy.ComputeStudy(), Computation failed. {0}", e);
			}
			finally
			{
				// EndUpdate runs in finally so it always pairs with BeginUpdate, even when
				// computation fails.
				mData.EndUpdate();
			}
		}
		#endregion

	}
}
