/*
 * Computes and draws the Money Flow Index, a 0 to 100 oscillator shown in its own panel by
 * default. ComputeStudy walks the bars, keeping rolling sums of typical price times volume for
 * bars whose typical price rose or fell against the previous bar. The window spans Periods bars,
 * and one MFIValue is appended per bar once the window is full. Each stored value carries the
 * running sums and bar index needed to resume, so OnUpdateStudy continues from the last point,
 * while OnRecomputeStudy clears mData and starts over. Painting draws the series as a wave around
 * 50 with levels at 80 and 20. The IDataProvider members publish mData and forward its update
 * events.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Chart.Studies
{
	/// <summary>
	/// This draws the Money Flow Index (MFI), which is a volume-weighted version of RSI that 
	/// is a good measure of the strength of money flowing in and out of a market.
	/// </summary>
	[Study("MFI", "Money Flow Index (MFI)", StudyType.Indicator, StudyCategory.Oscillator, Description="Volume-weighted version of RSI that is a good measure of the strength of money flowing in and out of a market.", Enabled=true )]
	[Configurable("MFI", "Money Flow Index (MFI).", UserDefaults = true)]
	[SupportsPiggyback("PiggybackMA")]
	class MoneyFlowIndexStudy : Study, IConfigurable2, IConfigurable, IDataProvider
	{
		/// <summary>
		/// Single-field definition built in the static constructor and shared by all instances; it
		/// both describes the published mData and names the field painted.
		/// </summary>
		private static readonly DataDefinition DataDef;

		#region Internal class

		/// <summary>
		/// One computed point. PosACC and NegACC hold the rolling sums as they stood at the start
		/// of bar DataIndex, before that bar's flow was added, which is exactly the loop state
		/// ComputeStudy needs to redo that bar.
		/// </summary>
		private class MFIValue : IDataPointValue, IDataSourceValue
		{
			private readonly DateTime	mTime;

			public readonly double		MFI;
			public readonly double		PosACC;
			public readonly double		NegACC;
			public readonly int			DataIndex;

			public MFIValue(DateTime time, double mfi, double posacc, double negacc, int idx)
			{
				mTime		= time;
				MFI			= mfi;
				PosACC		= posacc;
				NegACC		= negacc;
				DataIndex	= idx;
			}

		#region IDataPointValue Members

			public double Value
			{
				get { return MFI; }
			}

			public DateTime Time
			{
				get { return mTime; }
			}

		#endregion

		#region IDataSourceValue Members

			object IDataSourceValue.Value
			{
				get { return this; }
			}

		#endregion
		}

		#endregion // Internal class

		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;


		[PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool DisplaySummary { get; set; } = true;

		[PropertyConfig("Display MFI Value", "Display the MFI value.", CustomGroup = "Summaries")]
		[DefaultValue(true)]
		public bool DisplayMFISummary { get; set; } = true;

		#region Member veriables

		/// <summary>
		/// Window length in bars, and also the bar index of the first computed point, since the
		/// loop starts at bar 1 and first stores a value when i equals mPeriods.
		/// </summary>
		private int mPeriods = 14;

		private Color mLineColor			= Color.DarkGoldenrod;
		private int mLineThickness = 1;
		private Color mFillColor			=  Color.BlanchedAlmond;
		private Color mScaleColor			= Color.Black;

		/// <summary>
		/// Computed MFIValue points in bar order, read by the summary, painting and the Data
		/// property.
		/// </summary>
		DataSeries mData = new DataSeries();

		#endregion
		 
		#region Construction

		public MoneyFlowIndexStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID )
			: base(chart, interval, market, restoreID, "MFI")
		{
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

		/// <summary>
		/// Forwards mData updates with the study as sender; subscriber exceptions are traced and
		/// swallowed so they do not escape the series update.
		/// </summary>
		void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
		{
			if (DataSourceUpdated != null)
			{
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("MoneyFlowIndexStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
			}
		}

		#endregion

		#region Configurable properties

		[RequiresRole(UserRole.Standard)]
		[PropertyConfig("Bar Interval", "Bar size for this study.", 0, Restorable = false)]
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

		[PropertyConfig("Custom Label", "Custom label for this study.", 0)]
		[DefaultValue("MFI")]
		[DefaultOverridable(false)]
		public string Label
		{
			get
			{
				return CustomLabel;
			}
			set
			{
				// Only the empty string is replaced by the default label; null passes through.
				if (value == string.Empty)
				{
					value = "MFI";
				}
				CustomLabel = value;
				OnConfigChanged();
			}
		}

		[PropertyConfig("Periods", "The number of periods to compute the money flow index over.", 0, MinValue = 1, MaxValue = 500)]
		[DefaultValue(14)]
		public int Periods
		{
			get
			{
				return mPeriods;
			}
			set
			{
				// Recomputes only on a real change, but always signals a config change because
				// StudyName embeds the period count.
				bool recompute = (mPeriods != value);
				mPeriods = value;
				if (recompute)
				{
					RecomputeStudy();
				}
				OnConfigChanged();
			}
		}

		[PropertyConfig("Line Color", "The color to draw the MFI line.", 0 )]
		[DefaultValue(typeof ( Color ), "DarkGoldenrod" )]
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

		[PropertyConfig("Line Thickness", "The thickness of the MFI line.", 0, MinValue = 0, MaxValue = 7)]
		[DefaultValue(1)]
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

		[PropertyConfig("Fill Color", "The color to fill overbought/oversold regions.", 0)]
		[DefaultValue(typeof(Color), "LightGreen")]
		public Color FillColor
		{
			get
			{
				return mFillColor;
			}
			set
			{
				mFillColor = value;
			}
		}

		[PropertyConfig("Scale Color", "The color to draw the overbought/oversold lines.", 0)]
		[DefaultValue(typeof(Color), "Black" )]
		public Color ScaleColor
		{
			get
			{
				return mScaleColor;
			}
			set
			{
				mScaleColor = value;
			}
		}

	#endregion

	#region IStudy members

			public override string Id
			{
				get { return UniqueId.ToString(); }
			}

			public override string StudyName
			{
				// With the default label and period this reads MFI(14).
				get { return string.Format("{0}({1})", Label, mPeriods); }
			}

			/// <summary>
			/// MaxValue selects the last point by index, otherwise the point nearest the time, and
			/// the MFI is shown to two decimals; with no points or the value option off, only the
			/// name is shown.
			/// </summary>
			protected override Summary GetSummary(DateTime time)
			{
				if (!DisplaySummary)
					return Summary.Empty;

				if (mData.Count == 0 || !DisplayMFISummary )
				{
					return new Summary(SummaryIcon.Area, StudyName, LineColor);
				}

				MFIValue val = null;
				if (time != DateTime.MaxValue)
				{
					val = mData.GetNearestItem(time) as MFIValue;
				}
				else
				{
					val = mData[mData.Count -1] as MFIValue;
				}
				return new Summary(
						SummaryIcon.Area,
						string.Format("{0} {1:N2}", StudyName, val.MFI ),
						LineColor);
			}

			public override StudyPosition DefaultPosition
			{
				get { return StudyPosition.Separate; }
			}

			public override IValueScale CreateValueScale()
			{
				ValueScaleOptions opts = new ValueScaleOptions();
				opts.BehaviorOptions |= ScaleBehavior.ScaleTight;

				ValueScale scale = new ValueScale(Panel, opts );
				return scale;
			}

			/// <summary>
			/// Fixed at 0 to 100 for any time range, the bounds the MFI formula gives for
			/// non-negative sums.
			/// </summary>
			public override T4Grid.Types.Range<double> GetScaleValueRange(TimeRange range)
			{
				return new T4Grid.Types.Range<double>( 0.0, 100.0 );
			}

			public override TimeRange GetTimeRange()
			{
				return mData.SeriesTimeRange;
			}

			/// <summary>
			/// Matches the computation's lead-in: the first value appears only after mPeriods
			/// earlier bars.
			/// </summary>
			public override int PreceedingIntervals
			{
				get { return mPeriods; }
			}

			/// <summary>
			/// Resumes at the last stored point's bar with its saved sums, so that bar is computed
			/// again from its current data; with no points yet it computes from the start.
			/// </summary>
			protected override void OnUpdateStudy()
			{
				if (mData.Count == 0 )
				{
					ComputeStudy(null);
				}
				else
				{
					MFIValue last = mData.GetLastItem() as MFIValue;
					ComputeStudy(last);
				}
			}

			/// <summary>
			/// Clears stored points first so the restart from bar 1 does not add to old ones.
			/// </summary>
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

       

    #region IDataProvider Members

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

		public IConfigCategory ConfigCategory => Panel.ConfigCategory;

        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }

        #endregion

        #region IConfigurable2 Members

        public bool IsEnabled(string propertyname)
        {
            if (propertyname == "DisplayMFISummary")
                return DisplaySummary;
       
            return IsPropertyEnabled(propertyname);
        }

        #endregion

		#region Private methods

		/// <summary>
		/// Clears the hit cache on buffered paints, and draws only with a non-empty plot range and
		/// at least two points. The graphics state is restored in finally, and painting errors are
		/// traced rather than rethrown.
		/// </summary>
		private void DrawChartPlot(PaintArgs p)
		{
			if (p.IsBuffered)
			{
				ClearHitCache();
			}

			if (p.PlotRange.IsEmpty )
				return;

			if ( mData.Count < 2 )
				return;

			GraphicsState state = p.Graphics.Save();
			try
			{
                // All three pens and the brush are disposed when the using block ends.
                using (DisposableCollection dispose = new DisposableCollection())
				{
					Pen linepen = new Pen(mLineColor, mLineThickness);
					linepen.EndCap = LineCap.Round;
                    dispose.Add(linepen);

					Pen scalepen = new Pen(mScaleColor);
					scalepen.DashStyle = DashStyle.Dash;
                    dispose.Add(scalepen);

					Pen scaleline = new Pen(mScaleColor);
                    dispose.Add(scaleline);

					Brush fillbrush = new SolidBrush(mFillColor);
                    dispose.Add(fillbrush);

					double top = 50.0;
					double overbought = 80.0;
					double oversold = 20.0;

					this.DrawWavePlot(p, linepen, scaleline, scalepen, fillbrush, mData, DataDefinition["MFI"],
						top,
						overbought,
						oversold
						);

				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("MoneyFlowIndexStudy.DrawChartPlot(), Painting error. {0}", ex.ToString());
			}
			finally
			{
				p.Graphics.Restore(state);
			}
		}

		/// <summary>
		/// Returns early with fewer than mPeriods bars, and the first point actually needs mPeriods
		/// + 1 bars, since bar 0 serves only as a previous bar. A null startpt starts at bar 1 with
		/// empty sums; otherwise the loop restarts at startpt's bar with its saved sums. Points are
		/// added between BeginUpdate and EndUpdate, and EndUpdate still runs after an error is
		/// traced.
		/// </summary>
		private void ComputeStudy(MFIValue startpt)
		{
			if ((BarData.Count == 0 ) || (BarData.Count < mPeriods))
			{
				// Nothing to do yet
				return;
			}

			int idx = 1; // Always start from the 2nd bar
			double posacc = 0.0;
			double negacc = 0.0;

			if (startpt != null)
			{
				idx = startpt.DataIndex;
				posacc += startpt.PosACC;
				negacc += startpt.NegACC;
			}

			mData.BeginUpdate();
			try
			{
				/*
				* get typical price (TP)
				* if TP > Yesterdays TP
				*	then posACC += TP * Volume
				* else if TP < Yesterdays TP 
				*	then negACC += TP * Volume
				*/
				for (int i = idx; i < BarData.Count; i++)
				{
					IBarDataPoint bar = BarData[i];
					IBarDataPoint prevbar = BarData[i - 1];

					double moneyflow = (bar.High + bar.Low + bar.Close) / 3.0;
					double prevflow = (prevbar.High + prevbar.Low + prevbar.Close)/3.0;		// prev bar
					double flow = moneyflow * bar.Volume;

					// These pre-bar sums are what gets stored, so a resume at this index repeats
					// this step exactly.
					double pospreacc = posacc;
					double negpreacc = negacc;

					// A typical price equal to the previous one adds to neither sum.
					posacc += (moneyflow > prevflow) ? (flow) : (0);
					negacc += (moneyflow < prevflow) ? (flow) : (0);

					// With mPeriods 3, the sums at i = 3 cover bars 1 to 3; bar 1 is removed after
					// storing, so at i = 4 they cover bars 2 to 4.
					if (i >= mPeriods)
					{
						double mfi;
						// With no negative flow, a window of only rising bars gives 100 and one
						// with no flow at all gives 50, avoiding a division by zero.
						if (negacc == 0.0)
						{
							mfi = posacc != 0.0 ? 100.0 : 50.0;
						}
						else
						{
							// For example, positive 300 and negative 100 give 100 - 100 / 4 = 75.
							mfi = 100.0 - 100.0 / (1.0 + (posacc / negacc));
						}
						mData.AddDataPoint(new MFIValue(bar.Time, mfi, pospreacc, negpreacc, i));

						/*
						* Pop off the oldest TP and amount of volume
						*/
						IBarDataPoint oldbar = BarData[i - mPeriods + 1];	// get day that is falling off
						IBarDataPoint prevoldbar = BarData[i - mPeriods];		// get day before that falling off

						// The leaving bar is tested against its own previous bar, the same test
						// used when it was added, so exactly the amount it contributed is removed.
						double oldmoneyflow = (oldbar.High + oldbar.Low + oldbar.Close) / 3.0;
						double prevmoneyflow = (prevoldbar.High + prevoldbar.Low + prevoldbar.Close) / 3.0; // prev bar
						double oldflow = oldmoneyflow * oldbar.Volume;

						posacc -= (oldmoneyflow > prevmoneyflow) ? (oldflow) : (0);
						negacc -= (oldmoneyflow < prevmoneyflow) ? (oldflow) : (0);
					}
				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("MoneyFlowIndexStudy.ComputeStudy(), Computation failed. {0}", ex.ToString());
			}
			finally
			{
				mData.EndUpdate();
			}
		}


		/// <summary>
		/// Typical price times volume, the same quantity the loop computes inline as flow.
		/// </summary>
		double GetMoneyFlow(IBarDataPoint bar)
		{
			double high = bar.High;
			double low = bar.Low;
			double close = bar.Close;
			double typical = (high + low + close) / 3.0;
			double money = typical * bar.Volume;
			return money;
		}
		#endregion

		#region IDataProvider Members

		/// <summary>
		/// Defines the single field named MFI, read from MFIValue.MFI and formatted to two
		/// decimals; DrawChartPlot looks it up by that name.
		/// </summary>
		static MoneyFlowIndexStudy()
		{
			DataDef = new DataDefinition("MFI", typeof(MFIValue));
			DataDef.AddDataField(new DataField<MFIValue, double>("MFI", v => v.MFI, true, "{0:N2}"));
		}

		public DataDefinition DataDefinition => DataDef;

		public IDataSource Data => mData;

		#endregion
	}
}
