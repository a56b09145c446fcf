/*
 * Overlays Parabolic SAR stop points, drawn as open squares, on the price chart. A ParabolicSAR
 * object is built from the bar data provider and the two acceleration factors, and it writes its
 * points into mData. The study either recomputes it in full or lets it update incrementally. A
 * change to either factor rebuilds the computation through RecomputeStudy. Series changes are
 * raised again as this study's DataSourceUpdated event. Label and both factors appear in
 * StudyName, which the summary and config category use.
 */
namespace DALLEDEX.T4Chart.Studies
{
    using System;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using System.ComponentModel;

    using DALLEDEX.T4Grid.Configuration;

    using DALLEDEX.T4Chart.ChartData;
    using DALLEDEX.T4Chart.DataProvider;
    using DALLEDEX.T4Chart.MarketData;
    using DALLEDEX.T4Chart.Scales;
    using DALLEDEX.T4Chart.Configuration;
    using DALLEDEX.T4Chart.Studies.Computations;

    using DALLEDEX.T4Grid.Types;


    [Study("SAR", "Parabolic SAR (SAR)", StudyType.Overlay, StudyCategory.Overlay, Description = "Plot that shows trailing stop points graphically.", Enabled = true)]
    [Configurable("Parabolic SAR", "Sets trailing price stops for long or short positions.", UserDefaults=true)]
    [ChartTypeSupported(ChartType.Renko)]
    [ChartTypeSupported(ChartType.PointAndFigure)]
    class ParabolicSARStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        /// <summary>
        /// The starting and maximum acceleration factors are passed to ParabolicSAR whenever it is
        /// created. Changing either one through its property triggers a full recompute.
        /// </summary>
        double mAcclFactor = 0.02;
        double mMaxAcclFactor = 0.2;

        Color mLineColor = Color.Blue;
        int mLineThickness = 1;

        /// <summary>
        /// Stays null until the first OnUpdateStudy or OnRecomputeStudy. DrawChartPlot draws
        /// nothing while it is null.
        /// </summary>
        ParabolicSAR mPSAR = null;
        DataSeries mData = new DataSeries();


        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary
        {
            get;
            set;
        } = true;

        [PropertyConfig("Display SAR Value", "Display the SAR value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySARSummary
        {
            get;
            set;
        } = true;


        /// <summary>
        /// Both constructors hook the same forwarding from mData to DataSourceUpdated; the second
        /// one starts from a BarDataSeries.
        /// </summary>
        public ParabolicSARStudy(ChartPanel chart, BarInterval interval, IMarket market, string restoreID)
            :
            base(chart, interval, market, restoreID, "SAR")
        {
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }


        public ParabolicSARStudy(BarDataSeries series)
            :
            base(series)
        {
            mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }


        /// <summary>
        /// Raises DataSourceUpdated for each change to mData, logging a subscriber's exception
        /// rather than letting it reach the series.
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
                    Tracing.ErrorTrace("ParabolicSARStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex);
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
        [DefaultValue("SAR")]
        public string Label
        {
            get
            {
                return CustomLabel;
            }

            set
            {
                // An empty label is replaced with "SAR", so the label is never empty.
                if (value == string.Empty)
                {
                    value = "SAR";
                }

                CustomLabel = value;
                OnConfigChanged();
            }
        }


        [PropertyConfig("Acceleration Factor", "The number of standard deviations to chart above and below the moving average.", 1, MinValue=0.0, MaxValue=1.0, ValueIncrement=0.001, DisplayDecimals=3)]
        [DefaultValue(0.02)]
        public double AccelerationFactor
        {
            get
            {
                return mAcclFactor;
            }

            set
            {
                bool recalc;

                // Recomputes only when the value actually changes, but still reports a
                // configuration change either way.
                recalc = (mAcclFactor != value);
                mAcclFactor = value;
                if (recalc)
                {
                    RecomputeStudy();
                }

                OnConfigChanged();
            }
        }


        [PropertyConfig("Max Acceleration Factor", "The number of standard deviations to chart above and below the moving average.", 1, MinValue=0.0, MaxValue=1.0, ValueIncrement=0.001, DisplayDecimals=3)]
        [DefaultValue(0.2)]
        public double MaxAccelerationFactor
        {
            get
            {
                return mMaxAcclFactor;
            }

            set
            {
                bool recalc;

                // Same rule as AccelerationFactor: rebuild only on a real change, and always
                // notify.
                recalc = (mMaxAcclFactor != value);
                mMaxAcclFactor = value;
                if (recalc)
                {
                    RecomputeStudy();
                }

                OnConfigChanged();
            }
        }


        [PropertyConfig("Line Color", "The color to the lines of this study.", 3)]
        [DefaultValue(typeof(Color), "Blue")]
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

        [PropertyConfig("Line Thickness", "The thickness of the line.", 3, MinValue = 1, MaxValue = 10)]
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
                // With the defaults this gives "SAR(0.020,0.200)", with the decimal separator
                // taken from the current culture.
                return string.Format("{0}({1:N3},{2:N3})", Label, mAcclFactor, mMaxAcclFactor);
            }
        }


        protected override Summary GetSummary(DateTime time)
        {
            if (DisplaySummary == false)
            {
                return Summary.Empty;
            }

            // Without data, or with the SAR value turned off, the summary shows only the name.
            if (mData.Count == 0 || DisplaySARSummary == false)
            {
                return new Summary(SummaryIcon.Line, StudyName, this.LineColor);
            }

            ParabolicSAR.SARValue psar = null;
            
            // DateTime.MaxValue selects the newest point; any other time selects the nearest
            // stored point.
            if (time != DateTime.MaxValue)
            {
                psar = mData.GetNearestItem(time) as ParabolicSAR.SARValue;
            }
            else
            {
                psar = mData[mData.Count - 1] as ParabolicSAR.SARValue;
            }

            string label_psar = GetFormattedPrice(psar.SAR);

            return new Summary(SummaryIcon.Line, string.Format("{0}  {1}", StudyName, label_psar), this.LineColor);
        }


        #region IStudy

        public override StudyPosition DefaultPosition
        {
            get
            {
                return StudyPosition.Overlay;
            }
        }


        public override IValueScale CreateValueScale()
        {
            // As an overlay the study draws on the host panel's scale, so asking it for a scale of
            // its own throws.
            throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
        }


        public override Range<double> GetScaleValueRange(TimeRange range)
        {
            // Unlike OBV, the range comes only from points inside the requested time range.
            return mData.GetValueRange(range);
        }


        public override TimeRange GetTimeRange()
        {
            // Reports the bar data's time range, not the range of the SAR series.
            return BarData.SeriesTimeRange;
        }


        public override int PreceedingIntervals
        {
            get
            {
                // Returns a fixed 20, where the OBV study returns 0.
                return 20;
            }
        }


        protected override void OnUpdateStudy()
        {
            // The first update builds the computation and runs a full pass. Later updates let the
            // existing object extend mData.
            if (mPSAR == null)
            {
                mPSAR = new ParabolicSAR(BarDataProvider, mAcclFactor, mMaxAcclFactor, mData);
                mPSAR.ReCompute();
            }
            else
            {
                mPSAR.Update();
            }
        }


        protected override void OnRecomputeStudy()
        {
            // Always replaces the computation so that the current factors are used.
            mPSAR = new ParabolicSAR(BarDataProvider, mAcclFactor, mMaxAcclFactor, mData);
            mPSAR.ReCompute();
        }


        public override void Paint(PaintArgs p)
        {
            DrawChartPlot(p);
        }


        protected override void OnResetStudy()
        {
            // mPSAR is reset but kept, so after a reset the next OnUpdateStudy calls Update, not
            // ReCompute.
            mData.Clear();
            if (mPSAR != null)
            {
                mPSAR.Reset();
            }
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
            get { return ParabolicSAR.DataDef; }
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
            get
            {
                // Unlike OBV, this builds its own category from UniqueId and the current StudyName
                // instead of using the panel's.
                return new SimpleConfigCategory(UniqueId, StudyName);
            }
        }


        public bool FilterProperty(string propertyname)
        {
            return IsPropertyFiltered(propertyname);
        }


        public bool IsEnabled(string propertyname)
        {
            // The SAR value option is enabled only while summaries are displayed at all.
            if (propertyname == "DisplaySARSummary")
            {
                return DisplaySummary;
            }

            return IsPropertyEnabled(propertyname);
        }


        private void DrawChartPlot(PaintArgs p)
        {
            if (p.IsBuffered)
            {
                // clear all user interace regions (hotspots / tooltips).
                ClearHitCache();
            }

            // Nothing is drawn until a computation exists and has produced points inside a
            // non-empty plot range.
            if (p.PlotRange.IsEmpty == true || mPSAR == null || mData.Count == 0)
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
                    dxset.Add(pine);

                    // Draws each SAR point as an unfilled open square of size 3, using the primary
                    // field of ParabolicSAR.DataDef. The pen is released when dxset is disposed.
                    this.DrawPointPlot(p, PointStyle.OpenSquare, 3, pine, Brushes.Transparent, Data, DataDefinition.PrimaryField);
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("ParabolicSARStudy.DrawChartPlot(), Render error. {0}", e);
            }
            finally
            {
                // The Graphics state saved before drawing is restored even if DrawPointPlot
                // throws.
                p.Graphics.Restore(prevstate);
            }
        }
    }
}
