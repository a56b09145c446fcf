/*
 * Computes On Balance Volume from the study's bar data and draws it as a line in its own panel.
 * ComputeStudy walks the bars and keeps a running total: it adds a bar's volume when the close
 * rises and subtracts it when the close falls. It stores one OBVValue per bar in mData. Each point
 * also keeps the state from before its bar, so OnUpdateStudy can resume from the last point
 * instead of starting over. Changes to mData are raised again as this study's DataSourceUpdated
 * event, so other consumers can read the series through the IDataProvider members.
 */
namespace DALLEDEX.T4Chart.Studies
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Drawing2D;

    using DALLEDEX.T4Grid.Configuration;

    using DALLEDEX.T4Chart.DataProvider;
    using DALLEDEX.T4Chart.Scales;
    using DALLEDEX.T4Chart.ChartData;
    using DALLEDEX.T4Chart.MarketData;
    using DALLEDEX.T4Chart.Configuration;
    using DALLEDEX.T4Chart.Util;

    using DALLEDEX.T4Grid.Types;

    [Study("OBV", "On Balance Volume (OBV)", StudyType.Indicator, StudyCategory.MoneyFlow, Description = "Combines price and volume in a very simple way to show how money may be flowing into or out of a future.", Enabled = true)]
    [Configurable("OBV Study", "Displays on balance volume.", UserDefaults=true)]
    [SupportsPiggyback("PiggybackMA")]
    class OBVStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        /// <summary>
        /// Holds the computed OBV points in bar order. It is filled only by ComputeStudy, emptied
        /// by OnRecomputeStudy and OnResetStudy, and exposed to consumers through Data.
        /// </summary>
        DataSeries mData = new DataSeries();

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary
        {
            get;
            set;
        } = true;


        /// <summary>
        /// Turns off the chart's value scale when a chart is given, and forwards the series' update
        /// events to this study's subscribers.
        /// </summary>
        public OBVStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            : base(chart, interval, market, restoreID, string.Empty)
        {
            if (chart != null)
            {
                chart.DisplayValueScale = false;
            }

            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        /// <summary>
        /// Raises DataSourceUpdated for each change to mData. An exception thrown by a subscriber
        /// is logged and not passed back into the series update that raised it.
        /// </summary>
        private void OnDataSourceUpdated (DataSeriesUpdatedEventArgs e)
        {
            if (DataSourceUpdated != null)
            {
                try
                {
                    DataSourceUpdated(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("OBVStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
                }
            }
        }


        [RequiresRole(UserRole.Standard)]
        [PropertyConfig("Bar Interval", "Bar size for this study.", 0, Restorable = false)]
        [DefaultOverridable(false)]
        public BarInterval BarSize
        {
            get
            {
                return this.BarInterval;
            }
            set
            {
                this.BarInterval = value;
            }
        }


        [PropertyConfig("Custom Label", "Custom label for this study.", 0)]
        [DefaultOverridable(false)]
        [DefaultValue("")]
        public string Label
        {
            // Returns StudyName rather than CustomLabel, so with no custom label set the property
            // shows "OBV".
            get
            {
                return StudyName;
            }
            set
            {
                CustomLabel = value;
            }
        }

        private Color mLineColor = Color.DarkGoldenrod;
        [PropertyConfig("Line Color", "The color to draw the OBV line.", 1)]
        [DefaultValue(typeof(Color), "DarkGoldenrod")]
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

        private int mLineThickness = 1;
        /// <summary>
        /// The attribute allows 0 to 7, and the value is passed unchanged as the pen width in
        /// DrawChartPlot.
        /// </summary>
        [PropertyConfig("Line Thickness", "The thickness of the line.", 2, MinValue = 0, MaxValue = 7)]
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

        public override string Id
        {
            get
            {
                return this.UniqueId.ToString();
            }
        }


        public override string StudyName
        {
            get
            {
                // An empty custom label falls back to the fixed name "OBV".
                if (CustomLabel == string.Empty)
                {
                    return "OBV";
                }
                return CustomLabel;
            }
        }


        /// <summary>
        /// The summary always reads "OBV" in the line color; it never includes the current value.
        /// </summary>
        protected override Summary GetSummary(DateTime time)
        {
            if (DisplaySummary == false)
            {
                return Summary.Empty;
            }

            return new Summary(SummaryIcon.Line, "OBV", this.LineColor);
        }

        #region IStudy

        public override StudyPosition DefaultPosition
        {
            get
            {
                return StudyPosition.Separate;
            }
        }


        public override IValueScale CreateValueScale()
        {
            ValueScaleOptions scaleoptions = new ValueScaleOptions();
            ValueScale scale = new ValueScale(Panel, scaleoptions);
            return scale;
        }


        /// <summary>
        /// Returns the value range of the whole series, whatever time range is asked for, so the
        /// scale covers every computed point.
        /// </summary>
        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            return mData.SeriesValueRange;
        }


        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }


        public override int PreceedingIntervals
        {
            get
            {
                return 0;
            }
        }


        /// <summary>
        /// With no points yet, computes from the first bar. Otherwise it restarts at the last
        /// stored point's bar, using the close and running total saved from before that bar. The
        /// last bar is then computed again with its current close and volume.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            if (mData.Count == 0)
            {
                ComputeStudy(null);
            }
            else
            {
                OBVValue startpt = mData.GetLastItem() as OBVValue;
                ComputeStudy(startpt);
            }
        }


        protected override void OnRecomputeStudy()
        {
            // The series is cleared first so that the full pass does not add points after stale
            // ones.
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

        #endregion IStudy


        #region IDataProvider

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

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


        /// <summary>
        /// Provides the data definition for the data being provided.
        /// </summary>
        public DataDefinition DataDefinition
        {
            get { return DataDef; }
        }


        /// <summary>
        /// Provides the data for this study.
        /// </summary>
        public IDataSource Data
        {
            get { return mData; }
        }

        #endregion IDataProvider


        public string Category
        {
            get
            {
                return Panel.Category;
            }
        }


        public IConfigCategory ConfigCategory
        {
            // The category returned by ConfigCategory is the category for the PROPERTIES OF THE STUDY. Since
            // we are a secondary study we want the config category of the parent which will have the details
            // for this study.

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
            return IsPropertyEnabled(propertyname);
        }


        /// <summary>
        /// Plot the chart values
        /// </summary>
        private void DrawChartPlot(PaintArgs p)
        {
            // Hit regions are rebuilt only on the buffered pass, which draws the whole line. The
            // unbuffered pass adds regions for its last segment on top of them.
            if (p.IsBuffered)
            {
                // clear all user interace regions (hotspots / tooltips).
                ClearHitCache();
            }

            // Determine if we need to paint anything
            if (p.PlotRange.IsEmpty || mData.Count == 0)
            {
                return;
            }

            // Save the current state of the Graphics object that we will restore later.
            GraphicsState prevstate = p.Graphics.Save();

            try
            {
                // Create a disposable collecion so that we can group Disposables.
                using (DisposableCollection dxset = new DisposableCollection())
                {
                    // Create a pen for drawing our plot line.
                    Pen pine = new Pen(mLineColor, mLineThickness);
                    pine.EndCap = LineCap.Round;
                    dxset.Add(pine);

                    // prev trails pt by one point so each drawn segment joins two neighbouring
                    // points. last is held back from the buffered pass.
                    OBVValue prev = null;
                    OBVValue last = mData.GetLastItem() as OBVValue;

                    // The buffered pass draws every segment in the plot range up to, but not
                    // including, the one that ends at the last point. The unbuffered pass draws
                    // only that final segment, so the still-changing end of the line can be
                    // redrawn by itself.
                    if (p.IsBuffered)
                    {
                        foreach (OBVValue pt in mData.PointsBetween(p.PlotRange))
                        {
                            if (pt == last)
                            {
                                break;
                            }

                            if (prev == null)
                            {
                                prev = pt;
                            }
                            else
                            {
                                // Math.Round with zero digits rounds halves to the even neighbour:
                                // 12.5 gives 12 and 13.5 gives 14.
                                int x1 = (int)(Math.Round(p.TimeScale.GetTimePosition(prev.Time), 0));
                                int x2 = (int)(Math.Round(p.TimeScale.GetTimePosition(pt.Time), 0));
                                int y1 = (int)(Math.Round(p.ValueScale.ValuePosition(prev.Value), 0));
                                int y2 = (int)(Math.Round(p.ValueScale.ValuePosition(pt.Value), 0));
                                p.Graphics.DrawLine(pine, x1, y1, x2, y2);
                                RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));
                                prev = pt;
                            }
                        }
                    }
                    else
                    {
                        // The point just before the last one is the start of the final segment. If
                        // there is no such point, as with a single point, nothing is drawn.
                        prev = mData.GetPreceedingItem(last.Time) as OBVValue;

                        if (prev != null)
                        {
                            TimeRange range = new TimeRange(prev.Time, last.Time);
                            if (p.PlotRange.Intersects(range))
                            {
                                int x1 = (int)(Math.Round(p.TimeScale.GetTimePosition(prev.Time), 0));
                                int x2 = (int)(Math.Round(p.TimeScale.GetTimePosition(last.Time), 0));
                                int y1 = (int)(Math.Round(p.ValueScale.ValuePosition(prev.Value), 0));
                                int y2 = (int)(Math.Round(p.ValueScale.ValuePosition(last.Value), 0));
                                p.Graphics.DrawLine(pine, x1, y1, x2, y2);
                                RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));

                                // When the study's bar interval differs from the chart's interval
                                // and the chart has a bar after the last OBV point, a flat line
                                // holds the last value out to that bar's time.
                                if (BarInterval.Equals(p.ChartInterval) == false && p.LastBarTime > last.Time)
                                {
                                    x1 = (int)(Math.Round(p.TimeScale.GetTimePosition(last.Time), 0));
                                    x2 = (int)(Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0));
                                    y1 = (int)(Math.Round(p.ValueScale.ValuePosition(last.Value), 0));
                                    y2 = (int)(Math.Round(p.ValueScale.ValuePosition(last.Value), 0));
                                    p.Graphics.DrawLine(pine, x1, y1, x2, y2);
                                    RegisterObjectRegion(new LineRegion(x1, y1, x2, y2));
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception  ex)
            {
                Tracing.ErrorTrace("OBVStudy.DrawChartPlot(), Render failed. {0}", ex);
            }
            finally
            {
                // Restoring in finally puts the Graphics state back even when drawing throws.
                p.Graphics.Restore(prevstate);
            }
        }


        /// <summary>
        /// Builds OBV points from bar index i1 to the end of BarData. Example from scratch with
        /// closes 10, 11, 11, 9 and volumes 100, 200, 300, 400: the first bar is compared with its
        /// own close, so it stays 0. The next bars give 200, then 200 (an equal close leaves the
        /// total unchanged), then -200.
        /// </summary>
        private void ComputeStudy (OBVValue startpt)
        {
			int i1 = 0;
			double obvSum = 0;
			double prevclose = 0;

            // BeginUpdate and EndUpdate bracket the whole pass. The finally block makes sure
            // EndUpdate runs even if the loop throws.
            mData.BeginUpdate();
			try
			{
				if (startpt != null)
				{
					// Resuming takes the close and total from before the stored bar, so that bar
					// is computed again as if for the first time.
					i1 = startpt.DataIndex;
					prevclose = startpt.PrevClose;
					obvSum = startpt.PrevOBV;
				}
				else
				{
					if (BarData.Count > 0)
					{
						// Seeding with the first bar's own close makes the first comparison equal,
						// so the first point is always 0.
						prevclose = BarData[0].Close;
					}
				}
				
				for (int i = i1; i < BarData.Count; ++i)
				{
					double closeprice = BarData[i].Close;
					int volume = BarData[i].Volume;
					// The total before this bar is saved with the point, so a later update can
					// restart at this bar.
					double prevobv = obvSum;

					if (closeprice > prevclose)
					{
						obvSum += volume;
					}
					else if (closeprice < prevclose)
					{
						obvSum -= volume;
					}
					
					// Each point records its bar index, which OnUpdateStudy reads back as the
					// place to restart.
					mData.AddDataPoint(new OBVValue(BarData[i].Time, obvSum, prevobv, prevclose, i));
					prevclose = closeprice;
				}
			}
			catch (Exception e)
			{
				Tracing.ErrorTrace("OBVStudy.ComputeStudy(), Computation failed. {0}", e);
			}
			finally
			{
				mData.EndUpdate();
			}
		}


        /// <summary>
        /// A OBV data point.
        /// </summary>
        class OBVValue : IDataPointValue, IDataSourceValue
        {
            private readonly DateTime mTime;
            /// <summary>
            /// OBV is the running total after this bar. PrevOBV and PrevClose are the total and
            /// close from before it, and DataIndex is the bar's position in BarData.
            /// </summary>
            public readonly double OBV;

            public readonly double PrevOBV;
            public readonly double PrevClose;
            public readonly int DataIndex;


            public OBVValue (DateTime time, double obv, double prevobv, double prevclose, int idx)
            {
                mTime = time;
                OBV = obv;
                PrevOBV = prevobv;
                PrevClose = prevclose;
                DataIndex = idx;
            }


            public double Value
            {
                get
                {
                    return OBV;
                }
            }


            public DateTime Time
            {
                get { return mTime; }
            }


            /// <summary>
            /// The data-source view returns the point itself. Fields such as "OBV" are then read
            /// from it through the lambdas in DataDef.
            /// </summary>
            object IDataSourceValue.Value
            {
                get
                {
                    return this;
                }
            }
        }


        /// <summary>
        /// Static definition of our properties.
        /// </summary>
        static public readonly DataDefinition DataDef;
        /// <summary>
        /// Defines a single primary field, "OBV", which reads OBVValue.OBV. DrawingDefinition
        /// returns this shared definition for every instance.
        /// </summary>
        static OBVStudy()
        {
            DataDef = new DataDefinition("OBV", typeof(OBVValue));
            DataDef.AddDataField(new DataField<OBVValue, double>("OBV", (v) => v.OBV, isprimary:true, description:""));
        }
    }
}
