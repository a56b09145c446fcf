using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Chart.Studies
{
	/// <summary>
	/// A Bill Williams, Market Facilitation Index study.
	/// </summary>
	[Study("BW MFI",
		"Market Facilitation Index",
		StudyType.Indicator,
		StudyCategory.MoneyFlow,
		Description="A measure of market reaction to new volume.", 
		Enabled=true)]
	[Configurable("Market Facilitation Index Study",
		"Displays the market facilitation index.",
		UserDefaults=true)]
	internal class BWMFIStudy : Study, IDataProvider
	{
		/// <summary>
		/// Data definition associated with the MFI values.
		/// </summary>
		private static readonly DataDefinition DataDef;

		
		/// <summary>
		/// Raised when underlying data changes.
		/// </summary>
		/// <remarks>
		/// The event arguments specify the type of changes that have
		/// occurred in the underlying data.
		/// </remarks>
		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
		/// <summary>
		/// The data underpinning the study.
		/// </summary>
		private readonly DataSeries<BWMFIValue> mData =
			new DataSeries<BWMFIValue>();

		/// <summary>
		/// The color to use when the MFI and volume increase.
		/// </summary>
		[PropertyConfig("MFI+ Vol+",
			"The color to use when the MFI and volume increase.")]
		[DefaultValue(typeof(Color), "#00FF00")]
		public Color Color1 { get; set; } = Color.FromArgb(0, 255, 0);
		/// <summary>
		/// The color to use when the MFI and volume decrease.
		/// </summary>
		[PropertyConfig("MFI- Vol-",
			"The color to use when the MFI and volume decrease.")]
		[DefaultValue(typeof(Color), "Red")]
		public Color Color2 { get; set; } = Color.Red;
		/// <summary>
		/// The color to use when the MFI decreases but
		/// the volume increases.
		/// </summary>
		[PropertyConfig("MFI- Vol+",
			"The color to use when the MFI decreases but the volume increases.")]
		[DefaultValue(typeof(Color), "Pink")]
		public Color Color3 { get; set; } = Color.Pink;
		/// <summary>
		/// The color to use when the MFI increases but
		/// the volume decreases.
		/// </summary>
		[PropertyConfig("MFI+ Vol-",
			"The color to use when the MFI increases but the volume decreases.")]
		[DefaultValue(typeof(Color), "Blue")]
		public Color Color4 { get; set; } = Color.Blue;

		/// <summary>
		/// Constructor for the data definition
		/// </summary>
		static BWMFIStudy()
		{
			// Built once per type and shared by every instance, so all MFI studies expose the same
			// single "BWMFI" field, formatted to two decimals.
			DataDef = new DataDefinition("BWMFI",typeof(BWMFIValue));
			DataDef.AddDataField(new DataField<BWMFIValue, double>(
				"BWMFI",
				v => v.BWMFI,
				true,
				"{0:N2}",
				false,
				true));
		}

		/// <summary>
		/// Default constructor for configuration
		/// </summary>
		public BWMFIStudy()
			: base(BarDataSeries.Empty)
		{
			// The parameterless constructor, used for configuration, still forwards series updates
			// so that subscribers to DataSourceUpdated see changes from mData.
			mData.DataSourceUpdated += (sender, e) =>
				OnDataSourceUpdated(e);
		}
		/// <summary>
		/// Constructor which should be used publicly.
		/// </summary>
		public BWMFIStudy(
			ChartPanel chart, BarInterval interval,
			IMarket market, string restoreID)
			: base(chart, interval, market, restoreID, string.Empty)
		{
			// The chart may be null; when it is present, the shared price scale is hidden because
			// this study draws on its own value scale.
			if (chart != null)
			{
				chart.DisplayValueScale = false;
			}
			mData.DataSourceUpdated += (sender, e) =>
				OnDataSourceUpdated(e);
		}
		private void OnDataSourceUpdated
			(DataSeriesUpdatedEventArgs e)
		{
			if (DataSourceUpdated != null)
			{
				// A subscriber that throws is only traced, so one failing handler cannot abort the
				// series update that raised the event.
				try
				{
					DataSourceUpdated(this, e);
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace("BWMFIStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
				}
			}
		}

		/// <summary>
		/// Custom label for the study.
		/// </summary>
		[PropertyConfig("Custom Label",
			"Custom label for this study.")]
		[DefaultValue("")]
		[DefaultOverridable(false)]
		public string Label
		{
			get { return StudyName; }
			set { CustomLabel = value; }
		}

		/// <summary>
		/// Whether to display the summary information for this study
		/// or not.
		/// </summary>
		[PropertyConfig("Display Summary",
			"Whether to display the summary information for " +
			"this study or not.",
			CustomGroup="Summaries")]
		[DefaultValue(true)]
		public bool DisplaySummary { get; set; } = true;

		/// <summary>
		/// Whether to display the MFI value.
		/// </summary>
		[PropertyConfig("Display MFI Value",
			"Display the MFI value.",
			CustomGroup="Summaries")]
		[DefaultValue(true)]
		public bool DisplayMFISummary { get; set; } = true;

		/// <summary>
		/// Returns the string ID for the study.
		/// </summary>
		public override string Id
		{
			get
			{
				return UniqueId.ToString();
			}
		}
		/// <summary>
		/// Returns the name of the study.
		/// </summary>
		public override string StudyName
		{
			get
			{
				if (CustomLabel == string.Empty)
				{
					return "Market Facilitation Index";
				}
				else
				{
					return CustomLabel;
				}
			}
		}
		/// <summary>
		/// Returns a text summary for the study at the specified time.
		/// </summary>
		/// <param name="time">The time for which to retrieve the summary.
		/// </param>
		/// <returns></returns>
		protected override Summary
			GetSummary(DateTime time)
		{
			// Returning Summary.Empty hides the study from the summary entirely; the branch below
			// still shows the name when there is no data or the value is turned off.
			if (!DisplaySummary)
			{
				return Summary.Empty;
			}
			if (mData.Count == 0 || !DisplayMFISummary)
			{
				return new Summary(
					SummaryIcon.HistBars,
					StudyName);
			}

			BWMFIValue val = null;
			// DateTime.MaxValue is taken to mean "latest", so the last point is shown instead of a
			// nearest-time lookup.
			if (time != DateTime.MaxValue)
			{
				val = mData.GetNearestItem(time);
			}
			else
			{
				val = mData.GetLastItem();
			}

			return new Summary(
				SummaryIcon.HistBars,
				string.Format("{0} {1:N4}", StudyName, val.BWMFI));
		}
		public override StudyPosition DefaultPosition
		{
			get { return StudyPosition.Separate; }
		}
		/// <summary>
		/// Returns a new instance of a value scale to be used with
		/// the study.
		/// </summary>
		public override IValueScale CreateValueScale()
		{
			ValueScaleOptions scaleopts =
				new ValueScaleOptions();
			ValueScale scale =
				new ValueScale(Panel, scaleopts);
			scale.OptimizeScale = true;
			scale.Decimals = 4;
			return scale;
		}
		/// <summary>
		/// Returns the range of values to display for the specified
		/// time range.
		/// </summary>
		/// <param name="range">The time range of interest.</param>
		public override Range<double>
			GetScaleValueRange(TimeRange range)
		{
			// Expanding by zero keeps the range exactly at the data's minimum and maximum.
			return mData.GetValueRange(range).Expanded(0.0);
		}
		/// <summary>
		/// Returns the time range of all data.
		/// </summary>
		public override TimeRange GetTimeRange()
		{
			return mData.SeriesTimeRange;
		}

		/// <summary>
		/// Returns the number of intervals preceeding the first that
		/// are required for properly computing the study.
		/// </summary>
		public override int PreceedingIntervals
		{
			// One earlier bar is required because each bar's colour compares its MFI and volume
			// with those of the bar before it.
			get { return 1; }
		}

		/// <summary>
		/// Update study values.
		/// </summary>
		protected override void OnUpdateStudy()
		{
			// An incremental update restarts at the last stored point, so the newest bar, which
			// may still be changing, is computed again.
			if (mData.Count == 0)
			{
				ComputeStudy(null);
			}
			else
			{
				BWMFIValue val = mData.GetLastItem();
				ComputeStudy(val);
			}
		}
		/// <summary>
		/// Recompute the study.
		/// </summary>
		protected override void OnRecomputeStudy()
		{
			// A full recompute discards every point and rebuilds from bar zero.
			mData.Clear();
			ComputeStudy(null);
		}
		/// <summary>
		/// Renders the study.
		/// </summary>
		/// <param name="p">Parameters for painting.</param>
		public override void Paint(PaintArgs p)
		{
			DrawChartPlot(p);
		}
		/// <summary>
		/// Resets the study.
		/// </summary>
		protected override void OnResetStudy()
		{
			mData.Clear();
		}

		/// <summary>
		/// Unique display name for this data provider.
		/// </summary>
		public string ObjectName
		{
			get { return StudyName; }
		}
		/// <summary>
		/// Unique identifier for this object.
		/// </summary>
		public string ObjectId
		{
			get { return Id; }
		}
		/// <summary>
		/// Name of the category in which this object should be
		/// grouped.
		/// </summary>
		public string Category
		{
			get { return Panel == null ? ObjectName : Panel.Category; }
		}
		/// <summary>
		/// Returns the category of the chart in which this
		/// panel resides.
		/// </summary>
		public IConfigCategory ConfigCategory
		{
			get { return Panel.ConfigCategory; }
		}
		/// <summary>
		/// Defines a custom configuration filter to apply.
		/// </summary>
		/// <param name="propertyname"></param>
		public bool FilterProperty(string propertyname)
		{
			return IsPropertyFiltered(propertyname);
		}
		/// <summary>
		/// Determines whether a specific property should be
		/// enabled or not.
		/// </summary>
		public bool IsEnabled(string propertyname)
		{
			return IsPropertyEnabled(propertyname);
		}

		/// <summary>
		/// Definition of the data exposed by this provider.
		/// </summary>
		public DataDefinition DataDefinition
		{
			get { return DataDef; }
		}
		/// <summary>
		/// The data exposed by this provider.
		/// </summary>
		public IDataSource Data
		{
			get { return mData; }
		}

		/// <summary>
		/// Renders the MFI data.
		/// </summary>
		/// <param name="p">Parameters to use when painting.</param>
		private void DrawChartPlot(PaintArgs p)
		{
			// Hit regions are cleared only on buffered paints, so unbuffered repaints keep the
			// existing hit regions.
			if (p.IsBuffered)
			{
				ClearHitCache();
			}
			if (p.PlotRange.IsEmpty || mData.Count < 1)
			{
				return;
			}
			// 'Save' the graphis state
			GraphicsState gs = p.Graphics.Save();
			try
			{
				using (DisposableCollection disps =
					new DisposableCollection())
				{
					this.DrawHistogramPlot<BWMFIValue>(
						p,
						(pt, gc) =>
							{
								// The pen and the brush choosers must map each ColorCase to the
								// same colour, otherwise the outline and the fill of a bar will
								// differ; Squat falls to the default and uses Color4.
								switch (pt.Color)
								{
									case BWMFIValue.ColorCase.Green:
										return gc.GetPen(Color1);
									case BWMFIValue.ColorCase.Fade:
										return gc.GetPen(Color2);
									case BWMFIValue.ColorCase.Fake:
										return gc.GetPen(Color3);
									default:
										return gc.GetPen(Color4);
								}
							},
						(pt, gc) =>
							{
								switch (pt.Color)
								{
									case BWMFIValue.ColorCase.Green:
										return gc.GetBrush(Color1);
									case BWMFIValue.ColorCase.Fade:
										return gc.GetBrush(Color2);
									case BWMFIValue.ColorCase.Fake:
										return gc.GetBrush(Color3);
									default:
										return gc.GetBrush(Color4);
								}
							},
						mData,
						DataDef.PrimaryField, 0.85f);

					// Negative bar line.
					GraphicsState gs2 = p.Graphics.Save();
					try
					{
						p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;
						// The zero line is rounded to a whole pixel and drawn without smoothing so
						// the dash stays crisp and one pixel high.
						float y = (int)Math.Round(p.ValueScale.ValuePosition(0.0),0);
						Pen negpen = new Pen(Color.Black);
						negpen.DashStyle = DashStyle.Dash;
						disps.Add(negpen);
						p.Graphics.DrawLine(negpen, p.PlotRect.Left,
							y, p.PlotRect.Right, y);

					}
					catch (Exception ex)
					{
						Tracing.ErrorTrace("PercentagePriceOscillatorStudy.DrawChartPlot()," +
							" Render failed. {0}", ex);
					}
					finally
					{
						p.Graphics.Restore(gs2);
					}
				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("PercentagePriceOscillatorStudy.DrawChartPlot()," +
					" Render failed. {0}", ex);
			}
			finally
			{
				// Restore the graphics state
				p.Graphics.Restore(gs);
			}
		}

		/// <summary>
		/// Computes the study.
		/// </summary>
		/// <param name="startpt">Point at which to start computing
		/// study values.</param>
		private void ComputeStudy(BWMFIValue startpt)
		{
			int algostart = 0;
			if (startpt != null)
			{
				// DataIndex is a bar index, so restarting at it assumes that mData index i always
				// holds the value for BarData index i.
				algostart = startpt.DataIndex;
			}

			mData.BeginUpdate();
			try
			{
				BWMFIValue last = null;
				// When restarting past the first bar, the value just before the start seeds the
				// comparison so colouring continues unbroken.
				if (algostart > 0)
				{
					last = mData[algostart - 1];
				}

				for (int i = algostart; i < BarData.Count; i++)
				{
					IBarDataPoint bar = BarData[i];
					double high = bar.High;
					double low = bar.Low;
					int vol = bar.Volume;

					// Bars with no volume get an MFI of 0 rather than dividing by zero.
					double mfi = 0.0;
					if (vol > 0)
					{
						// Example: a bar with high 105, low 100 and volume 50 gives an MFI of 5 /
						// 50 = 0.1.
						mfi = (high - low) / vol;
					}

					// The first bar, or any bar lacking a predecessor, has nothing to compare
					// against and stays Green.
					BWMFIValue.ColorCase col = BWMFIValue.ColorCase.Green;

					IBarDataPoint prev = BarData.GetPreceedingItem(
						bar.Time);

					// MFI is compared with the previous stored value while volume is compared with
					// the preceding bar by time; exactly one of the four branches matches, with
					// ties counting as increases.
					if (last != null && prev != null)
					{
						if (mfi >= last.BWMFI && vol >= prev.Volume)
						{
							col = BWMFIValue.ColorCase.Green;
						}
						else if (mfi < last.BWMFI && vol < prev.Volume)
						{
							col = BWMFIValue.ColorCase.Fade;
						}
						else if (mfi < last.BWMFI && vol >= prev.Volume)
						{
							col = BWMFIValue.ColorCase.Fake;
						}
						else if (mfi >= last.BWMFI && vol < prev.Volume)
						{
							col = BWMFIValue.ColorCase.Squat;
						}
					}

					BWMFIValue val =
						new BWMFIValue(
							bar.Time,
							mfi, col, i);
					mData.AddDataPoint(val);

					last = val;
				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("BWMFIStudy.ComputeStudy(), Computation failed. {0}", ex);
			}
			finally
			{
				// EndUpdate runs even after a failure, so the series is never left in update mode;
				// points already added before the failure are kept.
				mData.EndUpdate();
			}
		}

		/// <summary>
		/// Underlying MFI data value.
		/// </summary>
		public class BWMFIValue : IDataPointValue, IDataSourceValue
		{
			/// <summary>
			/// Color to draw to the bar.
			/// </summary>
			public enum ColorCase
			{
				Green,
				Fade,
				Fake,
				Squat
			};

			/// <summary>
			/// Stored with its own copy of the time so that points can be looked up by time without
			/// reference to the bar.
			/// </summary>
			private readonly DateTime mTime;

			/// <summary>
			/// The MFI value.
			/// </summary>
			public readonly double BWMFI;
			/// <summary>
			/// The color to use when rendering the value.
			/// </summary>
			public readonly ColorCase Color;
			/// <summary>
			/// The index of the data item to which this value
			/// is linked.
			/// </summary>
			public readonly int DataIndex;

			/// <summary>
			/// Initializes a new instance.
			/// </summary>
			public BWMFIValue(
				DateTime time,
				double bwmfi,
				ColorCase color,
				int idx)
			{
				mTime = time;
				BWMFI = bwmfi;
				Color = color;
				DataIndex = idx;
			}

			#region IDataPointValue Members
			public double Value
			{
				get { return BWMFI; }
			}
			#endregion

			#region IDataPointValue Members

			public DateTime Time
			{
				get { return mTime; }
			}

			#endregion

			public override string ToString()
			{
				return string.Format("BWMFIValue: {0:MM/dd/yy HH:mm:ss} {1:N3}",
					mTime, BWMFI);
			}

			#region IDataSourceValue Members

			/// <summary>
			/// The data-source view returns the whole value object rather than just the number, so
			/// consumers can read both the colour and the index.
			/// </summary>
			object IDataSourceValue.Value
			{
				get { return this; }
			}

			#endregion
		}
	}
}
