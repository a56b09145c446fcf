/*
 * Computes and draws the Commodity Channel Index (CCI) as a separate chart panel, built on a
 * simple moving average of typical price (high + low + close) / 3. A study update either builds a
 * new BarMovingAverage and computes every value, or advances the existing average and extends the
 * series from its last stored value. Each CCI value is then appended to mData, whose update event
 * is forwarded to this object's own DataSourceUpdated subscribers. Painting draws the series as a
 * wave plot around a zero line, with reference lines at +100 and -100.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies.Computations;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
    [Study("CCI", "Commodity Channel Index (CCI)", StudyType.Indicator, StudyCategory.Oscillator,
        Description = "Identifies cyclical turns in commodities.", Enabled = true)]
    [Configurable("CCI", "Commodity Channel Index (CCI).", UserDefaults = true)]
    class CCIStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        #region CCIStudy ValueTypes

        /// <summary>
        /// One computed CCI point; it serves both as a chart data point and as a value in the
        /// published data source.
        /// </summary>
        private class CCIValue : IDataPointValue, IDataSourceValue
        {
            private readonly DateTime mTime;
            public readonly double CCI;
            /// <summary>
            /// Index into mSMA.Data, not into BarData; ComputeStudy uses it to know where to
            /// resume.
            /// </summary>
            public readonly int DataIndex;

            public CCIValue( DateTime time, double cci, int idx )
            {
                mTime = time;
                CCI = cci;
                DataIndex = idx;
            }

            public double Value
            {
                get { return CCI; }
            }

            public DateTime Time
            {
                get { return mTime; }
            }

            #region IDataSourceValue Members

            /// <summary>
            /// The data source gets the whole CCIValue object, while IDataPointValue.Value gives
            /// only the CCI number.
            /// </summary>
            object IDataSourceValue.Value
            {
                get { return this; }
            }

            #endregion
        }

        #endregion CCIStudy ValueTypes

        #region Public Static Read-Only Properties

        /// <summary>
        /// Built once in the static constructor and shared by every instance; DataDefinition
        /// returns it.
        /// </summary>
        public static readonly DataDefinition DataDef;

        #endregion Public Static Read-Only Properties

        #region Public Events

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        #endregion Public Events

        #region Public Properties

        public DataDefinition DataDefinition
        {
            get { return DataDef; }
        }

        public IDataSource Data
        {
            get { return mData; }
        }

        #region Appearance Variables

        Color mLineColor = Color.Green;
        int mLineThickness = 1;

        Color mFillColor = Color.LightGreen;
        Color mScaleColor = Color.Black;

        #endregion Appearance Variables

        #region Summary Variables

        [PropertyConfig("Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        [PropertyConfig("Display CCI Value", "Display the CCI value.", CustomGroup = "Summaries")]
        [DefaultValue(true)]
        public bool DisplayCCISummary { get; set; } = true;

        #endregion Summary Variables

        #region Study Variables

        // Population Variables
        int mPeriods = 20;

        #endregion Study Variables

        #endregion Public Properties

        #region Private Members

        // Supporting values
        private BarMovingAverage mSMA = null;

        // The CCI values
        DataSeries mData = new DataSeries();

        #endregion Private Members

        #region Constructors

        public CCIStudy( ChartPanel chart, BarInterval interval, IMarket market, string restoreID )
            : base( chart, interval, market, restoreID, "CCI" )
        {
            // Handlers attached to DataSourceUpdated hear of each change made to mData through
            // this forwarding.
            mData.DataSourceUpdated += ( sender, e ) => OnDataSourceUpdated( e );
        }

        private void OnDataSourceUpdated( DataSeriesUpdatedEventArgs e )
        {
            if ( DataSourceUpdated != null )
            {
                // An exception thrown by a subscriber is logged and swallowed, so it cannot escape
                // into the series update that raised the event.
                try
                {
                    DataSourceUpdated( this, e );
                }
                catch ( Exception ex )
                {
                    Tracing.ErrorTrace( "CCIStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex );
                }
            }
        }

        #endregion Constructors

        #region IConfigurable Properties

        [RequiresRole( UserRole.Standard )]
        [PropertyConfig( "Bar Interval", "Bar size for this study.", Restorable = false )]
        [DefaultOverridable( false )]
        public BarInterval BarSize
        {
            get { return BarInterval; }
            set { BarInterval = value; }
        }

        [PropertyConfig( "Custom Label", "Custom label for this study." )]
        [DefaultValue( "CCI" )]
        [DefaultOverridable( false )]
        public string Label
        {
            get { return CustomLabel; }
            set
            {
                // Only an empty string is replaced by the default label; a null value is stored as
                // given.
                if ( value == string.Empty )
                    value = "CCI";
                CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig( "Periods", "The number of periods to compute the CCI over.", MinValue = 3, MaxValue = 500 )]
        [DefaultValue( 20 )]
        public int Periods
        {
            get { return mPeriods; }
            set
            {
                // The change test runs before the assignment, because afterwards the values would
                // always be equal. Setting the same period count again skips the full recompute
                // but still raises OnConfigChanged.
                bool change = mPeriods != value;
                mPeriods = value;
                if ( change )
                    RecomputeStudy();
                OnConfigChanged();
            }
        }

        [PropertyConfig( "Line Color", "The color to draw the CCI line." )]
        [DefaultValue( typeof( Color ), "Green" )]
        public Color LineColor
        {
            get { return mLineColor; }
            set
            {
                mLineColor = value;
            }
        }

        [PropertyConfig( "Line Thickness", "The thickness of the CCI line.", MinValue = 0, MaxValue = 7 )]
        [DefaultValue( 1 )]
        public int LineThickness
        {
            get { return mLineThickness; }
            set
            {
                mLineThickness = value;
            }
        }

        [PropertyConfig( "Fill Color", "The color to fill overbought/oversold regions." )]
        [DefaultValue( typeof( Color ), "LightGreen" )]
        public Color FillColor
        {
            get { return mFillColor; }
            set
            {
                mFillColor = value;
            }
        }

        [PropertyConfig( "Scale Color", "The color to draw the overbought/oversold lines." )]
        [DefaultValue( typeof( Color ), "Black" )]
        public Color ScaleColor
        {
            get { return mScaleColor; }
            set
            {
                mScaleColor = value;
            }
        }

        #endregion IConfigurable Properties

        #region DataId Properties

        public override string Id
        {
            get { return UniqueId.ToString(); }
        }

        public override string StudyName
        {
            // For example, the default label and 20 periods give "CCI(20)".
            get { return string.Format( "{0}({1})", Label, mPeriods ); }
        }

        #endregion DataId Properties

        #region Public IStudy Methods

        /// <summary>
        /// A time of DateTime.MaxValue asks for the latest value; any other time takes the stored
        /// point nearest to it.
        /// </summary>
        protected override Summary GetSummary( DateTime time )
        {
            if ( !DisplaySummary )
                return Summary.Empty;

            // With no data, or with the CCI value turned off, the summary shows only the study
            // name.
            if ( mData.Count == 0 || !DisplayCCISummary )
                return new Summary( SummaryIcon.Area, StudyName, LineColor );

            CCIValue value = null;

            if ( time != DateTime.MaxValue )
            {
                // Get the value at the specified time
                value = mData.GetNearestItem( time ) as CCIValue;
            }
            else
            {
                // Get the last value in the range's data
                value = mData[ mData.Count - 1 ] as CCIValue;
            }

            // Formats the value with two decimals, so a CCI of 123.456 shows as "CCI(20)  123.46".
            return new Summary( SummaryIcon.Area, string.Format( "{0}  {1:N2}", StudyName, value.CCI ), LineColor );
        }

        public override StudyPosition DefaultPosition
        {
            get { return StudyPosition.Separate; }
        }

        public override IValueScale CreateValueScale()
        {
            var options = new ValueScaleOptions();
            var scale = new ValueScale( Panel, options );
            return scale;
        }

        /// <summary>
        /// The range argument is not used; the scale always spans the value range of the whole
        /// series.
        /// </summary>
        public override DALLEDEX.T4Grid.Types.Range< double > GetScaleValueRange( TimeRange range )
        {
            return mData.SeriesValueRange;
        }

        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        #endregion Public IStudy Methods

        #region Public Study Methods

        /// <summary>
        /// Asks for mPeriods bars of history before the visible range, since each CCI value reads
        /// that many bars.
        /// </summary>
        public override int PreceedingIntervals
        {
            get { return mPeriods; }
        }

        protected override void OnUpdateStudy()
        {
            // On the first update, or after OnResetStudy has cleared mSMA, the average is built
            // and fully computed. Later updates only advance it.
            if ( mSMA == null )
            {
                mData.Clear();
                var provider = BarDataProvider;
                mSMA = new BarMovingAverage( provider, MAType.SMA, MAPriceType.Typical, mPeriods );
                mSMA.ReCompute();
            }
            else
            {
                mSMA.Update();
            }
            // An empty series is computed from the start; otherwise computing resumes at the SMA
            // index held by the last stored value.
            if ( mData.Count == 0 )
                ComputeStudy( null );
            else
            {
                var startpt = mData.GetLastItem() as CCIValue;
                ComputeStudy( startpt );
            }
        }

        /// <summary>
        /// A full rebuild: the series is cleared and a new average is created, so a changed
        /// mPeriods takes effect in both the SMA and the deviation window.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            mData.Clear();

            var provider = BarDataProvider;
            mSMA = new BarMovingAverage( provider, MAType.SMA, MAPriceType.Typical, mPeriods );
            mSMA.ReCompute();

            ComputeStudy( null );
        }

        public override void Paint( PaintArgs p )
        {
            DrawChartPlot( p );
        }

        #endregion Public Study Methods

        #region Private Study Methods

        /// <summary>
        /// Setting mSMA to null makes the next OnUpdateStudy rebuild from scratch, not update
        /// incrementally.
        /// </summary>
        protected override void OnResetStudy()
        {
            mData.Clear();

            if ( mSMA != null )
            {
                mSMA.Reset();
                mSMA = null;
            }
        }

        #endregion Private Study Methods

        #region IConfigurable members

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
            get { return Panel.Category; } // Returns the category of the containing chart.
        }

        public IConfigCategory ConfigCategory
        {
            get { return Panel.ConfigCategory; } // Returns the category of the containing chart.
        }

        public bool FilterProperty( string propertyname )
        {
            return IsPropertyFiltered( propertyname );
        }

        public bool IsEnabled( string propertyname )
        {
            // The CCI value option can be edited only while the overall summary is turned on.
            if ( propertyname == "DisplayCCISummary" )
                return DisplaySummary;

            return IsPropertyEnabled( propertyname );
        }

        #endregion IConfigurable members

        #region Private data & functions

        private void DrawChartPlot( PaintArgs p )
        {
            // If we're painting this buffered then we have to clear out the hit cache
            if ( p.IsBuffered )
                ClearHitCache();

            // At least two points are needed to draw a line segment.
            if ( p.PlotRange.IsEmpty || mData.Count < 2 )
                return;

            // The graphics state is restored in the finally block, so settings changed while
            // drawing do not carry over to later painters, even if drawing throws.
            GraphicsState state = p.Graphics.Save();

            try
            {
                // Every pen and brush is added to the collection, so all are disposed when the
                // using block ends.
                using ( DisposableCollection disposeList = new DisposableCollection() )
                {
                    var linePen = new Pen( mLineColor, mLineThickness );
                    linePen.EndCap = LineCap.Round;
                    disposeList.Add( linePen );

                    var dashPen = new Pen( mScaleColor );
                    dashPen.DashStyle = DashStyle.Dash;
                    disposeList.Add( dashPen );

                    var scalePen = new Pen( mScaleColor );
                    disposeList.Add( scalePen );

                    var fillBrush = new SolidBrush( mFillColor );
                    disposeList.Add( fillBrush );

                    // The fixed CCI reference levels: the wave is drawn around 0, with scale lines
                    // at +100 and -100 and fill for the regions beyond them.
                    double mid = 0, upper = 100, lower = -100;
                    DataDefinition dataDef = DataDef;
                    this.DrawWavePlot( p, linePen, scalePen, dashPen, fillBrush, mData, dataDef["CCI"], mid, upper, lower );
                }
            }
            catch ( Exception ex )
            {
                Tracing.ErrorTrace( "CCIStudy.DrawChartPlot(), Painting error. {0}", ex.ToString() );
            }
            finally
            {
                p.Graphics.Restore( state );
            }
        }

        /// <summary>
        /// Appends CCI values for each SMA point from startpt onward. A null startpt means starting
        /// at SMA index 0.
        /// </summary>
        private void ComputeStudy( CCIValue startpt )
        {
            // Without a computed average there is nothing to read, so the series is left as it is.
            if ( mSMA == null || mSMA.Data.Count == 0 )
                return;

            int firstIntervalIdx = 0;

            // Resuming at the last stored value's own index means that value is computed again;
            // how AddDataPoint handles the repeated time is up to DataSeries.
            if ( startpt != null )
                firstIntervalIdx = startpt.DataIndex;

            // BeginUpdate and EndUpdate bracket the whole batch, and EndUpdate is in the finally
            // block, so the series leaves update mode even when the computation throws.
            mData.BeginUpdate();

            try
            {
                // Compute values from the interval up to the end
                for ( int recalcidx = firstIntervalIdx; recalcidx < mSMA.Data.Count; ++recalcidx )
                {
                    var maval = mSMA.Data[ recalcidx ] as BarMovingAverage.MAValue;

                    // maval.DataIndex is the bar index the average belongs to, which can differ
                    // from recalcidx.
                    var dataPoint = BarData[ maval.DataIndex ];

                    // Mean price
                    double tp = ( dataPoint.High + dataPoint.Low + dataPoint.Close ) / 3;

                    // MA, calculated by the mSMA MovingAverage
                    double ma = maval.MA;

                    // Deviation of the current bar; the loop below adds the preceding mPeriods - 1
                    // bars, giving mPeriods deviations in total.
                    double adiff = Math.Abs( ma - tp );

                    // Each deviation is measured against this bar's MA, not against each older
                    // bar's own average. Example with 3 periods and typical prices 10, 11, 12: ma
                    // = 11, tp = 12, and the deviations are 1 + 1 + 0 = 2.
                    for ( int i = maval.DataIndex - mPeriods + 1; i < maval.DataIndex; i++ )
                    {
                        var dpt = BarData[ i ];
                        double mp = ( dpt.High + dpt.Low + dpt.Close ) / 3;
                        adiff += Math.Abs( ma - mp );
                    }

                    // Mean Deviation
                    double md = ( adiff / mPeriods );

                    // CCI = (TP - MA) / (0.015 x Mean Deviation )
                    double cci = ( tp - ma ) / ( 0.015 * md );

                    // Add it
                    mData.AddDataPoint( new CCIValue( maval.Time, cci, recalcidx ) );
                }
            }
            catch ( Exception ex )
            {
                // A failure logs the error and keeps the values appended before it.
                Tracing.ErrorTrace( "CCIStudy.ComputeStudy(), Computation failed. {0}", ex );
            }
            finally
            {
                mData.EndUpdate();
            }
        }

        #endregion Private data & functions

        /// <summary>
        /// Registers a single field, "CCI", read from CCIValue.CCI and shown with two decimals; the
        /// chart plots this field and lets it set its own range.
        /// </summary>
        static CCIStudy()
        {
            DataDef = new DataDefinition( "CCI", typeof( CCIValue ) );

            DataDef.AddDataField( new DataField<CCIValue, double>( "CCI", ( CCIValue v ) => v.CCI, true, "{0:N2}", false, autoDetectRange: true ) );
        }
    }
}
