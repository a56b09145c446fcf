using System;
using System.Drawing;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Orders;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies.Computations;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies.AccountPosition
{
	/// <summary>
	/// The class implements the net position cumulative indicator
	/// that shows position taken in the order of fills.
	/// </summary>
	[Study("POS", "Net Position", StudyType.Indicator, StudyCategory.Other,
		Description = "Shows net position in the charted market over time.", Enabled = false)]
	[Configurable("Net Position Study", "Displays net position in the market over time.")]
	internal class NetPositionStudy : AccountPositionStudy, IConfigurable2, IConfigurable
	{
		//
		// Static data providing definition of data fields returned
		// by this study
		//
		private static readonly DataDefinition DataDef;

		// Data point value object
		private class PositionValue : IDataPointValue
		{
			public PositionValue(DateTime time, double pos) {
				mTime = time;
				NetPos = pos;
			}

			// Time of data point
			private readonly DateTime mTime;

			// Net position
			public readonly double NetPos;

			public double Value { get { return NetPos; } }
			public DateTime Time { get { return mTime; } }

			object IDataSourceValue.Value { get { return this; } }
		}

		private Color mRisingColor = Color.LightCoral;
		private Color mFallingColor = Color.DimGray;

		private DataSeries mData = new DataSeries();

		//
		// Configurable settings
		//

		[PropertyConfig("Display Summary", 
			"Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
		[System.ComponentModel.DefaultValue(true)]
		public bool DisplaySummary { get; set; } = true;

		[PropertyConfig("Display Net Position Value", 
			"Display the net position value.", CustomGroup = "Summaries")]
		[System.ComponentModel.DefaultValue(true)]
		public bool DisplayNetPosSummary { get; set; } = true;



		/// <summary>
		/// Construct a net position study
		/// </summary>
		/// <param name="chart"></param>
		/// <param name="interval"></param>
		/// <param name="market"></param>
		/// <param name="restoreID"></param>
		public NetPositionStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
			: base(chart, interval, market, restoreID)
		{
		}

		/// <summary>
		/// Custom label for this study.
		/// </summary>
		[PropertyConfig("Custom Label", "Custom label for this study.", 0)]
		[System.ComponentModel.DefaultValue("")]
		public string Label
		{
			get { return StudyName;  }
			set { CustomLabel = value; }
		}

		/// <summary>
		/// Returns unique identifier for this study.
		/// </summary>
		public override string Id
		{
			get { return UniqueId.ToString(); }
		}

		/// <summary>
		/// Returns the name of this study.
		/// </summary>
		public override string StudyName
		{
			get {
				return ((CustomLabel == string.Empty) ? "Net Position" : CustomLabel);
			}
		}

		/// <summary>
		/// Default chart position for this study
		/// </summary>
		public override StudyPosition DefaultPosition
		{
			get { return StudyPosition.Separate; }
		}

		/// <summary>
		/// Create the value scale for use with this study.
		/// </summary>
		/// <returns>Returns the value scale for this study</returns>
		public override IValueScale CreateValueScale()
		{
			//Setup the options to use the correct scaling
			ValueScaleOptions opts = new ValueScaleOptions();
			// Net position is shown on a scale centred on zero, with long and short shown
			// symmetrically and no baseline fill.
			opts.BehaviorOptions |= ScaleBehavior.ScaleSymmetric;
			opts.BehaviorOptions &= ~ScaleBehavior.PlotToBaseline;

			//Return the new scale
			ValueScale scale = new ValueScale(Panel, opts);
			return scale;
		}

		/// <summary>
		/// Returns the range of values that should be shown on the given
		/// value scale for the specified range of time.  If the range
		/// of time desired is null, don't clip the values based on time.
		/// </summary>
		/// <param name="range"></param>
		/// <returns></returns>
		public override Range<double> GetScaleValueRange(TimeRange range)
		{
			// Widening the range by -5 and 5 keeps the scale from collapsing when the position is
			// flat or unchanged.
			Range<double> space = mData.SeriesValueRange.Expanded(Range.Of<double>(-5, 5));
			return space;
		}

		/// <summary>
		/// Returns the times over which this study should be drawn. Used to center
		/// the study with the time scale.
		/// </summary>
		/// <returns></returns>
		public override TimeRange GetTimeRange()
		{
			return mData.SeriesTimeRange;
		}

		/// <summary>
		/// Get the nummber of intervals before the first calculated interval.
		/// We can calculate periods on the fly.
		/// </summary>
		public override int PreceedingIntervals
		{
			get { return 0; }
		}

		/// <summary>
		/// Update the study.
		/// </summary>
		protected override void OnUpdateStudy()
		{
			// Every update reruns the full computation from the first fill, since a position is a
			// running total of all earlier fills.
			RecomputeStudy();
		}

		/// <summary>
		/// Recompute the study.
		/// </summary>
		protected override void OnRecomputeStudy()
		{
			// The series is cleared before recomputing, or the fills would be added onto the
			// totals left from the last run.
			mData.Clear();
			ComputeStudy(null);
		}

		/// <summary>
		/// Paint the study to the given graphics.
		/// </summary>
		/// <param name="p"></param>
		public override void Paint(PaintArgs p)
		{
			//Draw the position plot
			DrawChartPlot(p);
		}

		/// <summary>
		/// Reset the study graphic display.
		/// </summary>
		protected override void OnResetStudy()
		{
			mData.Clear();
		}

		/// <summary>
		/// Returns the summary items that summarize this study best.
		/// </summary>
		/// <param name="time"></param>
		/// <returns></returns>
		protected override Summary GetSummary(DateTime time)
		{
			if (!DisplaySummary)
				return Summary.Empty;

			// With no points, or with the value hidden, only the study name is shown.
			if (mData.Count == 0 || !DisplayNetPosSummary)
				return new Summary(SummaryIcon.Area, StudyName);

			PositionValue my_value = null;

			// DateTime.MaxValue asks for the latest value, so the last point is used and no time
			// lookup is made.
			if (time != DateTime.MaxValue)
			{
				my_value = mData.GetNearestItem(time) as PositionValue;
			}
			else
			{
				my_value = mData[mData.Count - 1] as PositionValue;
			}

			// Fractional positions are not expected, so the value is formatted with no decimals.
			return new Summary(SummaryIcon.Area, string.Format("{0}  {1:N0}", StudyName, my_value.NetPos));
		}

		//
		// IConfigurable Members
		//
		public string ObjectName { get { return StudyName; } }
		public string ObjectId { get { return Id; } }

		public string Category { get { return Panel.Category; } }
		public IConfigCategory ConfigCategory { get { return Panel.ConfigCategory; } }

		public bool FilterProperty(string propertyname)
		{
			return false;
		}

		public bool IsEnabled(string propertyname)
		{
			// The net position value option can only be changed while the summary itself is shown.
			if (propertyname == "DisplayNetPosSummary") {
				return DisplaySummary;
			} else
				return IsPropertyEnabled(propertyname);
		}


		/// <summary>
		/// Draw the chart plot values.
		/// </summary>
		/// <param name="p"></param>
		private void DrawChartPlot(PaintArgs p)
		{
			// Drop the cache if needed
			if (p.IsBuffered)
				ClearHitCache();

			// Save state
			System.Drawing.Drawing2D.GraphicsState saved_state = p.Graphics.Save();
			try
			{
				// Create and track all resources
				using (DisposableCollection disposer = new DisposableCollection())
				{
					//Create the pens to be used
					Color line_color = Color.DarkBlue;
					float line_width = 2f;
					Color cline_color = Color.Black;
					Color scale_line_color = Color.Black;

					//Create the pens to be used
					Pen plot_pen = new Pen(line_color, (int)line_width);
					plot_pen.EndCap = System.Drawing.Drawing2D.LineCap.Round;
					disposer.Add(plot_pen);

					Pen cl_pen = new Pen(scale_line_color);
					cl_pen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash;
					disposer.Add(cl_pen);

					//Save state so we can draw the overlay
					System.Drawing.Drawing2D.GraphicsState state = p.Graphics.Save();
					try
					{
						try
						{
							//Draw overlay lines
							float yvalue;

							//zero line
							yvalue = (float)Math.Round(p.ValueScale.ValuePosition(0), 0);
							p.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighSpeed;
							p.Graphics.DrawLine(cl_pen, p.PlotRect.Left, yvalue, p.PlotRect.Right, yvalue);
						}
						catch (Exception exception)
						{
							Tracing.ErrorTrace("NetPositionStudy.DrawChartPlot(), Render error drawing center line. {0}", exception);
						}
					}
					finally
					{
						// The overlay state is restored so that the smoothing mode set for the
						// zero line does not carry over to the step plot.
						p.Graphics.Restore(state);
					}

					if (!p.PlotRange.IsEmpty && mData.Count > 0)
					{
						DateTime tradetime = Market.GetCurrentTradeDate();
						DateTime localtime = Market.RemoteTime();

						DataDefinition def = DataDef;
						// The current trade date's bar is passed as the last bar, so the step line
						// can be drawn out to it.
						this.DrawStepPlot(p, plot_pen, mData, def["POS"], p.TimeScale.Args.RoundDownToInterval(tradetime, localtime));
					}
				}
			}
			catch (Exception exception)
			{
				Tracing.ErrorTrace("NetPositionStudy.DrawChartPlot(), Render failed. {0}", exception);
			}
			finally
			{
				// Restore state back
				p.Graphics.Restore(saved_state);
			}
		}

		/// <summary>
		/// Compute the study from some point.  
		/// Note: this is a lazy algorithm.  It computes all data up to current bar
		/// every time rather than try to reorder or resum based on a specific point change.
		/// </summary>
		/// <param name="startpt">Data point to start computing (if null, start from beginning)</param>
		private void ComputeStudy(PositionValue startpt)
		{
			// Get the fills starting with the very first
			DataSeries<Fill> fills = Chart.GetFills();

			// Get the bar data where we will add points
			BarDataSeries barData = BarData;

			// Begin updating position data series
			mData.BeginUpdate();
			try
			{
				foreach (Fill fill in fills)
				{
					// Skip zero sized fills
					if (fill.Volume <= 0)
						continue;

					// Get fill trade date - can be other than Market.GetCurrentDate().
					DateTime fill_trade_date = Market.GetTradeDate(fill.Time);

					// Get the new fill bar time
					DateTime fillbartime = barData.Args.RoundDownToInterval(fill_trade_date, fill.Time);

					// Compute fill size for this bar - positive for buy, negative for sell
					int deltaSize = 0;
					// A side other than Buy or Sell leaves the change at 0, but it still creates
					// or rewrites a point at that bar.
					switch (fill.Side)
					{
						case Side.Buy: deltaSize = fill.Volume; break;
						case Side.Sell: deltaSize = -fill.Volume; break;
					}

					// Find if we already have a data point with the same bar time (bar was seen before)
					PositionValue currentpt = mData[fillbartime] as PositionValue;
					// If a later fill falls in a bar that already has a point, its change is added
					// to that bar's total and the stored point is replaced.
					if (currentpt != null)
					{
						currentpt = new PositionValue(fillbartime, currentpt.Value + deltaSize);
						mData.AddDataPoint(currentpt);
					}
					else // otherwise create new data point
					{
						double newpos = deltaSize;
						// A new bar carries on from the last point's total; this depends on fills
						// arriving in time order so that the last point is the latest bar.
						PositionValue prevpt = mData.GetLastItem() as PositionValue;
						if (prevpt != null)
							newpos += prevpt.Value;

						currentpt = new PositionValue(fillbartime, newpos);
					}
					mData.AddDataPoint(currentpt);
				}
			}
			catch (Exception exception)
			{
				// An exception stops the loop, so the series keeps only the fills processed before
				// it.
				Tracing.ErrorTrace("NetPositionStudy.ComputeStudy(), Computation failed. {0}", exception);
			}
			finally
			{
				// Commit the data updates
				mData.EndUpdate();
			}
		}

		// Static data providing definition of data fields returned
		// by this study
		static NetPositionStudy()
		{
			DataDef = new DataDefinition("POS", typeof(PositionValue));
			// The position field is shown as a whole number.
			DataDef.AddDataField(new DataField<PositionValue, double>("POS", v => v.NetPos, true, "{0:F0}", false, true));
		}

		// IDataProvider implementation
		public DataDefinition DataDefinition
		{
			get { return DataDef; }
		}

		// IDataProvider implementation
		public IDataSource Data
		{
			get { return mData; }	
		}
	}
}
