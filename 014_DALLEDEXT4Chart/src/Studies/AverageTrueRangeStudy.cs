/*
 * Computes the average true range indicator from the chart's bar data and plots it in a separate
 * panel, optionally with the raw true range line beneath it. Results are stored as ATRValue points
 * in a DataSeries: the update and recompute hooks call ComputeStudy, which either starts from the
 * first bar or resumes from the last stored point, and Paint draws that series. A static
 * DataDefinition exposes TR and ATR fields so IDataProvider consumers can read the series, and
 * series updates are forwarded through DataSourceUpdated. Most properties only change appearance,
 * but changing Periods rebuilds the whole series.
 */
#region Imported Namespaces
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Drawing2D;
using System.ComponentModel;

using Drawing = System.Drawing;

using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Configuration;

using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
#endregion

namespace DALLEDEX.T4Chart.Studies
{
	[Study("ATR", "Average True Range", StudyType.Indicator, StudyCategory.PriceAndVolume,
				 Description="A measure of volatility.", Enabled = true)]
	[Configurable("ATR", "Average True Range", UserDefaults = true)]
	[SupportsPiggyback("PiggybackMA")]
	internal class AverageTrueRangeStudy : Study, IConfigurable2, IConfigurable, IDataProvider
	{
		/// <summary>
		/// Shared by every instance and built once in the static constructor; DrawChartPlot looks
		/// up its "TR" field by name.
		/// </summary>
		private static readonly DataDefinition	DataDef;
		/// <summary>
		/// Smoothing window, which also sets the first bar that gets a value: index mPeriods - 1.
		/// </summary>
		private int									mPeriods = 14;
		private IndicatorPlotType					mPlotType = IndicatorPlotType.Line;
		private Color								mLineColor = Color.Tomato;
		private int									mLineThickness = 1;
		private bool								mDisplayTrueRange = false;
		private Color								mTRLineColor = Color.Gray;
		private int									mTRLineThickness = 1;
		/// <summary>
		/// Holds one ATRValue per bar from index mPeriods - 1 onward; it is cleared on reset and on
		/// recompute.
		/// </summary>
		private DataSeries							mData = new DataSeries();
		
		[PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool DisplaySummary { get; set; } = true;

		[PropertyConfig("Display ATR Value", "Display the ATR value.", CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool DisplayATRSummary { get; set; } = true;
		
		/// <summary>
		/// Assigned only by CreateValueScale; until then GetSummary formats values with one
		/// decimal.
		/// </summary>
		private ValueScale							mScale = null;
		
		public AverageTrueRangeStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
			 : base(chart, interval, market, restoreID, "ATR")
		{
			// Series updates are re-raised so that consumers subscribed to this study receive it
			// as the sender.
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}
		
		public AverageTrueRangeStudy(BarDataSeries series)
			 : base(series)
		{
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}
		
		/// <summary>
		/// A subscriber's exception is logged and swallowed, so one failing listener cannot abort
		/// the series update that raised the event.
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
					Tracing.ErrorTrace("AverageTrueRangeStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
				}
			}
		}
		
		
		[RequiresRole(UserRole.Standard)]
		[PropertyConfig("Bar Interval", "Bar size for this study.",  Restorable = false), DefaultOverridable(false)]
		public BarInterval BarSize
		{
			get { return BarInterval; }
			set { BarInterval = value; }
		}
		
		[PropertyConfig("Custom Label", "Custom label for this study.")]
		[DefaultValue("ATR"), DefaultOverridable(false)]
		public string Label
		{
			get { return CustomLabel; }
			set 
			{ 
				// An empty label reverts to "ATR", which keeps StudyName from becoming just
				// "(14)".
				if (value == string.Empty)
					value = "ATR";
					
				CustomLabel = value;
			}
		}

		[PropertyConfig("Periods", "The number of periods to use in computing the moving average.", MinValue = 1, MaxValue = 10000)]
		[DefaultValue(14)]
		public int Periods
		{
			get { return mPeriods; }
			set 
			{ 
				// Compared before assigning so that re-setting the same value does not rebuild the
				// series over every bar.
				bool recompute = (mPeriods != value); 
				mPeriods = value;
				
				if (recompute)
					RecomputeStudy();
			}
		}
		
		[PropertyConfig("Plot Type", "How to plot this indicator study.")]
		[DefaultValue(IndicatorPlotType.Line)]
		public IndicatorPlotType PlotType
		{
			get { return mPlotType; }
			set { mPlotType = value; }
		}
		
		[PropertyConfig("ATR Line Color", "The color to draw the average true range line.")]
		[DefaultValue(typeof(Color), "Tomato")]
		public Color LineColor
		{
			get { return mLineColor; }
			set { mLineColor = value; }
		}
		
		[PropertyConfig("ATR Line Thickness", "The thickness of the average true range line.", MinValue=0, MaxValue=7)]
		[DefaultValue(1)]
		public int LineThickness
		{
			get { return mLineThickness; }
			set { mLineThickness = value; }
		}
		
		[PropertyConfig("Display True Range", "Display the true range.")]
		[DefaultValue(false)]
		public bool DisplayTrueRange
		{
			get { return mDisplayTrueRange; }
			set { mDisplayTrueRange = value; }
		}
		
		[PropertyConfig("TR Line Color", "The color to draw the true range line.")]
		[DefaultValue(typeof(Color), "Gray")]
		public Color TRLineColor
		{
			get { return mTRLineColor; }
			set { mTRLineColor = value; }
		}
		
		[PropertyConfig("TR Line Thickness", "The thickness of the true range line.", MinValue=0, MaxValue=7)]
		[DefaultValue(1)]
		public int TRLineThickness
		{
			get { return mTRLineThickness; }
			set { mTRLineThickness = value; }
		}
		
		public override string Id
		{
			get { return UniqueId.ToString(); }
		}

		public override string StudyName
		{
			// With the defaults this gives "ATR(14)".
			get { return string.Format("{0}({1})", Label, mPeriods); }
		}
		
		protected override Summary GetSummary(DateTime time)
		{
			if (!DisplaySummary)
				return Summary.Empty;
				
			// With no data yet, or with the value display switched off, the summary shows only the
			// name and colour.
			if (mData.Count == 0 || !DisplayATRSummary)
				return new Summary(SummaryIcon.Line, StudyName, LineColor);
				
			ATRValue	p;
							
			// DateTime.MaxValue means "latest"; any other time picks the nearest stored point.
			// With 2 scale decimals, an ATR of 2.3456 shows as "ATR(14) 2.35".
			if (time != DateTime.MaxValue)
				p = mData.GetNearestItem(time) as ATRValue;
			else
				p = mData.GetLastItem() as ATRValue;
				
			int decimals = (mScale != null) ? mScale.Decimals : 1;
			
			return new Summary(SummaryIcon.Line, string.Format("{0} {1:N" + decimals.ToString() + "}", StudyName, p.Value), LineColor);
		}

		public override StudyPosition DefaultPosition
		{
			get { return StudyPosition.Separate; }
		}
		
		public override IValueScale CreateValueScale()
		{
			// Create the scale. Force it to scale-tight since we don't want to plot zero.
			ValueScaleOptions options = new ValueScaleOptions();
			options.BehaviorOptions |= ScaleBehavior.ScaleTight;
			mScale = new ValueScale(Panel, options);
				
			return mScale;
		}

		public override Range<double> GetScaleValueRange(TimeRange range)
		{
			Range<double>	vr = new Range<double>();
			
			// TR widens the range only when it is actually drawn (DisplayTrueRange with a Line
			// plot), matching DrawChartPlot so the scale fits what is visible.
			foreach (ATRValue v in mData.PointsBetween (range))
			{
				if (mDisplayTrueRange && mPlotType == IndicatorPlotType.Line)
					vr = vr.Expanded(v.TR);
					
				vr = vr.Expanded(v.ATR);
			}
				
			return vr;
		}
	
		public override TimeRange GetTimeRange()
		{
			return mData.SeriesTimeRange;
		}
		
		public override int PreceedingIntervals
		{
			get 
			{ 
				// The study needs this many earlier bars so the first ATR value can be seeded
				// before the visible range.
				return Periods;
			}
		}
		
		protected override void OnUpdateStudy()
		{
			// An empty series is computed from bar 0. Otherwise the last stored point is passed
			// in, so ComputeStudy restarts at that point's bar index, using the ATR of the point
			// before it.
			if (mData.Count == 0)
			{
				ComputeStudy(null);
			}
			else
			{
				ATRValue	p = mData.GetLastItem() as ATRValue;	
				ComputeStudy(p);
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
			// Returning true hides the property: thickness and the TR options apply only to Line
			// plots, and the TR colour and thickness also need DisplayTrueRange.
			if (propertyname == "LineThickness" && mPlotType != IndicatorPlotType.Line)
				return true;
				
			if (propertyname == "DisplayTrueRange" && mPlotType != IndicatorPlotType.Line)
				return true;
				
			if (propertyname == "TRLineColor" && (mPlotType != IndicatorPlotType.Line || !mDisplayTrueRange))
				return true;
				
			if (propertyname == "TRLineThickness" && (mPlotType != IndicatorPlotType.Line || !mDisplayTrueRange))
				return true;
				
			return IsPropertyFiltered(propertyname);
		}
		
		public bool IsEnabled(string propertyname)
		{
			// The ATR value toggle is enabled only while summaries are displayed at all.
			if (propertyname == "DisplayATRSummary")
				return DisplaySummary;
			
			return IsPropertyEnabled(propertyname);
		}
		
		public DataSeries DataSeries
		{
			get { return mData; }
		}
		
		private void DrawChartPlot(PaintArgs p)
		{
			if (p.IsBuffered)
				ClearHitCache();

			if (p.PlotRange.IsEmpty || mData == null || mData.Count == 0)
				return;
			
			// The graphics state is restored in the finally block, so settings changed during
			// drawing are undone even when rendering throws.
			GraphicsState	state = p.Graphics.Save();

			try	
			{
				// TR is drawn first, so the ATR line paints over it.
				if (mDisplayTrueRange && mPlotType == IndicatorPlotType.Line)
					this.DrawIndicatorPlot(IndicatorPlotType.Line, p, mData, DataDefinition["TR"], 0, mTRLineColor, mTRLineThickness);
					
				this.DrawIndicatorPlot(mPlotType, p, mData, DataDefinition.PrimaryField, 0, mLineColor, mLineThickness);
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("AverageTrueRangeStudy.DrawChartPlot(), Exception during rendering: {0}", e.ToString());
			}
			finally
			{
				p.Graphics.Restore(state);
			}
		}
		
		/// <summary>
		/// Fills mData from startpt onward. With a null startpt, or one that has no preceding
		/// point, it runs from bar 0 with prevatr 0; otherwise it resumes at startpt's bar index,
		/// carrying the preceding point's ATR. Bars before mPeriods - 1 get no value; that bar is
		/// seeded with a simple average, and later bars use Wilder smoothing.
		/// </summary>
		private void ComputeStudy(ATRValue startpt)
		{
			int	firstidx = 0;
			double	prevatr = 0;
			
			// Additions are bracketed by BeginUpdate and EndUpdate; the finally block makes
			// EndUpdate run even when the loop throws, and the error is logged rather than
			// propagated.
			mData.BeginUpdate();
			
			try
			{
				if (startpt != null)
				{
					ATRValue	pv = mData.GetPreceedingItem(startpt.Time) as ATRValue;
	
					if (pv != null)
					{
						firstidx = startpt.DataIndex;
						prevatr = pv.ATR;
					}						
				}
				
				for (int i = firstidx; i < BarData.Count; ++i)
				{
					// Seed: bar 0's high-low plus the true ranges of bars 1 to mPeriods - 1,
					// divided by mPeriods. For example, with 3 periods, 2 + 3 + 4 = 9 gives an ATR
					// of 3.
					if (i == mPeriods - 1)
					{
						// Compute the average true range for the first period.
						double sum = BarData[0].High - BarData[0].Low;
						
						for (int j = 1; j < mPeriods; ++j)
						{
							IBarDataPoint	cpt = BarData[j];
							IBarDataPoint 	ppt = BarData[j - 1];
							
							// Since we are within our periods the high, low and close values are
							// all valid.
							double a = cpt.High - cpt.Low;
							// True range is the largest of the bar's own range and the gaps from
							// the prior close to its high and low: H 105, L 101, prior close 98
							// gives a=4, b=7, c=3, so TR 7.
							double b = Math.Abs(cpt.High - ppt.Close);
							double c = Math.Abs(cpt.Low - ppt.Close);
							
							double t = Math.Max(a, b);
							t = Math.Max(t, c);
							
							sum += t;
						}
						
						// Get the base true range (used for display).
						double tr = BarData[0].High - BarData[0].Low;
						
						// Only when mPeriods is 1 is i zero; bar 0 then has no prior close, so its
						// TR stays high minus low.
						if (i > 0)
						{
							// Compute the true range for the first bar.
							IBarDataPoint	cpt = BarData[i];
							IBarDataPoint 	ppt = BarData[i - 1];
							
							double a = cpt.High - cpt.Low;
							double b = Math.Abs(cpt.High - ppt.Close);
							double c = Math.Abs(cpt.Low - ppt.Close);
							
							tr = Math.Max(a, b);
							tr = Math.Max(tr, c);
						}
						
						// Divide by total for the average true range.
						double atr = sum / mPeriods;
						
						// Add the first data point for ATR.
						mData.AddDataPoint(new ATRValue(BarData[i].Time, tr, atr, i));
						prevatr = atr;
					}
					else if (i >= mPeriods)
					{
						// After the first period we use the previous atr to compute the new value.
						IBarDataPoint	cpt = BarData[i];
						IBarDataPoint 	ppt = BarData[i - 1];
						
						double a = cpt.High - cpt.Low;
						double b = Math.Abs(cpt.High - ppt.Close);
						double c = Math.Abs(cpt.Low - ppt.Close);
						
						double tr = Math.Max(a, b);
						tr = Math.Max(tr, c);
						
						// Wilder smoothing: with 14 periods, a previous ATR of 2.0 and a TR of 3.4
						// gives (26 + 3.4) / 14 = 2.1.
						double	atr = (prevatr * (mPeriods - 1) + tr) / mPeriods;
						
						mData.AddDataPoint(new ATRValue(BarData[i].Time, tr, atr, i));
						prevatr = atr;
					}
				}
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("AverageTrueRangeStudy.ComputeStudy(), Computation failed. {0}", e);
			}
			finally
			{
				mData.EndUpdate();
			}
		}
		
		/// <summary>
		/// Both fields format with one decimal; only ATR passes true as the third argument.
		/// </summary>
		static AverageTrueRangeStudy()
		{
			DataDef = new DataDefinition("ATR", typeof(ATRValue));
			DataDef.AddDataField(new DataField<ATRValue, double>("TR", v => v.TR, false, "{0:N1}", false, true));
			DataDef.AddDataField(new DataField<ATRValue, double>("ATR", v => v.ATR, true, "{0:N1}", false, true));
		}
		
		public DataDefinition DataDefinition
		{
			get { return DataDef; }
		}
		
		public IDataSource Data
		{
			get { return mData; }
		}
		
		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
		
		/// <summary>
		/// One immutable result per bar. Value returns ATR for summaries, and DataIndex records the
		/// bar index that ComputeStudy resumes from. The explicit IDataSourceValue.Value returns
		/// the point itself, so the DataDef getters can read TR and ATR from it.
		/// </summary>
		public class ATRValue : IDataPointValue, IDataPoint, IDataSourceValue
		{
			public readonly double TR;
			public readonly double ATR;
			public readonly int DataIndex;
			private readonly DateTime mTime;
			
			public ATRValue(DateTime time, double tr, double atr, int idx)
			{
				mTime = time;
				TR = tr;
				ATR = atr;
				DataIndex = idx;
			}
			
			public double Value
			{
				get { return ATR; }
			}
			
			public DateTime Time
			{
				get { return mTime; }
			}
			
			object IDataSourceValue.Value
			{
				get { return this; }
			}
		}
	}
}
