/*
 * Scans adjacent bar pairs for one of six selectable reversal patterns and records each hit in
 * mData as a SignalValue. A down signal is placed at the bar's high and an up signal at its low.
 * OnUpdateStudy resumes the scan at the first bar not earlier than the last bar scanned, while
 * OnRecomputeStudy and any change of pattern clear the series and rescan from the second bar. A
 * buffered paint draws circles for every signal in the plot range before the last one, and an
 * unbuffered paint draws only the last signal. The markers overlay the price chart, so the value
 * and time ranges come from the bar data, and the series is also exposed as an IDataProvider
 * source.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.ComponentModel;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
	/// <summary>
	/// Draw markers where there are reversal bars.
	/// </summary>
	[Study(DefaultLabel, "Reversal Bar (REV)", StudyType.Overlay, StudyCategory.Overlay, Enabled=true,
		Description="Plot that highlights reversal bar signals.")]
	[Configurable("Reversal Bar", "Highlights reversal bar signals.", UserDefaults=true)]
	internal class ReversalSignalStudy : Study, IConfigurable2, IConfigurable, IDataProvider
	{
		#region    Fields

		private const string DefaultLabel = "REV";

		/// <summary>
		/// Built once in the static constructor and shared by all instances.
		/// </summary>
		private static readonly DataDefinition DataDef;

		private ReversalSignal mReversalSignal = ReversalSignal.KeyReversal;
		private Color mUpSignalColor = Color.Turquoise;
		private Color mDownSignalColor = Color.Firebrick;

		private bool mShowUpSignals = true;
		private bool mShowDownSignals = true;

		/// <summary>
		/// Time of the newest bar at the end of the last completed scan; DateTime.MinValue means
		/// the next scan starts at the beginning. It is not advanced when a scan throws.
		/// </summary>
		private DateTime mLastUpdateBarTime = DateTime.MinValue;

		/// <summary>
		/// Holds the SignalValue points in the order they are found, at most one per bar for every
		/// pattern, since each pair of tests excludes the other.
		/// </summary>
		private DataSeries mData = new DataSeries();

		#endregion // Fields


		#region    Creation and Destruction

		public ReversalSignalStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID) :
			base(chart, interval, market, restoreID, DefaultLabel)
		{
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

		/// <summary>
		/// Builds the study directly over a bar series; events are wired the same way as in the
		/// chart constructor.
		/// </summary>
		public ReversalSignalStudy(BarDataSeries series) : base(series)
		{
			mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
		}

		#endregion // Creation and Destruction


		#region    Event Methods

		/// <summary>
		/// Subscriber exceptions are traced and swallowed, so a failing handler cannot abort the
		/// series update that raised the event.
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
					Tracing.ErrorTrace("ReversalSignalStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
				}
			}
		}

		#endregion // Event Methods method


		#region    Configuration

		[PropertyConfig("Custom Label", "Custom label for this study.", 0)]
		[DefaultValue(DefaultLabel)]
		[DefaultOverridable(false)]
		public string Label
		{
			get { return CustomLabel; }
			set
			{
				// If nothing set, use default
				if (value == string.Empty)
					value = DefaultLabel;

				// Only an empty string is replaced by DefaultLabel; any other value is stored as
				// given.
				CustomLabel = value;
				OnConfigChanged();
			}
		}

		[PropertyConfig("Reversal Bar", "Type of reversal bar to display.", 0)]
		[DefaultValue(typeof(ReversalSignal), "KeyReversal")]
		public ReversalSignal ReversalSignalType
		{
			get { return mReversalSignal; }
			set
			{
				// Only a change of pattern clears and rescans the bars; setting the same value
				// does nothing.
				bool recompute = mReversalSignal != value;
				mReversalSignal = value;
				if (recompute)
					RecomputeStudy();
			}
		}

		[PropertyConfig("Up Signal Color", "The color to paint the up signals.", 4)]
		[DefaultValue(typeof(Color), "Turquoise")]
		public Color UpSignalColor
		{
			get { return mUpSignalColor; }
			// Colours and show flags are read only when painting, so changing them needs no
			// recompute.
			set { mUpSignalColor = value; }
		}

		[PropertyConfig("Down Signal Color", "The color to paint the down signals.", 4)]
		[DefaultValue(typeof(Color), "Firebrick")]
		public Color DownSignalColor
		{
			get { return mDownSignalColor; }
			set { mDownSignalColor = value; }
		}

		[PropertyConfig("Show Up Signals", "Whether to show the up signals or not.", 4)]
		[DefaultValue(true)]
		public bool ShowUpSignals
		{
			get { return mShowUpSignals; }
			set { mShowUpSignals = value; }
		}

		[PropertyConfig("Show Down Signals", "Whether to show the down signals or not.", 4)]
		[DefaultValue(true)]
		public bool ShowDownSignals
		{
			get { return mShowDownSignals; }
			set { mShowDownSignals = value; }
		}

		public override string Id { get { return UniqueId.ToString(); } }

		/// <summary>
		/// The study name is just the label; no parameters are appended.
		/// </summary>
		public override string StudyName { get { return string.Format("{0}", Label); } }

		#endregion // Configuration

		#region    Summary Info

		protected override Summary GetSummary(DateTime time)
		{
			// The summary carries only the name, because a signal series has no current value to
			// display.
			return new Summary(StudyName);
		}

		#endregion // Summary Info


		#region    Placement

		/// <summary>Study preferred position.</summary>
		public override StudyPosition DefaultPosition { get { return StudyPosition.Overlay; } }


		/// <summary>Create a value scale for this study.</summary>
		/// <returns>The new scale.</returns>
		public override IValueScale CreateValueScale()
		{
			// The markers are drawn on the price panel's own scale, so this study never owns a
			// value scale.
			throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
		}


		/// <summary>Get the vertical range of values for the given time range.</summary>
		/// <param name="range">The range of times to get data from.</param>
		/// <returns>The range of values found within the specified time range.</returns>
		public override Range<double> GetScaleValueRange(TimeRange range)
		{
			// Studies that put lines or anything where the study and chart values are the same should always override this,
			// and have it return the Chart's value range.
			return BarData.GetPriceRange(range);
		}


		public override TimeRange GetTimeRange()
		{
			// The time range follows the bars rather than the signals, because signals can be
			// sparse or absent.
			return BarData.SeriesTimeRange;
		}


		public override int PreceedingIntervals { get { return 0; } }

		#endregion // Placement


		#region   Computation

		protected override void OnUpdateStudy()
		{
			// With fewer than two signals the resume point is not used; the series is cleared and
			// every bar is rescanned from the start.
			if (mData.Count < 2)
			{
				mLastUpdateBarTime = DateTime.MinValue;
				mData.Clear();
				ComputeStudy(DateTime.MinValue);
			}
			else
			{
				ComputeStudy(mLastUpdateBarTime);
			}
		}


		protected override void OnRecomputeStudy()
		{
			// Resetting the resume time before clearing makes ComputeStudy start at the second
			// bar.
			mLastUpdateBarTime = DateTime.MinValue;
			mData.Clear();
			ComputeStudy(DateTime.MinValue);
		}

		#endregion // Computation


		#region    Paint

		public override void Paint(PaintArgs p)
		{
			DrawChartPlot(p);
		}

		protected override void OnResetStudy()
		{
			mData.Clear();
		}

		#endregion // Paint

		public string ObjectName { get { return StudyName; } }

		public string ObjectId { get { return Id; } }

		public string Category { get { return Panel.Category; } }

		public IConfigCategory ConfigCategory
		{
			// A new category keyed by this study's UniqueId is created on each call, so the study
			// has its own configuration group instead of sharing the panel's.
			get {return new SimpleConfigCategory(UniqueId, StudyName);}
		}

		public bool FilterProperty(string propertyname)
		{
			return IsPropertyFiltered(propertyname);
		}

		public bool IsEnabled(string propertyname)
		{
			return IsPropertyEnabled(propertyname);
		}

		#region    Draw Methods

		private void DrawChartPlot(PaintArgs p)
		{
			if (p.IsBuffered)
				ClearHitCache();		// If we are buffering, the time scale may have been recomputed, so we need to flush our library of point locations.

			// Returns before the last item is read below, so lastItem is not null when the series
			// is empty.
			if (p.PlotRange.IsEmpty || (mData.Count == 0))
				return;

			GraphicsState state = p.Graphics.Save();
			try
			{
				// Antialiasing smooths the small circular markers; the saved state restores these
				// settings in finally.
				p.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
				p.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality;

				using (DisposableCollection disposables = new DisposableCollection())
				{
					Pen upPen = new Pen(mUpSignalColor, 5);
					upPen.EndCap = LineCap.ArrowAnchor;
					disposables.Add(upPen);

					Pen downPen = new Pen(mDownSignalColor, 5);
					downPen.EndCap = LineCap.ArrowAnchor;
					disposables.Add(downPen);

					Brush upBrush = new SolidBrush(mUpSignalColor);
					disposables.Add(upBrush);

					Brush downBrush = new SolidBrush(mDownSignalColor);
					disposables.Add(downBrush);

					// Pixel offsets for the 8 by 8 markers. For a bar high at y=100 the down
					// circle spans 76 to 84, centred 20 px above. For a bar low at y=100 the up
					// circle spans 124 to 132, centred 28 px below, because its top is y+arrowW
					// rather than y-arrowW.
					int offset = 20;
					int arrowW = 4;

					// The newest signal divides the work: buffered paints draw the history and
					// leave out this point, which unbuffered paints draw on their own.
					SignalValue lastItem = mData.GetLastItem() as SignalValue;

					if (p.IsBuffered)
					{
						foreach (SignalValue val in mData.PointsBetween(p.PlotRange))
						{
							// Points come in time order, so reaching the newest signal ends the
							// history pass.
							if (val == lastItem)
								break;

							// Pixel positions are rounded to whole pixels; Value is the bar's high
							// for down signals and its low for up signals.
							int x = (int)System.Math.Round((double)p.TimeScale.GetTimePosition(val.Time), 0);
							int y = (int)System.Math.Round((double)p.ValueScale.ValuePosition(val.Value), 0);

							// The marker needs to be above or below the bar, so the y is adjusted
							if ((val.SignalDirection == ReversalDirection.Down) && mShowDownSignals)
							{
								y -= offset;
								p.Graphics.FillEllipse(downBrush, (x - arrowW), (y - arrowW), (2 * arrowW), (2 * arrowW));
							}
							else if ((val.SignalDirection == ReversalDirection.Up) && mShowUpSignals)
							{
								y += offset;
								p.Graphics.FillEllipse(upBrush, (x - arrowW), (y + arrowW), (2 * arrowW), (2 * arrowW));
							}
						}
					}
					else
					{
						// A zero-width range at the signal's time tests whether that single
						// instant lies inside the plot range.
						TimeRange testRange = new TimeRange(lastItem.Time, lastItem.Time);
						if (p.PlotRange.Intersects(testRange))
						{
							int x = (int)System.Math.Round((double)p.TimeScale.GetTimePosition(lastItem.Time), 0);
							int y = (int)System.Math.Round((double)p.ValueScale.ValuePosition(lastItem.Value), 0);

							// The marker needs to be above or below the bar, so the y is adjusted
							if ((lastItem.SignalDirection == ReversalDirection.Down) && mShowDownSignals)
							{
								y -= offset;
								p.Graphics.FillEllipse(downBrush, (x - arrowW), (y - arrowW), (2 * arrowW), (2 * arrowW));
							}
							else if ((lastItem.SignalDirection == ReversalDirection.Up) && mShowUpSignals)
							{
								y += offset;
								p.Graphics.FillEllipse(upBrush, (x - arrowW), (y + arrowW), (2 * arrowW), (2 * arrowW));
							}
						}
					}
				}
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("ReversalSignalStudy.DrawChartPlot(), Render error. {0}", e);
			}
			finally
			{
				p.Graphics.Restore(state);
			}
		}

		#endregion // Draw Methods


		#region    Data Access Members
		/// <summary>
		/// An immutable record of one signal: Value exposes Price for the value scale, and the
		/// untyped IDataSourceValue.Value returns the object itself, so the DataDef accessors can
		/// read its fields.
		/// </summary>
		public class SignalValue : IDataPointValue
		{
			private readonly DateTime mTime;

			public readonly double Price;
			public readonly int DataIndex;
			public readonly ReversalSignal SignalType;
			public readonly ReversalDirection SignalDirection;

			public SignalValue(DateTime time, double prc, int idx, ReversalSignal typ, ReversalDirection dir)
			{
				mTime = time;
				Price = prc;
				DataIndex = idx;
				SignalType = typ;
				SignalDirection = dir;
			}

			public double Value { get { return Price; } }
			public DateTime Time { get { return mTime; } }

			object IDataSourceValue.Value { get { return this; } }
		}

		/// <summary>Gets the study data.</summary>
		public DataSeries DataSeries { get { return mData; } }

		/// <summary>Recompute the different signals.</summary>
		private void ComputeStudy(DateTime startpt)
		{
			// Every pattern compares a bar with the one before it, so at least two bars are
			// required.
			if (BarData.Count < 2)
				return;

			// Initialize the data state to "updating"
			mData.BeginUpdate();

			try
			{
				// The scan starts at index 1 so that i-1 is always valid, then skips bars earlier
				// than startpt. With DateTime.MinValue the loop stops at once and every bar from
				// the second is scanned.
				int startidx = 1;
				while ((startidx < BarData.Count) && (BarData[startidx].Time < startpt))
					startidx++;

				// Update the data
				for (int i = startidx; i < BarData.Count; i++)
				{
					// Get the current and previous value
					IBarDataPoint curVal = BarData[i];
					IBarDataPoint prevVal = BarData[i - 1];

					// Compute the reversal bar according to whatever type of
					// reversal bar is selected.
					if (mReversalSignal == ReversalSignal.Reversal)
					{
						// Compute the reversal signal
						if ((curVal.High > prevVal.High) && (curVal.Close < curVal.Open) && (curVal.Close < prevVal.Close))
						{
							// Down reversal: a higher high than the previous bar, a close below
							// its own open, and a close below the previous close.
							mData.AddDataPoint(new SignalValue(curVal.Time, curVal.High, i, ReversalSignal.Reversal, ReversalDirection.Down));
						}
						if ((curVal.Low < prevVal.Low) && (curVal.Close > curVal.Open) && (curVal.Close > prevVal.Close))
						{
							// Up reversal mirrors the down case: a lower low, a close above its
							// own open, and a close above the previous close.
							mData.AddDataPoint(new SignalValue(curVal.Time, curVal.Low, i, ReversalSignal.Reversal, ReversalDirection.Up));
						}
					}
					else if (mReversalSignal == ReversalSignal.KeyReversal)
					{
						// Compute the reversal signal
						if ((curVal.High > prevVal.High) && (curVal.Close < prevVal.Close))
						{
							// Key reversal drops the open test: a higher high with a lower close
							// than the previous bar is enough.
							mData.AddDataPoint(new SignalValue(curVal.Time, curVal.High, i, ReversalSignal.KeyReversal, ReversalDirection.Down));
						}

						if ((curVal.Low < prevVal.Low) && (curVal.Close > prevVal.Close))
						{
							// Up key reversal: a lower low with a higher close than the previous
							// bar.
							mData.AddDataPoint(new SignalValue(curVal.Time, curVal.Low, i, ReversalSignal.KeyReversal, ReversalDirection.Up));
						}
					}
					else if (mReversalSignal == ReversalSignal.OutsideKey)
					{
						// Compute the reversal signal
						if ((curVal.High > prevVal.High) && (curVal.Low < prevVal.Low) &&
						    (curVal.Open < prevVal.Close) && (curVal.Close < curVal.Open) && (curVal.Close < prevVal.Close))
						{
							// Outside key down: the bar engulfs the previous range on both sides,
							// opens below the previous close, and closes below both its own open
							// and the previous close.
							mData.AddDataPoint(new SignalValue(curVal.Time, curVal.High, i, ReversalSignal.OutsideKey, ReversalDirection.Down));
						}

						if ((curVal.Low < prevVal.Low) && (curVal.High > prevVal.High) &&
						    (curVal.Open > prevVal.Close) && (curVal.Close > curVal.Open) && (curVal.Close > prevVal.Close))
						{
							// Outside key up: the bar engulfs the previous range, opens above the
							// previous close, and closes above both its own open and the previous
							// close.
							mData.AddDataPoint(new SignalValue(curVal.Time, curVal.Low, i, ReversalSignal.OutsideKey, ReversalDirection.Up));
						}
					}
					else if (mReversalSignal == ReversalSignal.Signal)
					{
						// Bars with no range are skipped, because the upper and lower thirds would
						// collapse to one price.
						if (curVal.High > curVal.Low)
						{
							// Splits the bar into thirds; for High 12 and Low 9, upping is 11 and
							// lower is 10. A down signal then needs a higher high than the
							// previous bar, an open at or above 11 and a close at or below 10.
							double upping = curVal.High - ((curVal.High - curVal.Low) / 3.0);
							double lower = curVal.Low + ((curVal.High - curVal.Low) / 3.0);

							// Compute the reversal signal
							if ((curVal.High > prevVal.High) && (curVal.Open >= upping) && (curVal.Close <= lower))
							{
								mData.AddDataPoint(new SignalValue(curVal.Time, curVal.High, i, ReversalSignal.Signal, ReversalDirection.Down));
							}

							if ((curVal.Low < prevVal.Low) && (curVal.Open <= lower) && (curVal.Close >= upping))
							{
								// Up signal bar: a lower low than the previous bar, an open in the
								// lower third and a close in the upper third.
								mData.AddDataPoint(new SignalValue(curVal.Time, curVal.Low, i, ReversalSignal.Signal, ReversalDirection.Up));
							}
						}
					}
					else if (mReversalSignal == ReversalSignal.GapSignal)
					{
						// Same thirds test as the signal bar, but the whole bar must also gap
						// clear of the previous bar's range.
						if (curVal.High > curVal.Low)
						{
							double upping = curVal.High - ((curVal.High - curVal.Low) / 3.0);
							double lower = curVal.Low + ((curVal.High - curVal.Low) / 3.0);

							// Compute the reversal signal
							if ((curVal.High > prevVal.High) && (curVal.Open >= upping) && (curVal.Close <= lower) && (curVal.Low > prevVal.High))
							{
								// The gap for a down signal requires the bar's low to be above the
								// previous high.
								mData.AddDataPoint(new SignalValue(curVal.Time, curVal.High, i, ReversalSignal.Signal, ReversalDirection.Down));
							}

							if ((curVal.Low < prevVal.Low) && (curVal.Open <= lower) && (curVal.Close >= upping) && (curVal.High < prevVal.Low))
							{
								// The gap for an up signal requires the bar's high to be below the
								// previous low.
								mData.AddDataPoint(new SignalValue(curVal.Time, curVal.Low, i, ReversalSignal.Signal, ReversalDirection.Up));
							}
						}
					}
					else if (mReversalSignal == ReversalSignal.InsideReversal)
					{
						// An inside bar lies within the high and low of the previous
						// bar; both these conditions would have to be met.
						if ((curVal.High < prevVal.High) && (curVal.Low > prevVal.Low))
						{
							// Every inside bar yields exactly one signal: down when it closes
							// below the previous close, otherwise up, equal closes included.
							if (curVal.Close < prevVal.Close)
							{
								// The signal is taken on a downside break out.
								mData.AddDataPoint(new SignalValue(curVal.Time, curVal.High, i, ReversalSignal.InsideReversal, ReversalDirection.Down));
							}
							else
							{
								// The signal is taken on an upside break out.
								mData.AddDataPoint(new SignalValue(curVal.Time, curVal.Low, i, ReversalSignal.InsideReversal, ReversalDirection.Up));
							}
						}
					}
				}

				// Reached only when the loop completes, so a failed scan leaves the previous
				// resume time in place.
				mLastUpdateBarTime = BarData[BarData.Count - 1].Time;
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("ReversalSignalStudy.ComputeStudy(), Computation failed. {0}", e);
			}
			finally
			{
				// EndUpdate is paired with BeginUpdate even when the scan throws.
				mData.EndUpdate();
			}
		}
		#endregion // Data Access Members


		#region    DataProvider Members

		static ReversalSignalStudy()
		{
			// The definition is named with the default label and reads SignalValue items; PRICE
			// maps Price, while SIGNALTYPE and SIGNALDIRECTION map the two enum fields.
			DataDef = new DataDefinition(DefaultLabel, typeof(SignalValue));
			DataDef.AddDataField(new DataField<SignalValue, double>("PRICE", v => v.Price, true, "", true, true));
			DataDef.AddDataField(new DataField<SignalValue, ReversalSignal>("SIGNALTYPE", v => v.SignalType, false, "", false, true));
			DataDef.AddDataField(new DataField<SignalValue, ReversalDirection>("SIGNALDIRECTION", v => v.SignalDirection, false, "", false, true));
		}

		/// <summary>Notifies others of a change in the data source.</summary>
		public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

		/// <summary>Gets the data definition that describes the data provided by this data provider.</summary>
		public DataDefinition DataDefinition { get { return DataDef; } }

		/// <summary>Gets the individual subscription data source object that will provide the data.</summary>
		public IDataSource Data { get { return mData; } }

		#endregion // DataProvider Members


		#region    Enumerations

		/// <summary>
		/// The Description attributes supply the display text for each pattern.
		/// </summary>
		public enum ReversalSignal
		{
			[Description("Reversal")]
			Reversal,
			[Description("Key Reversal")]
			KeyReversal,
			[Description("Outside Key Reversal")]
			OutsideKey,
			[Description("Signal Bar")]
			Signal,
			[Description("Gap Signal")]
			GapSignal,
			[Description("Inside Reversal")]
			InsideReversal
		}

		/// <summary>
		/// Down signals are drawn above the bar high and up signals below the bar low.
		/// </summary>
		public enum ReversalDirection
		{
			Up, Down
		}

		#endregion // Enumerations
	}
}
