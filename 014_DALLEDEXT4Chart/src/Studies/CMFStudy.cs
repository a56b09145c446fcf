using System;
using System.Linq;
using System.Xml;
using System.Windows.Forms;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.MarketData;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

using DALLEDEX.T4Chart.Studies.Computations;

namespace DALLEDEX.T4Chart.Studies
{
	/// <summary>
	/// Summary description for CMFStudy.
	/// </summary>
	[Study("CMF", "Chaikin Money Flow (CMF)", StudyType.Indicator, StudyCategory.MoneyFlow, Description="Combines price and volume to show how money may be flowing into or out of a future.", Enabled=true)]
	[Configurable("Chaikin Money Flow", "Displays a Chaikin Money Flow oscillator.", UserDefaults=true)]
	class CMFStudy : Study, IConfigurable2, IConfigurable, IDataProvider
	{
		#region Data Container Object

		/// <summary>
		/// One computed point. Besides the CMF value it holds the running totals as they stood
		/// before this bar, so an update can resume from it.
		/// </summary>
		private class CMFValue : IDataPointValue
		{
			private readonly DateTime mTime;

			public readonly double CMF;

			public readonly double ACCDist;
			/// <summary>
			/// These are the running ADL, window sum and window volume before this bar was added.
			/// Resuming at DataIndex therefore recomputes this same bar.
			/// </summary>
			public readonly double PrevACCDist;
			public readonly double PrevCumACCDist;
			public readonly int PrevCumVol;
			/// <summary>
			/// Index of the bar in BarData that produced this point.
			/// </summary>
			public readonly int DataIndex;

			#region Constructors

			public CMFValue(DateTime time, double cmf, double acc, double prevacc, double prevcumacc, int prevcumvol, int idx)
			{
				mTime = time;

				CMF = cmf;

				ACCDist = acc;
				PrevACCDist = prevacc;
				PrevCumACCDist = prevcumacc;
				PrevCumVol = prevcumvol;
				DataIndex = idx;
			}

			#endregion

			#region IPlotData Members

			public double Value
			{
				get { return CMF; }
			}

			public DateTime Time
			{
				get { return mTime; }
			}

			object IDataSourceValue.Value
			{
				// The non-generic value is the point itself, so consumers can read every field of
				// the point.
				get { return this; }
			}

			#endregion
		}

		#endregion

		#region Members

		private static readonly DataDefinition DataDef;

		private int mPeriods = 21;
		private Color mBuyingColor = Color.LightGreen;
		private Color mSellingColor = Color.LightPink;

		ChartData.DataSeries mData = new ChartData.DataSeries();
		
		#endregion

		#region Constructor

        /// <summary>
        /// This instantiates the object from serialized data when restoring a page.
        /// </summary>
        /// <param name="chart"></param>
		public CMFStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID): base(chart, interval, market, restoreID, string.Empty)
		{
			// Forwards every change to mData to this study's own consumers.
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

		/// <summary>
		/// Re-raises a series update to subscribers. A handler that throws is traced and swallowed.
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
                    global::Tracing.ErrorTrace("CMFStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
				}
			}
		}

		#endregion

		#region Configurable Properties

		[PropertyConfig("Custom Label", "Custom label for this study.")]
		[DefaultValue(""), DefaultOverridable(false)]
		public string Label
		{
			// Returns the custom label only; an empty label leaves StudyName to show the
			// generated name, e.g. "CMF(21)".
			get { return CustomLabel; }
			set { this.CustomLabel = value; }
		}
        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Periods", "The number of periods of Accumulation/Distribution to use in computing the oscillator.", MinValue = 1, MaxValue = 10000)]
		[DefaultValue(21)]
		public int Periods
		{
			get
			{
				return mPeriods;
			}
			set
			{
				// The series is recomputed only when the period actually changes.
				bool recompute = mPeriods != value;
				mPeriods = value;

				if (recompute)
				{
					RecomputeStudy();
				}
			}
		}

        [PropertyConfig("Display CMF Value", "Display the CMF value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayCMFSummary { get; set; } = true;

        [PropertyConfig("Buying Pressure Color", "The color to draw when the CMF indicates buying pressure.")]
		[DefaultValue(typeof(Color), "LightGreen")]
		public Color BuyingPressureColor
		{
			get
			{
				return mBuyingColor;
			}
			set
			{
				mBuyingColor = value;
			}
		}

		[PropertyConfig("Selling Pressure Color", "The color to draw when the CMF indicates selling pressure.")]
		[DefaultValue(typeof(Color), "LightPink")]
		public Color SellingPressureColor
		{
			get
			{
				return mSellingColor;
			}
			set
			{
				mSellingColor = value;
			}
		}

		#endregion

		#region IStudy Implementation

		/// <summary>
		/// A string to uniquely identify the study.
		/// </summary>
		/// <remarks>
		/// This is used by the platform to populate menus.
		/// </remarks>
		public override string Id
		{
			get { return UniqueId.ToString(); }
		}

		public override string StudyName
		{
			get
			{
				// The generated name is used only when no custom label is set.
				if (CustomLabel == string.Empty)
				{
					return "CMF(" + mPeriods.ToString() + ")";
				}
				
				return CustomLabel;
			}
		}

        /// <summary>
        /// Gets the graph summary text.
        /// </summary>
        /// <param name="time">The date time o retrieve the summary for</param>
        /// <returns></returns>
        protected override Summary GetSummary(DateTime time)
        {
            if (!DisplaySummary)
            {
                return Summary.Empty;
            }

            if (mData.Count == 0 || !DisplayCMFSummary)
            {
                return new Summary(SummaryIcon.Area, StudyName);
            }

            CMFValue nearest = null;
            if (time != DateTime.MaxValue)
            {
                nearest = mData.GetNearestItem(time) as CMFValue;
            }
            else
            {
                // DateTime.MaxValue asks for the latest point.
                nearest = mData[mData.Count - 1] as CMFValue;
            }
            // Zero shows as black. Positive values use the buying colour and negative values the
            // selling colour.
            Color color = nearest.CMF >= 0 ? BuyingPressureColor : SellingPressureColor;
            color = nearest.CMF == 0 ? Color.Black : color;
            // The outline is a darker shade of the fill, e.g. a channel of 200 becomes 150. The
            // three-argument FromArgb is fully opaque.
            float gradientFactor = 0.75f;

            Color secondaryColor = Color.FromArgb(
                (int)(color.R * gradientFactor),
                (int)(color.G * gradientFactor),
                (int)(color.B * gradientFactor));

            return new Summary(SummaryIcon.Area, string.Format("{0}  {1:N3}", StudyName, nearest.CMF), secondaryColor, color);
        }

		/// <summary>
		/// The default position where this study should reside.
		/// </summary>
		public override StudyPosition DefaultPosition
		{
			get { return StudyPosition.Separate; }
		}
		
		/// <summary>
		/// Creates a value scale for this study.
		/// </summary>
		/// <returns></returns>
		public override IValueScale CreateValueScale()
		{
			ValueScaleOptions valueScaleOptions = new ValueScaleOptions();
			// The scale is symmetric around zero, so buying and selling areas keep comparable
			// heights.
			valueScaleOptions.BehaviorOptions = ScaleBehavior.ScaleSymmetric;
			ValueScale valueScale = new ValueScale(Panel, valueScaleOptions);
			valueScale.Decimals = 1;
			return valueScale;
		}

		/// <summary>
		/// Gets the vertical range of the study.
		/// </summary>
		/// <param name="range">Time Range</param>
		/// <returns>The vertical range of the study for the specified time range.</returns>
        public override Range<double> GetScaleValueRange(TimeRange range)
		{
			return mData.SeriesValueRange;
		}

		/// <summary>
		/// Gets the horizontal range of the data.
		/// </summary>
		/// <returns></returns>
        public override TimeRange GetTimeRange()
		{
			return mData.SeriesTimeRange;
		}

		/// <summary>
		/// Gets the number of data intervals required to render the study without errors.
		/// </summary>
		public override int PreceedingIntervals
		{
			// The study needs one full window of bars before its first value.
			get { return Periods; }
		}

		/// <summary>
		/// Updates the entire study when the study is first created or 
		/// new data arrives without a time range overlap.
		/// </summary>
		protected override void OnUpdateStudy()
		{
			// Bootstrap:  Adjust the existing data to discard the 
			// unfinished last bar and recompute from the last 
			// complete bar.
			if (mData.Count == 0)
			{
				ComputeStudy(null);
			}
			else
			{
				CMFValue last = mData.GetLastItem() as CMFValue;
				ComputeStudy(last);
			}
		}

		/// <summary>
		/// Recomputes the entire study when the study's configuration changes,
		/// such as colors or periods.
		/// </summary>
		protected override void OnRecomputeStudy()
		{
			// The series is cleared first, so the full pass starts from index 0 and empty totals.
			mData.Clear();

			ComputeStudy(null);
		}

		/// <summary>
		/// Renders the study.
		/// </summary>
		/// <param name="p"></param>
		public override void Paint(PaintArgs p)
		{
			DrawChartPlot(p);
		}

		/// <summary>
		/// Resets any computed values.
		/// </summary>
		protected override void OnResetStudy()
		{
			mData.Clear();
		}

		#endregion

		#region IConfigurable2 Implementation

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
			return IsPropertyFiltered(propertyname);
		}

		public bool IsEnabled(string propertyname)
		{
			if (propertyname == "DisplayCMFSummary")
			{
				return DisplaySummary;
			}
			return IsPropertyEnabled(propertyname);
		}

		#endregion

		#region Rendering

		// Draws the chart event-based plot.
		private void DrawChartPlot(PaintArgs p)
		{
			if (p.IsBuffered)
			{
				this.ClearHitCache();
			}

			// No ranges to indicate we're not ready or not showing.
			if (p.PlotRange.IsEmpty || mData.Count < 2)
			{
				return;
			}

			// Must draw in the plot panel.
			GraphicsState savedState = p.Graphics.Save();
			try
			{
				using (DisposableCollection disposer = new DisposableCollection())
				{
					Brush buyingbrush = new SolidBrush(mBuyingColor);
					disposer.Add(buyingbrush);
					Brush sellingbrush = new SolidBrush(mSellingColor);
					disposer.Add(sellingbrush);
					float gradientFactor = 0.75f;
					Pen buyingpen= new Pen(Color.FromArgb(
						(int) (mBuyingColor.R * gradientFactor),
						(int) (mBuyingColor.G * gradientFactor),
						(int) (mBuyingColor.B * gradientFactor)));
					disposer.Add(buyingpen);
					Pen sellingpen= new Pen(Color.FromArgb(
						(int) (mSellingColor.R * gradientFactor),
						(int) (mSellingColor.G * gradientFactor),
						(int) (mSellingColor.B * gradientFactor)));
					disposer.Add(sellingpen);

					this.DrawAreaPlot(p, buyingpen, sellingpen, 
						buyingbrush, sellingbrush, mData, DataDefinition["CMF"]);
				}
			}
			catch (Exception ex)
			{
				global::Tracing.ErrorTrace("CMStudy.DrawChartPlot(), Render error. {0}", ex);
			}
			finally
			{
				p.Graphics.Restore(savedState);
			}
		}

		/// <summary>
		/// Keeps running totals. sumADE is the cumulative accumulation/distribution line, sum adds
		/// up each bar's money flow volume over the window, and sumVol adds up the volume over the
		/// window. CMF is sum / sumVol.
		/// </summary>
		private void ComputeStudy(CMFValue startpt)
		{
			int i = 0;
			double sumADE = 0;
			double sum = 0;
			int sumVol = 0;

			if (startpt != null)
			{
				i = startpt.DataIndex;
				sumADE = startpt.PrevACCDist;
				sum = startpt.PrevCumACCDist;
				sumVol = startpt.PrevCumVol;
			}

			mData.BeginUpdate();
			try
			{
				// BeginUpdate/EndUpdate wrap the whole loop, so the series is finalised even when
				// a bar fails.
				for (; i < BarData.Count; i++)
				{
					IBarDataPoint point = BarData[i];
					double adl = MoneyFlowVolume(point);
					// The totals are captured before this bar is added, so that the stored point
					// can resume here.
					double prevADL = sumADE;
					sumADE = sumADE + adl;
					sum = sum + adl;
					sumVol = sumVol + point.Volume;

					// Don't compute until we have enough periods to compute the value.
					if (i >= (mPeriods - 1))
					{
						// sumVol is an int, so the division is done in double. A zero volume gives
						// NaN or Infinity instead of throwing.
						double cmf = sum / sumVol;
						mData.AddDataPoint(new CMFValue(point.Time, cmf, sumADE, prevADL, 
							sum - adl, sumVol - point.Volume, i));

						// Drop off the beginning
						sum = sum - MoneyFlowVolume(BarData[i - mPeriods + 1]);
						// Removes the oldest bar of the window so the next bar sees a window of
						// mPeriods.
						sumVol = sumVol - BarData[i - mPeriods + 1].Volume;
					}
				}
			}
			catch (Exception ex)
			{
				// A failing bar ends the pass at that bar. The points already computed are kept.
				global::Tracing.ErrorTrace("CMFStudy.ComputeStudy(), Computation failed. {0}", ex);
			}
			finally
			{
				mData.EndUpdate();
			}
		}

		/// <summary>
		/// Money flow volume of one bar: its volume weighted by the close's place in its range.
		/// </summary>
		private static double MoneyFlowVolume(IBarDataPoint point)
		{
			double multiplier = 0;
			// When high equals low, the range is zero. The multiplier stays 0 instead of
			// dividing by zero.
			if (point.High != point.Low)
			{
				// Close-location value from -1 to 1. With high 10, low 6 and close 9 it is
				// (3 - 1) / 4 = 0.5, so a volume of 100 adds 50.
				multiplier = ((point.Close - point.Low) - (point.High - point.Close)) / (point.High - point.Low);
			}
			return multiplier * point.Volume;
		}

		#endregion

		#region IDataProvider Implementation

		/// <summary>
		/// This Event indicates that new data has been added to the underlying data series.
		/// This will occur on initial plot of the data, when new updated data is received, and
		/// when a page is restored.
		/// </summary>
		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		/// <summary>
		/// Declares the names and types of the item fields in each data item object
		/// that comprises this dataseries.
		/// </summary>
		public DataDefinition DataDefinition
		{
			get { return DataDef; }
		}

		public IDataSource Data
		{
			get { return mData; }
		}

		#endregion

		#region Constructor

		static CMFStudy()
		{
			// Define the fields of the dataseries.
			DataDef = new DataDefinition("CMF", typeof(CMFValue));
			// Publishes the single "CMF" field, formatted to three decimals.
			DataDef.AddDataField(new DataField<CMFValue, double>("CMF", (v) => v.CMF, true, "{0:N3}", false, true));
		}

		#endregion
    }
}
