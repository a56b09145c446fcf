/*
 * Computes the Average Directional Index and its +DI and -DI lines from the study's bar data,
 * keeps one ADXValue per bar in a DataSeries, and serves that series to the chart, to summaries
 * and to data consumers. OnRecomputeStudy clears the series and calls ComputeStudy with no start
 * point, which rebuilds everything from the first bar. OnUpdateStudy instead resumes from the last
 * stored point, using the smoothed sums saved in the point before it. DrawChartPlot and
 * GetSummaries only read the series. Changing either period count triggers a full recompute,
 * because every stored sum depends on both counts.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Util;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
    [Study("ADX", "Average Directional Index", DALLEDEX.T4Chart.StudyType.Indicator, StudyCategory.Oscillator,
        Description = "Shows whether a market is trending or oscillating.", Enabled = true)]
    [Configurable("ADX", "Average Directional Index", UserDefaults = true)]
    [SupportsPiggyback("PiggybackMA")]
    class ADXStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        #region ADXValue Implementation

        /// <summary>
        /// One computed point per bar, immutable once built, so a stored point can safely seed a
        /// later incremental computation.
        /// </summary>
        public class ADXValue : IDataPointValue, IDataPoint, IDataSourceValue
        {
            readonly DateTime mTime;

            /// <summary>
            /// TR, PosDM and NegDM hold the Wilder-smoothed running sums at this bar, not the
            /// single-bar values; ComputeStudy reads them back from the point before the last one
            /// when it resumes.
            /// </summary>
            public readonly double TR;
            public readonly double PosDM;
            public readonly double NegDM;
            public readonly double PosDI;
            public readonly double NegDI;
            public readonly double ADX;
            /// <summary>
            /// Index into BarData of the bar that produced this point; an incremental update
            /// restarts its loop at this index.
            /// </summary>
            public readonly int DataIndex;

            public ADXValue( DateTime time, double tr, double posdm, double negdm, double posdi, double negdi, double adx, int idx )
            {
                mTime = time;
                TR = tr;
                PosDM = posdm;
                NegDM = negdm;
                PosDI = posdi;
                NegDI = negdi;
                ADX = adx;
                DataIndex = idx;
            }

            #region IDataPointValue Members

            /// <summary>
            /// The numeric value of the point is the ADX alone; the DI values are reached only
            /// through the fields or the data definition.
            /// </summary>
            public double Value
            {
                get
                {
                    return ADX;
                }
            }

            #endregion

            #region IDataPoint Members

            public DateTime Time
            {
                get
                {
                    return mTime;
                }
            }

            #endregion

            #region IDataSourceValue Members
            /// <summary>
            /// The data source sees the whole point, so the field accessors registered in the
            /// static constructor can pull ADX, +DI or -DI from it.
            /// </summary>
            object IDataSourceValue.Value
            {
                get
                {
                    return this;
                }
            }
            #endregion
        }

        #endregion

        #region DataProvider Support

        private static readonly DataDefinition DataDef;

        /// <summary>
        /// Builds the shared data definition once for all instances: three fields, each read
        /// straight from an ADXValue and formatted with two decimals.
        /// </summary>
        static ADXStudy()
        {
            DataDef = new DataDefinition( "ADX", typeof( ADXValue ) );
            DataDef.AddDataField( new DataField<ADXValue,double>( "ADX", v => v.ADX, true, "{0:N2}", false, true ) );
            DataDef.AddDataField( new DataField<ADXValue,double>( "+DI", v => v.PosDI, false, "{0:N2}", false, true ) );
            DataDef.AddDataField( new DataField<ADXValue,double>( "-DI", v => v.NegDI, false, "{0:N2}", false, true ) );
        }

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        public DataDefinition DataDefinition
        {
            get
            {
                return DataDef;
            }
        }

        public IDataSource Data
        {
            get
            {
                return mData;
            }
        }

        #endregion

        /// <summary>
        /// With mDIPeriods, this sets how many bars are needed before the first point exists: the
        /// first point sits at bar index mDIPeriods + mADXPeriods - 1.
        /// </summary>
        private int mADXPeriods = 14;
        private int mDIPeriods = 14;

        private Color mADXLineColor = Color.Black;
        private Color mPosDILineColor = Color.Green;
        private Color mNegDILineColor = Color.Red;

        private int mADXLineThickness = 2;
        private int mDILineThickness = 1;

        /// <summary>
        /// Holds the computed points, added in increasing bar order by ComputeStudy; emptied by
        /// reset, recompute and the short-series case of an update.
        /// </summary>
        private ChartData.DataSeries mData = new ChartData.DataSeries();

        [PropertyConfig( "Display Summary", "Whether to display the summary information for this study or not.", CustomGroup = "Summaries" )]
        [DefaultValue( true )]
        public bool DisplaySummary
        {
            get;
            set;
        } = true;

        [PropertyConfig( "Arrange Vertically", "Whether to display the summaries vertically or on a single line.", CustomGroup = "Summaries" )]
        [DefaultValue( true )]
        public bool ArrangeSummariesVertically
        {
            get;
            set;
        } = true;

        [PropertyConfig( "Display ADX Value", "Display the ADX value.", CustomGroup = "Summaries" )]
        [DefaultValue( true )]
        public bool DisplayADXSummary
        {
            get;
            set;
        } = true;

        [PropertyConfig( "Display +DI Value", "Display the +DI value.", CustomGroup = "Summaries" )]
        [DefaultValue( true )]
        public bool DisplayPosDISummary
        {
            get;
            set;
        } = true;

        [PropertyConfig( "Display -DI Value", "Display the -DI value.", CustomGroup = "Summaries" )]
        [DefaultValue( true )]
        public bool DisplayNegDISummary
        {
            get;
            set;
        } = true;

        public ADXStudy( ChartPanel chart, BarInterval interval, IMarket market, string restoreID )
            : base( chart, interval, market, restoreID, "ADX" )
        {
            // Re-raises the series' update events as this study's own DataSourceUpdated, with the
            // study as sender.
            mData.DataSourceUpdated += ( sender, e ) => OnDataSourceUpdated( e );
        }

        public ADXStudy( BarDataSeries series )
            : base( series )
        {
            mData.DataSourceUpdated += ( sender, e ) => OnDataSourceUpdated( e );
        }

        /// <summary>
        /// A handler's exception is logged and swallowed, so a failing subscriber cannot break the
        /// series update that raised the event.
        /// </summary>
        private void OnDataSourceUpdated( DataSeriesUpdatedEventArgs e )
        {
            if( DataSourceUpdated != null )
            {
                try
                {
                    DataSourceUpdated( this, e );
                }
                catch( Exception exc )
                {
                    Tracing.ErrorTrace( "ADXStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", exc );
                }
            }
        }

        [DALLEDEX.T4Chart.Configuration.RequiresRole( UserRole.Standard )]
        [PropertyConfig( "Bar Interval", "Bar size for this study.", Restorable = false )]
        [DefaultOverridable( false )]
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

        [PropertyConfig( "Custom Label", "Custom label for this study." )]
        [DefaultOverridable( false )]
        [DefaultValue( "ADX" )]
        public string Label
        {
            get
            {
                return CustomLabel;
            }

            set
            {
                // An empty label falls back to the default, so StudyName always has text before
                // the period counts.
                if( value == string.Empty )
                    value = "ADX";

                CustomLabel = value;
                OnConfigChanged();
            }
        }

        [PropertyConfig( "DI Periods", "The number of periods to use in computing the DMI.", MinValue = 2, MaxValue = 10000 )]
        [DefaultValue( 14 )]
        public int DIPeriods
        {
            get
            {
                return mDIPeriods;
            }
            set
            {
                // A full recompute runs only when the value really changes, because every stored
                // smoothed sum depends on the DI period count.
                bool recompute = ( mDIPeriods != value );
                mDIPeriods = value;
                if( recompute )
                    RecomputeStudy();
            }
        }

        [PropertyConfig( "ADX Periods", "The number of periods to use in computing the ADX.", MinValue = 2, MaxValue = 10000 )]
        [DefaultValue( 14 )]
        public int ADXPeriods
        {
            get
            {
                return mADXPeriods;
            }
            set
            {
                // Same rule as DIPeriods: the series is rebuilt only on a real change.
                bool recompute = ( mADXPeriods != value );
                mADXPeriods = value;
                if( recompute )
                    RecomputeStudy();
                // The config change is raised even when the value is unchanged.
                OnConfigChanged();
            }
        }

        [PropertyConfig( "ADX Line Color", "The color to draw the K line of this study." )]
        [DefaultValue( typeof( Color ), "Black" )]
        public Color ADXLineColor
        {
            get
            {
                return mADXLineColor;
            }
            set
            {
                mADXLineColor = value;
            }
        }

        [PropertyConfig( "+DI Line Color", "The color to draw the +DI line of this study." )]
        [DefaultValue( typeof( Color ), "Green" )]
        public Color PosDILineColor
        {
            get
            {
                return mPosDILineColor;
            }
            set
            {
                mPosDILineColor = value;
            }
        }

        [PropertyConfig( "-DI Line Color", "The color to draw the -DI line of this study." )]
        [DefaultValue( typeof( Color ), "Red" )]
        public Color NegDILineColor
        {
            get
            {
                return mNegDILineColor;
            }
            set
            {
                mNegDILineColor = value;
            }
        }

        [PropertyConfig( "ADX Line Thickness", "The thickness of the ADX line.", MinValue = 1, MaxValue = 10 )]
        [DefaultValue( 2 )]
        public int ADXLineThickness
        {
            get
            {
                return mADXLineThickness;
            }
            set
            {
                mADXLineThickness = value;
            }
        }

        [PropertyConfig( "DI Line Thickness", "The thickness of the directional index lines.", MinValue = 1, MaxValue = 10 )]
        [DefaultValue( 1 )]
        public int DILineThickness
        {
            get
            {
                return mDILineThickness;
            }
            set
            {
                mDILineThickness = value;
            }
        }

        public override string Id
        {
            get
            {
                return UniqueId.ToString();
            }
        }

        public override string StudyName
        {
            get
            {
                // Equal counts give one number, for example "ADX(14)"; otherwise the ADX count
                // comes first, so ADX 14 with DI 20 gives "ADX(14/20)".
                if( mDIPeriods == mADXPeriods )
                    return string.Format( "{0}({1})", Label, mADXPeriods );
                else
                    return string.Format( "{0}({1}/{2})", Label, mADXPeriods, mDIPeriods );
            }
        }

        /// <summary>
        /// Returns the legend lines for the point at the given time, or for the latest point when
        /// time is DateTime.MaxValue.
        /// </summary>
        public override List<Summary> GetSummaries( DateTime time, double? value, bool forceNoVertical )
        {
            List<Summary> summaries = new List<Summary>();

            if( !DisplaySummary )
                return summaries;

            // With nothing computed yet there are no values to show, so only the name is returned
            // in the ADX color.
            if( mData.Count == 0 )
            {
                summaries.Add( new Summary( SummaryIcon.Line, StudyName, ADXLineColor ) );
                return summaries;
            }

            ADXValue val = null;
            // DateTime.MaxValue stands for "latest", for example when no cursor time is given; any
            // other time picks the nearest stored point.
            if( time != DateTime.MaxValue )
                val = mData.GetNearestItem( time ) as ADXValue;
            else
                val = mData.GetLastItem() as ADXValue;

            // Vertical layout gives one summary per value, each in its own line color; the ADX
            // line always appears and carries the name even when its value is hidden.
            if( ArrangeSummariesVertically && !forceNoVertical )
            {
                if( DisplayADXSummary )
                    summaries.Add( new Summary( SummaryIcon.Line, string.Format( "{0} {1:N2}", StudyName, val.ADX ), mADXLineColor ) );
                else
                    summaries.Add( new Summary( SummaryIcon.Line, StudyName, mADXLineColor ) );

                if( DisplayPosDISummary )
                    summaries.Add( new Summary( SummaryIcon.Line, string.Format( "+DI: {0:N2}", val.PosDI ), mPosDILineColor ) );

                if( DisplayNegDISummary )
                    summaries.Add( new Summary( SummaryIcon.Line, string.Format( "-DI: {0:N2}", val.NegDI ), mNegDILineColor ) );
            }
            else
            {
                // Single-line layout joins the chosen values after the name, for example "ADX(14)
                // 25.30 +DI: 20.00 -DI: 12.00", all in the ADX color.
                List<string> parts = new List<string>();

                if( DisplayADXSummary )
                    parts.Add( string.Format( "{0:N2}", val.ADX ) );

                if( DisplayPosDISummary )
                    parts.Add( string.Format( "+DI: {0:N2}", val.PosDI ) );

                if( DisplayNegDISummary )
                    parts.Add( string.Format( "-DI: {0:N2}", val.NegDI ) );

                if( parts.Count > 0 )
                    summaries.Add( new Summary( SummaryIcon.Line, StudyName + " " + string.Join( " ", parts ), mADXLineColor ) );
                else
                    summaries.Add( new Summary( SummaryIcon.Line, StudyName, mADXLineColor ) );
            }

            return summaries;
        }

        public override StudyPosition DefaultPosition
        {
            get
            {
                return StudyPosition.Separate;
            }
        }

        public override IValueScale CreateValueScale()
        {
            ValueScaleOptions options = new ValueScaleOptions();
            options.BehaviorOptions |= ScaleBehavior.ScaleTight;
            ValueScale scale = new ValueScale( Panel, options );

            return scale;
        }

        /// <summary>
        /// The value range of the whole series is used, regardless of the requested time range.
        /// </summary>
        public override Range<double> GetScaleValueRange( TimeRange range )
        {
            Range<double> bounds = mData.SeriesValueRange;            

            // The range is widened with the fixed band 0 to 70, which covers the 20 and 40 guide
            // lines drawn by DrawChartPlot even when the data stays narrow.
            bounds = bounds.Expanded( new Range<double>( 0.0, 70.0 ) );

            return bounds;
        }

        public override TimeRange GetTimeRange()
        {
            return mData.SeriesTimeRange;
        }

        public override int PreceedingIntervals
        {
            get
            {
                // Matches the bar count ComputeStudy needs before it adds the first point: 14 + 14
                // = 28 bars with the default periods.
                return mDIPeriods + mADXPeriods;
            }
        }

        /// <summary>
        /// Incremental update: recomputes from the last stored point to the end of the bar data
        /// instead of rebuilding the series.
        /// </summary>
        protected override void OnUpdateStudy()
        {            
            // Resuming needs the point before the last one to restore the smoothed sums, so with
            // fewer than two points the series is rebuilt from scratch.
            if( mData.Count < 2 )
            {
                mData.Clear();
                ComputeStudy( null );
            }
            else
            {
                // The last point's bar is computed again, so a bar that changed since the last
                // pass gets fresh values.
                ADXValue startpt = mData.GetLastItem() as ADXValue;
                ComputeStudy( startpt );
            }  
        }

        /// <summary>
        /// Full rebuild, used after a period change; the old points were computed with other
        /// periods and cannot seed the new ones.
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            mData.Clear();
            ComputeStudy( null );
        }

        public override void Paint( PaintArgs p )
        {
            DrawChartPlot( p );
        }

        /// <summary>
        /// Reset only empties the series; points come back at the next update or recompute.
        /// </summary>
        protected override void OnResetStudy()
        {
            mData.Clear();
        }

        #region IConfigurable Members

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
            get { return this.Panel.Category; }
        }

        public DALLEDEX.T4Grid.Configuration.IConfigCategory ConfigCategory
        {
            get { return Panel.ConfigCategory; }
        }

        public bool FilterProperty( string propertyname )
        {
            return IsPropertyFiltered( propertyname );
        }

        public bool IsEnabled( string propertyname )
        {
            // The four summary sub-options are enabled only while DisplaySummary is on; every
            // other property defers to the base rules.
            if(( propertyname == nameof( ArrangeSummariesVertically ) ) ||
                    ( propertyname == nameof( DisplayADXSummary ) ) ||
                    ( propertyname == nameof( DisplayPosDISummary ) ) ||
                    ( propertyname == nameof( DisplayNegDISummary ) ) )
                return DisplaySummary;

            return IsPropertyEnabled( propertyname );
        }

        #endregion

        public DataSeries DataSeries
        {
            get
            {
                return mData;
            }
        }

        /// <summary>
        /// Painting runs in two passes: the buffered pass draws the guide lines and every segment
        /// inside the plot range except the one ending at the last point, and the unbuffered pass
        /// draws only that last segment, so a changing last bar can be redrawn without rebuilding
        /// the buffered image.
        /// </summary>
        private void DrawChartPlot( PaintArgs p )
        {
            // The hit regions are rebuilt from scratch on each buffered pass, because every
            // segment is registered again below.
            if( p.IsBuffered )
                ClearHitCache();

            if( p.PlotRange.IsEmpty || mData.Count == 0 )
                return;

            // Graphics state is saved here and restored in finally, so nothing this method changes
            // on the Graphics leaks to other painters, even if drawing throws.
            GraphicsState state = p.Graphics.Save();

            try
            {
                // The pens are added to the collection and disposed together when the using block
                // ends.
                using( DisposableCollection disposables = new DisposableCollection() )
                {
                    Pen adxPencil = new Pen( mADXLineColor, mADXLineThickness );
                    adxPencil.EndCap = LineCap.Round;
                    disposables.Add( adxPencil );

                    Pen dipPencil = new Pen( mPosDILineColor, mDILineThickness );
                    dipPencil.EndCap = LineCap.Round;
                    disposables.Add( dipPencil );

                    Pen dimPencil = new Pen( mNegDILineColor, mDILineThickness );
                    dimPencil.EndCap = LineCap.Round;
                    disposables.Add( dimPencil );

                    Pen guidePencil = new Pen( Color.DarkGray );
                    disposables.Add( guidePencil );


                    ADXValue prevVal = null;
                    // Never null here, because an empty series returned above.
                    ADXValue lastVal = mData.GetLastItem() as ADXValue;

                    if( p.IsBuffered )
                    {
                        // Horizontal guide lines at the values 20 and 40, across the full plot
                        // width.
                        int y1 = ( int ) Math.Round( p.ValueScale.ValuePosition( 20 ), 0 );
                        int y2 = ( int ) Math.Round( p.ValueScale.ValuePosition( 40 ), 0 );
                        p.Graphics.DrawLine( guidePencil, p.PlotRect.Left, y1, p.PlotRect.Right, y1 );
                        p.Graphics.DrawLine( guidePencil, p.PlotRect.Left, y2, p.PlotRect.Right, y2 );

                        foreach( ADXValue val in mData.PointsBetween( p.PlotRange ) )
                        {
                            // The segment ending at the last point is left to the unbuffered pass,
                            // so the loop stops as soon as it reaches that point.
                            if( val == lastVal )
                                break;

                            // The first point in range only becomes the start of the next segment;
                            // each later point closes a segment from the previous one.
                            if( prevVal == null )
                            {
                                prevVal = val;
                            }
                            else
                            {
                                int x1, x2;
                                x1 = ( int ) Math.Round( p.TimeScale.GetTimePosition( prevVal.Time ), 0 );
                                x2 = ( int ) Math.Round( p.TimeScale.GetTimePosition( val.Time ), 0 );

                                y1 = ( int ) Math.Round( p.ValueScale.ValuePosition( prevVal.NegDI ), 0 );
                                y2 = ( int ) Math.Round( p.ValueScale.ValuePosition( val.NegDI ), 0 );

                                // Within each segment the lines are drawn -DI, then +DI, then ADX,
                                // so the ADX line lies on top; each one is also registered as a
                                // hit region.
                                p.Graphics.DrawLine( dimPencil, x1, y1, x2, y2 );
                                RegisterObjectRegion( new LineRegion( x1, y1, x2, y2 ) );

                                y1 = ( int ) Math.Round( p.ValueScale.ValuePosition( prevVal.PosDI ), 0 );
                                y2 = ( int ) Math.Round( p.ValueScale.ValuePosition( val.PosDI ), 0 );
                                p.Graphics.DrawLine( dipPencil, x1, y1, x2, y2 );
                                RegisterObjectRegion( new LineRegion( x1, y1, x2, y2 ) );

                                y1 = ( int ) Math.Round( p.ValueScale.ValuePosition( prevVal.ADX ), 0 );
                                y2 = ( int ) Math.Round( p.ValueScale.ValuePosition( val.ADX ), 0 );
                                p.Graphics.DrawLine( adxPencil, x1, y1, x2, y2 );
                                RegisterObjectRegion( new LineRegion( x1, y1, x2, y2 ) );

                                prevVal = val;
                            }
                        }                    
                    }
                    else
                    {
                        // Only the segment from the point before the last one to the last point is
                        // drawn here; with a single stored point nothing is drawn.
                        prevVal = mData.GetPreceedingItem( lastVal.Time ) as ADXValue;

                        if( prevVal != null )
                        {
                            TimeRange range = new TimeRange( prevVal.Time, lastVal.Time );

                            // The segment is skipped when its time span lies entirely outside the
                            // visible plot range.
                            if( p.PlotRange.Intersects( range ) )
                            {
                                int x1, x2;
                                x1 = ( int ) Math.Round( p.TimeScale.GetTimePosition( prevVal.Time ), 0 );
                                x2 = ( int ) Math.Round( p.TimeScale.GetTimePosition( lastVal.Time ), 0 );

                                int y1 = ( int ) Math.Round( p.ValueScale.ValuePosition( prevVal.NegDI ), 0 );
                                int y2 = ( int ) Math.Round( p.ValueScale.ValuePosition( lastVal.NegDI ), 0 );

                                p.Graphics.DrawLine( dimPencil, x1, y1, x2, y2 );
                                RegisterObjectRegion( new LineRegion( x1, y1, x2, y2 ) );

                                y1 = ( int ) Math.Round( p.ValueScale.ValuePosition( prevVal.PosDI ), 0 );
                                y2 = ( int ) Math.Round( p.ValueScale.ValuePosition( lastVal.PosDI ), 0 );
                                p.Graphics.DrawLine( dipPencil, x1, y1, x2, y2 );
                                RegisterObjectRegion( new LineRegion( x1, y1, x2, y2 ) );

                                y1 = ( int ) Math.Round( p.ValueScale.ValuePosition( prevVal.ADX ), 0 );
                                y2 = ( int ) Math.Round( p.ValueScale.ValuePosition( lastVal.ADX ), 0 );
                                p.Graphics.DrawLine( adxPencil, x1, y1, x2, y2 );
                                RegisterObjectRegion( new LineRegion( x1, y1, x2, y2 ) );

                                // When the study interval differs from the chart's and chart bars
                                // extend past the last point, flat lines are drawn at the last
                                // values. The x positions run from the last point to the last chart bar.
                                if( !BarInterval.Equals( p.ChartInterval ) && ( p.LastBarTime > lastVal.Time ) )
                                {
                                    x1 = x2;
                                    x2 = ( int ) Math.Round( p.TimeScale.GetTimePosition( p.LastBarTime ), 0 );
                                    y1 = ( int ) Math.Round( p.ValueScale.ValuePosition( lastVal.NegDI ), 0 );
                                    y2 = ( int ) Math.Round( p.ValueScale.ValuePosition( lastVal.NegDI ), 0 );
                                    p.Graphics.DrawLine( dimPencil, x1, y1, x2, y2 );
                                    RegisterObjectRegion( new LineRegion( x1, y1, x2, y2 ) );

                                    y1 = ( int ) Math.Round( p.ValueScale.ValuePosition( lastVal.PosDI ), 0 );
                                    y2 = ( int ) Math.Round( p.ValueScale.ValuePosition( lastVal.PosDI ), 0 );
                                    p.Graphics.DrawLine( dipPencil, x1, y1, x2, y2 );
                                    RegisterObjectRegion( new LineRegion( x1, y1, x2, y2 ) );

                                    y1 = ( int ) Math.Round( p.ValueScale.ValuePosition( lastVal.ADX ), 0 );
                                    y2 = ( int ) Math.Round( p.ValueScale.ValuePosition( lastVal.ADX ), 0 );
                                    p.Graphics.DrawLine( adxPencil, x1, y1, x2, y2 );
                                    RegisterObjectRegion( new LineRegion( x1, y1, x2, y2 ) );
                                }
                            }
                        }
                    }                                      
                }
            }
            catch( Exception e )
            {
                // Painting errors are logged rather than thrown, and the finally block still
                // restores the graphics state.
                Tracing.ErrorTrace( "ADXStudy.DrawChartPlot(), Error while painting: {0}", e.ToString() );
            }
            finally
            {
                p.Graphics.Restore( state );
            }
        }

        /// <summary>
        /// Wilder-style directional movement: per-bar true range and +DM/-DM are smoothed over
        /// mDIPeriods, turned into +DI, -DI and DX, and DX is smoothed over mADXPeriods. With
        /// startpt null it computes from bar 0; otherwise it resumes at startpt's bar.
        /// </summary>
        private void ComputeStudy( ADXValue startpt )
        {
            int startIndex = mDIPeriods + mADXPeriods;
            // Too few bars for even one point leaves the series as it is, which after a clear
            // means empty.
            if( BarData.Count < startIndex )
                return;

            // From-scratch default: the seed loop below sums bars 1 to mDIPeriods - 1, and the
            // main loop starts at bar mDIPeriods.
            int curidx = mDIPeriods;
            double smADX = 0.0;
            double smTR = 0.0, smPosDM = 0.0, smNegDM = 0.0;

            IBarDataPoint lpt = null;

            // BeginUpdate is paired with EndUpdate in finally, so the series is always closed even
            // when the computation throws.
            mData.BeginUpdate();

            try
            {
                if( startpt != null )
                {
                    // Restores the running sums as they stood before startpt's bar, because that
                    // bar is about to be computed again.
                    curidx = startpt.DataIndex;
                    ADXValue prev = mData.GetPreceedingItem( startpt.Time ) as ADXValue;
                    smTR = prev.TR;
                    smPosDM = prev.PosDM;
                    smNegDM = prev.NegDM;
                    // The previous bar is needed for true range and directional movement; curidx
                    // is at least mDIPeriods + mADXPeriods here, so curidx - 1 is a valid index.
                    lpt = BarData[ curidx - 1 ];

                    // ADX smoothing resumes from the previous point's ADX; the check keeps smADX
                    // at zero when the resume bar comes before the full-smoothing bars.
                    if( curidx >= startIndex )
                        smADX = prev.ADX;
                }
                else
                {
                    lpt = BarData[ 0 ];

                    // Seed sums over mDIPeriods - 1 bars; the first pass of the main loop then
                    // applies the smoothing step and adds bar mDIPeriods on top of them.
                    for( int i = 1; i < mDIPeriods; i++ )
                    {
                        IBarDataPoint cpt = BarData[ i ];

                        // True range is the largest of high minus low and the gaps from the
                        // previous close to the current high and low; for a previous H=10 L=8 C=9
                        // and a current H=11 L=8.5, TR = max(2.5, 2, 0.5) = 2.5.
                        smTR += Math.Max( Math.Max( Math.Abs( cpt.High - cpt.Low ), Math.Abs( cpt.High - lpt.Close ) ), Math.Abs( cpt.Low - lpt.Close ) );
                        // +DM counts only when the up move beats the down move and is positive; in
                        // the example above, up = 1 and down = -0.5, so +DM = 1 and -DM = 0.
                        smPosDM += ( ( ( ( cpt.High - lpt.High ) > ( lpt.Low - cpt.Low ) ) ) ? ( Math.Max( 0, ( cpt.High - lpt.High ) ) ) : 0.0 );
                        smNegDM += ( ( ( ( lpt.Low - cpt.Low ) > ( cpt.High - lpt.High ) ) ) ? ( Math.Max( 0, ( lpt.Low - cpt.Low ) ) ) : 0.0 );

                        lpt = cpt;
                    }
                }

                // Collects the DX values for the first ADX, which is their plain average.
                double adxsum = 0.0;
                for( int i = curidx; i < BarData.Count; i++ )
                {
                    IBarDataPoint cpt = BarData[ i ];

                    double tr = Math.Max( Math.Max( Math.Abs( cpt.High - cpt.Low ), Math.Abs( cpt.High - lpt.Close ) ), Math.Abs( cpt.Low - lpt.Close ) );
                    double posdm = ( ( ( ( cpt.High - lpt.High ) > ( lpt.Low - cpt.Low ) ) ) ? ( Math.Max( 0, ( cpt.High - lpt.High ) ) ) : 0.0 );
                    double negdm = ( ( ( ( lpt.Low - cpt.Low ) > ( cpt.High - lpt.High ) ) ) ? ( Math.Max( 0, ( lpt.Low - cpt.Low ) ) ) : 0.0 );

                    // Wilder smoothing drops one average share and adds the new value; with 14
                    // periods, smTR = 28 and tr = 3 give 28 - 2 + 3 = 29.
                    smTR = smTR - ( smTR / mDIPeriods ) + tr;
                    smPosDM = smPosDM - ( smPosDM / mDIPeriods ) + posdm;
                    smNegDM = smNegDM - ( smNegDM / mDIPeriods ) + negdm;

                    // Each DI is its smoothed movement as a percentage of smoothed true range, so
                    // smPosDM = 5.8 with smTR = 29 gives +DI = 20.
                    double posdi = 100 * ( smPosDM / smTR );
                    double negdi = 100 * ( smNegDM / smTR );
                    // DX measures how far apart the two DIs are relative to their sum: +DI 30 and
                    // -DI 10 give 100 * 20 / 40 = 50.
                    double dx = ( 100 * ( Math.Abs( posdi - negdi ) / ( posdi + negdi ) ) );
                    // With no range or no directional movement there is no spread, so DX counts as 0.
                    if( double.IsNaN( dx ) )
                        dx = 0.0;

                    // Bars from mDIPeriods up to startIndex - 2 only feed the DX sum; no point is
                    // added for them.
                    if( i < startIndex - 1 )
                    {
                        adxsum += dx;
                    }
                    // The first point averages exactly mADXPeriods DX values (bars mDIPeriods to
                    // startIndex - 1); with 14 and 14 that is bars 14 to 27, and the point is
                    // stored at bar 27.
                    if( i == ( startIndex - 1 ) )
                    {
                        adxsum += dx;
                        smADX = adxsum / mADXPeriods;

                        mData.AddDataPoint( new ADXValue( cpt.Time, smTR, smPosDM, smNegDM, posdi, negdi, smADX, i ) );
                    }
                    else if( i >= startIndex )
                    {
                        // Later bars smooth ADX Wilder-style: with 14 periods, an ADX of 20 and a
                        // DX of 34 give (20 * 13 + 34) / 14 = 21.
                        smADX = ( ( smADX * ( mADXPeriods - 1 ) ) + dx ) / mADXPeriods;

                        mData.AddDataPoint( new ADXValue( cpt.Time, smTR, smPosDM, smNegDM, posdi, negdi, smADX, i ) );
                    }

                    // The current bar becomes the previous bar for the next iteration's range and
                    // movement terms.
                    lpt = cpt;
                }
            }
            catch( Exception e )
            {
                // A failure stops the computation partway; points added before it stay in the
                // series, and the error is logged.
                Tracing.ErrorTrace( "ADXStudy.ComputeStudy(), Computation failed. {0}", e );
            }
            finally
            {
                mData.EndUpdate();
            }
        }
    }
}
