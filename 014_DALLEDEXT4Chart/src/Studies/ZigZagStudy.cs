using System;
using System.Drawing;
using System.Drawing.Drawing2D;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Types;
using DALLEDEX.T4Chart.Util;

using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies
{
    /// <summary>
    /// Overlay that joins alternating swing highs and lows whose move from the previous extreme
    /// reaches Change, either as a percent or as a number of price ticks.
    /// </summary>
    [Study("ZigZag", "Zig Zag", StudyType.Overlay, StudyCategory.Overlay,
        Description="Shows filtered price movements that are greater than a given percentage.", Enabled=true)]
    [Configurable("Zig Zag", "Shows filtered price movements that are greater than a given percentage.", UserDefaults=true)]
    internal class ZigZagStudy : Study, IConfigurable2, IConfigurable, IDataProvider
    {
        // definition of the data that we provide through our data provider interface
        private readonly static DataDefinition DataDef;

        /// <summary>
        /// Reversal threshold used by ComputeStudy; starts as 5 percent until configuration
        /// replaces it.
        /// </summary>
        private Delta mChange = new Delta( (decimal)5, Delta.DeltaType.Percent );
        private double mPctChange = 15;

        private Color mLineColor = Color.Navy;
        private int mLineThickness = 1;

        private bool mDisplayPriceLabel = false;
        private bool mDisplayPriceDelta = true;

        /// <summary>
        /// This data series contains the zigs and zags data.
        /// </summary>
        private DataSeries<ZigZagValue> mData = new DataSeries<ZigZagValue>();

        /// <summary>
        /// Whether to dsiplay the summary label.
        /// </summary>
        [PropertyConfig("Display Summary", "Whether to display the summary label for this study or not.", CustomGroup="Summaries")]
        [System.ComponentModel.DefaultValue(true)]
        public bool DisplaySummary { get; set; } = true;

        static ZigZagStudy()
        {
            DataDef = new DataDefinition( "Zig Zag", typeof( ZigZagValue ) );
            // ZIGZAG exposes the turn price and MOVEMENT whether that turn is a high (Upward) or a
            // low (Downward).
            DataDef.AddDataField( new DataField<ZigZagValue, double>( "ZIGZAG", v => v.ZigZag, true, "", true, true ) );
            DataDef.AddDataField( new DataField<ZigZagValue, Movement>( "MOVEMENT", v => v.Movement, false, "", false, true ) );
        }

        public ZigZagStudy( ChartPanel chart, BarInterval interval, DALLEDEX.T4Chart.MarketData.IMarket market, string restoreID )
            : base( chart, interval, market, restoreID, "ZigZag" )
        {
            // Updates to the zigzag series are passed on to this study's own DataSourceUpdated
            // subscribers.
            this.mData.DataSourceUpdated += ( sender, e ) => OnDataSourceUpdated( e );
        }

        public ZigZagStudy( BarDataSeries series )
            : base( series )
        {
            this.mData.DataSourceUpdated += ( sender, e ) => OnDataSourceUpdated( e );
        }

        //////////////////////////////////////////////////////////////////////
        #region IDataProvider
        //////////////////////////////////////////////////////////////////////

        /// <summary>
        /// The definition of our data structure (the data series of value points).
        /// </summary>
        public DataDefinition DataDefinition
        {
            get
            {
                return DataDef;
            }
        }

        /// <summary>
        /// Our exposed data series.
        /// </summary>
        public IDataSource Data
        {
            get
            {
                return this.mData;
            }
        }

        /// <summary>
        /// The zigzag data series.
        /// </summary>
        public DataSeries<ZigZagValue> DataSeries
        {
            get
            {
                return this.mData;
            }
        }

        /// <summary>
        /// An event raised when our data source updates.  We just invoke the event, passing it along.
        /// </summary>
        public event System.EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;

        /// <summary>
        /// Invokes our event.
        /// </summary>
        /// <param name="e"></param>
        private void OnDataSourceUpdated( DataSeriesUpdatedEventArgs e )
        {
            // Copying the delegate first means a subscriber removed on another thread cannot null
            // it between the check and the call.
            var handler = DataSourceUpdated;
            if ( handler != null )
            {
                try
                {
                    handler( this, e );
                }
                catch ( Exception ex )
                {
                    // A failing subscriber is logged and swallowed so it cannot break the update
                    // that raised the event.
                    global::Tracing.ErrorTrace( "ZigZagStudy.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", ex );
                }
            }
        }

        #endregion

        //////////////////////////////////////////////////////////////////////
        #region Configuration Properties
        //////////////////////////////////////////////////////////////////////
        /// <summary>
        /// Overridable label for this study.
        /// </summary>
        [PropertyConfig("Custom Label", "Custom label for this study.")]
        [System.ComponentModel.DefaultValue("ZigZag")]
        [DefaultOverridable(false)]
        public string Label
        {
            get
            {
                return CustomLabel;
            }
            set
            {
                // Only an empty string falls back to the default label; null is stored as given.
                if ( value == string.Empty )
                {
                    value = "ZigZag";
                }

                CustomLabel = value;
                OnConfigChanged();
            }
        }

        /// <summary>
        /// The amount of change necessary for a reversal (required).
        /// </summary>
        [PropertyConfig("Change", "The amount of change necessary for a reversal.",
            CustomEditor="DeltaEditor")]
        public Delta Change
        {
            get
            {
                return this.mChange;
            }
            set
            {
                // A full recompute runs only when the threshold actually changes, but listeners
                // hear about the config change either way.
                var recompute = !( this.mChange == value );

                this.mChange = value;

                if ( recompute )
                {
                    RecomputeStudy();
                }

                OnConfigChanged();
            }
        }

        /// <summary>
        /// The percent change necessary for a reversal.
        /// </summary>
        [PropertyConfig("% Change", "The percent change necessary for a line to be drawn.",
             MinValue=0, MaxValue=100, ValueIncrement=0.1, DisplayDecimals=2, Restorable=false, RestoreOnly=true)]
        [UserLevel( ConfigUserLevel.NonUser )]
        [System.ComponentModel.DefaultValue(15.0)]
        public double PctChange
        {
            get
            {
                return this.mPctChange;
            }
            set
            {
                // Converts the plain percent into a percent Delta, so this behaves like setting
                // Change with a percent type.
                this.mChange = new Delta( (decimal)value, Delta.DeltaType.Percent );
            }
        }

        /// <summary>
        /// The color of the zigzag line.
        /// </summary>
        [PropertyConfig("Line Color", "The color to the lines of this study.")]
        [System.ComponentModel.DefaultValue(typeof( Color ), "Navy")]
        public Color LineColor
        {
            get
            {
                return this.mLineColor;
            }
            set
            {
                this.mLineColor = value;
            }
        }

        /// <summary>
        /// THe thickness of the zigzag line.
        /// </summary>
        [PropertyConfig("Line Thickness", "The thickness of the line.", MinValue=0, MaxValue=7)]
        [System.ComponentModel.DefaultValue(1)]
        public int LineThickness
        {
            get
            {
                return this.mLineThickness;
            }
            set
            {
                this.mLineThickness = value;
            }
        }

        /// <summary>
        /// Whether to display the prices used in the zigzag.
        /// </summary>
        [PropertyConfig("Display Reversal Price", "Whether to display the price at which the line zigs or zags.")]
        [System.ComponentModel.DefaultValue(false)]
        public bool DisplayPriceLabel
        {
            get
            {
                return this.mDisplayPriceLabel;
            }
            set
            {
                this.mDisplayPriceLabel = value;
            }
        }

        /// <summary>
        /// Whether to display the delta of the zigzag.
        /// </summary>
        [PropertyConfig("Display Price Delta", "Whether to display the difference in price between the zigs and zags.")]
        [System.ComponentModel.DefaultValue(true)]
        public bool DisplayPriceDelta
        {
            get
            {
                return this.mDisplayPriceDelta;
            }
            set
            {
                this.mDisplayPriceDelta = value;
            }
        }

        #endregion
        //////////////////////////////////////////////////////////////////////
        #region Study Implementaion
        //////////////////////////////////////////////////////////////////////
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
                return string.Format( "{0}({1})", Label, this.mChange );
            }
        }

        protected override Summary GetSummary( DateTime time )
        {
            if ( !this.DisplaySummary )
            {
                return Summary.Empty;
            }

            return new Summary( SummaryIcon.Line, this.StudyName, this.LineColor );
        }

        public override StudyPosition DefaultPosition
        {
            get
            {
                // will render on top of data
                return StudyPosition.Overlay;
            }
        }

        /// <summary>
        /// Creates the scale used by this study (when placed in a value panel).
        /// </summary>
        public override IValueScale CreateValueScale()
        {
            // Overlays draw on the primary value scale, so they never create their own.
            throw new NotSupportedException( "Overlay studies do not support creating value scales. They should always be secondary studies." );
        }

        /// <summary>
        /// The range of values over the given time range.
        /// </summary>
        public override Range<double> GetScaleValueRange( TimeRange range )
        {
            return this.mData.GetValueRange( range );
        }

        /// <summary>
        /// The range of time this study covers.
        /// </summary>
        public override TimeRange GetTimeRange()
        {
            return this.BarData.SeriesTimeRange;
        }

        /// <summary>
        /// The number of bar intervals required by this study (0 if this study does not depend on the primary series).
        /// </summary>
        public override int PreceedingIntervals
        {
            get
            {
                return 0;
            }
        }

        /// <summary>
        /// Updates the study, continuing from the last computed point when possible.
        /// </summary>
        protected override void OnUpdateStudy()
        {
            // Resuming needs a confirmed point before the provisional last one, so with fewer than
            // three points the whole series is rebuilt.
            if ( this.mData.Count < 3 )
            {
                this.mData.Clear();
                this.ComputeStudy( null );
            }
            else
            {
                // the last point is removed and recomputed
                var last = this.mData.GetLastItem();

                // The last point is provisional (the running extreme); ComputeStudy removes it and
                // resumes from the point before it.
                this.ComputeStudy( last );
            }
        }

        /// <summary>
        /// Recompute the entire study from scratch. This is not called unless configuration changes (or something else that demands restarting computation).
        /// </summary>
        protected override void OnRecomputeStudy()
        {
            this.mData.Clear();

            this.ComputeStudy( null );
        }

        /// <summary>
        /// Renders this study.
        /// </summary>
        public override void Paint( PaintArgs p )
        {
            DrawChartPlot( p );
        }

        protected override void OnResetStudy()
        {
            this.mData.Clear();
        }
        #endregion
        //////////////////////////////////////////////////////////////////////
        #region IConfigurable2
        //////////////////////////////////////////////////////////////////////
        /// <summary>
        /// The name to be displayed in the configuration dialog tree.
        /// This will vary based on current configuration so that a
        /// different name can appear for each instance that may be
        /// added to the dialog.
        /// </summary>
        public string ObjectName
        {
            get
            {
                return this.StudyName;
            }
        }

        /// <summary>
        /// A key used to identify this instance in the configuration dialog
        /// or for location in the tree.
        /// </summary>
        public string ObjectId
        {
            get
            {
                return Id;
            }
        }

        /// <summary>
        /// A user-defined category name that will be displayed
        /// as a level in the tree that is the parent of this
        /// instance.
        /// </summary>
        public string Category
        {
            get
            {
                return Panel.Category;
            }
        }

        /// <summary>
        /// An optional category that can be applied if we just want to add a
        /// local grouping of properties that are unique to this instance.
        /// </summary>
        public IConfigCategory ConfigCategory
        {
            get
            {
                return new SimpleConfigCategory( UniqueId, this.StudyName );
            }
        }

        /// <summary>
        /// Allows us to filter out certain properties before the property
        /// grid has access to them.
        /// </summary>
        /// <param name="propertyname"></param>
        /// <returns></returns>
        public bool FilterProperty( string propertyname )
        {
            return IsPropertyFiltered( propertyname );
        }

        public bool IsEnabled( string propertyname )
        {
            return IsPropertyEnabled( propertyname );
        }
        #endregion
        //////////////////////////////////////////////////////////////////////
        #region Renderer
        //////////////////////////////////////////////////////////////////////
        /// <summary>
        /// Renders the zigzag line.
        /// </summary>
        /// <param name="p"></param>
        private void DrawChartPlot( PaintArgs p )
        {
            // A buffered paint redraws everything, so hit regions from the previous pass are
            // cleared before new ones are registered.
            if ( p.IsBuffered )
            {
                ClearHitCache();
            }

            // At least two turns are needed to draw a segment.
            if ( p.PlotRange.IsEmpty || mData.Count < 2 )
            {
                return;
            }

            // Graphics state is saved here and restored in finally, so a failed render cannot leak
            // clip or transform changes.
            var graphicsState = p.Graphics.Save();
            try
            {
                using ( var disp = new DisposableCollection() )
                {
                    // The pen is added to the disposable collection so it is released when the
                    // using block exits, even on an exception.
                    var pen = new Pen( this.mLineColor, mLineThickness );
                    pen.EndCap = System.Drawing.Drawing2D.LineCap.Round;
                    disp.Add( pen );

                    // White is used for labels when the chart has no primary bar study to supply
                    // rising and falling colors.
                    var upColor = Color.White;
                    var downColor = Color.White;

                    var barStudy = Chart.GetBarStudy( StudyMarket.Primary );

                    if ( barStudy != null )
                    {
                        upColor = barStudy.RisingColor;
                        downColor = barStudy.FallingColor;
                    }


                    // each point is a pair of points
                    ZigZagValue start = null;
                    var last = mData.GetLastItem();

                    // The buffered pass draws only the confirmed segments and stops before the
                    // provisional last point; the unbuffered pass draws just the last segment,
                    // which can move as new bars arrive.
                    if ( p.IsBuffered )
                    {
                        foreach ( var end in mData.PointsBetween( p.PlotRange ) )
                        {
                            // Reference comparison; the last item reached in the enumeration is
                            // the provisional point and is skipped here.
                            if ( end == last )
                            {
                                break;
                            }

                            // The first point in range only opens the first segment; nothing is
                            // drawn for it.
                            if ( start == null )
                            {
                                start = end;
                            }
                            else
                            {
                                // draw line between start and end
                                int x1 = (int)Math.Round( p.TimeScale.GetTimePosition( start.Time ), 0 );
                                int x2 = (int)Math.Round( p.TimeScale.GetTimePosition( end.Time ), 0 );
                                int y1 = (int)Math.Round( p.ValueScale.ValuePosition( start.Value ), 0 );
                                int y2 = (int)Math.Round( p.ValueScale.ValuePosition( end.Value ), 0 );

                                p.Graphics.DrawLine( pen, x1, y1, x2, y2 );

                                this.RegisterObjectRegion( new LineRegion( x1, y1, x2, y2 ) );

                                // The label shows the end price, the signed change from the start
                                // price, or both as "price (change)".
                                if ( this.mDisplayPriceLabel || this.mDisplayPriceDelta )
                                {
                                    var label = string.Empty;

                                    if ( this.mDisplayPriceLabel && this.mDisplayPriceDelta )
                                    {
                                        label = string.Format( "{0} ({1})",
                                            Chart.GetFormattedPrice( StudyMarket.Primary, end.Value ),
                                            Chart.GetFormattedPrice( StudyMarket.Primary, end.Value - start.Value ) );
                                    }
                                    else if ( this.mDisplayPriceLabel )
                                    {
                                        label = string.Format( "{0}", Chart.GetFormattedPrice( StudyMarket.Primary, end.Value ) );
                                    }
                                    else if ( this.mDisplayPriceDelta )
                                    {
                                        label = string.Format( "{0}", Chart.GetFormattedPrice( StudyMarket.Primary, end.Value - start.Value ) );
                                    }

                                    // Rising segments use the rising color with the label anchored
                                    // at its bottom edge, so it sits above the peak; falling ones
                                    // sit below the trough.
                                    DrawingUtil.DrawTextLabel( label, p.Graphics, Chart.Font, ( end.Value > start.Value ) ? upColor : downColor, new Point( x2, y2 ),
                                        ( end.Value > start.Value ) ? DrawingUtil.AnchorAlignment.Bottom : DrawingUtil.AnchorAlignment.Top );
                                }

                                start = end;
                            }
                        }
                    }
                    else
                    {
                        // The final segment runs from the turn before the last point to the last
                        // point; it is skipped when no earlier turn exists.
                        start = mData.GetPreceedingItem( last.Time );

                        if ( start != null )
                        {
                            var time = new TimeRange( start.Time, last.Time );
                            // Skip the segment when no part of it falls in the visible time range.
                            if ( p.PlotRange.Intersects( time ) )
                            {
                                int x1 = (int)Math.Round( p.TimeScale.GetTimePosition( start.Time ), 0 );
                                int x2 = (int)Math.Round( p.TimeScale.GetTimePosition( last.Time ), 0 );
                                int y1 = (int)Math.Round( p.ValueScale.ValuePosition( start.Value ), 0 );
                                int y2 = (int)Math.Round( p.ValueScale.ValuePosition( last.Value ), 0 );

                                p.Graphics.DrawLine( pen, x1, y1, x2, y2 );
                                RegisterObjectRegion( new LineRegion( x1, y1, x2, y2 ) );

                                if ( this.mDisplayPriceLabel || this.mDisplayPriceDelta )
                                {
                                    var label = string.Empty;

                                    if ( this.mDisplayPriceLabel && this.mDisplayPriceDelta )
                                    {
                                        label = string.Format( "{0} ({1})",
                                            Chart.GetFormattedPrice( StudyMarket.Primary, last.Value ),
                                            Chart.GetFormattedPrice( StudyMarket.Primary, last.Value - start.Value ) );
                                    }
                                    else if ( this.mDisplayPriceLabel )
                                    {
                                        label = string.Format( "{0}", Chart.GetFormattedPrice( StudyMarket.Primary, last.Value ) );
                                    }
                                    else if ( this.mDisplayPriceDelta )
                                    {
                                        label = string.Format( "{0}", Chart.GetFormattedPrice( StudyMarket.Primary, last.Value - start.Value ) );
                                    }

                                    DrawingUtil.DrawTextLabel( label, p.Graphics, Chart.Font, ( last.Value > start.Value ) ? upColor : downColor, new Point( x2, y2 ),
                                        ( last.Value > start.Value ) ? DrawingUtil.AnchorAlignment.Bottom : DrawingUtil.AnchorAlignment.Top );
                                }
                            }
                        }
                    }
                }
            }
            catch ( Exception e )
            {
                // A render failure is logged and the study simply draws nothing further this pass.
                global::Tracing.ErrorTrace( "ZigZagStudy.DrawChartPlot(), Render failed. {0}", e );
            }
            finally
            {
                p.Graphics.Restore( graphicsState );
            }
        }
        #endregion
        //////////////////////////////////////////////////////////////////////
        #region Helpers
        //////////////////////////////////////////////////////////////////////
        /// <summary>
        /// Computes the zigzag, continuing from the given point or from scratch when it is null.
        /// </summary>
        /// <param name="startpt"></param>
        private void ComputeStudy( ZigZagValue startpt )
        {
            // With fewer than two bars no reversal can be measured, and existing points are left
            // untouched.
            if ( BarData.Count < 2 )
            {
                return;
            }

            // this allows our shared data series to be locked in update
            // mode until we call EndUpdate
            mData.BeginUpdate();

            try
            {
                int start = 0;

                int counter = 0;
                IBarDataPoint anchorBar = null;
                Movement direction = Movement.Upward;

                // When resuming, the provisional point is removed and the scan state is restored
                // from the confirmed turn before it; without such a turn, start stays 0 and a full
                // rebuild follows.
                if ( startpt != null )
                {
                    var before = mData.GetPreceedingItem( startpt.Time );

                    if ( before != null )
                    {
                        mData.RemoveDataPoint( startpt );

                        // start computing after the new starting point
                        start = before.DataIndex + 1;

                        // Anchor bar and direction come from the confirmed turn, so the scan
                        // re-tracks the leg that left that turn.
                        counter = before.DataIndex;
                        anchorBar = BarData[counter];
                        direction = before.Movement;
                    }
                }

                // Full rebuild: the first bar is the reference until price moves far enough from
                // it in either direction.
                if ( start == 0 )
                {
                    mData.Clear();

                    var htpt = BarData[0];

                    anchorBar = htpt;
                    counter = 0;
                    start = 1;

                    // Seed scan: the first bar is recorded as a low if a later high rises far
                    // enough from it, or as a high if a later low falls far enough, with DataIndex
                    // 0.
                    for ( var i = start; i < BarData.Count; i++ )
                    {
                        var current = BarData[i];

                        // Threshold as a fraction or a price distance; for example 5 percent gives
                        // 0.05, and 5 ticks with a 0.25 increment gives 1.25.
                        var change = ( mChange.Type == Delta.DeltaType.Percent ) ? mChange.Amount / 100 : mChange.Amount * (decimal)BarData.Market.MinPriceIncrement;

                        // up delta is high - low / high
                        var up = ( mChange.Type == Delta.DeltaType.Percent ) ? ( ( current.High - htpt.Low ) / current.High ) : ( current.High - htpt.Low );
                        var dn = ( mChange.Type == Delta.DeltaType.Percent ) ? ( (htpt.High - current.Low) / htpt.High ) : ( htpt.High - current.Low );

                        // The rise is tested before the fall, so a bar that meets both thresholds
                        // starts an upward leg.
                        if ( (decimal)up >= change )
                        {
                            mData.AddDataPoint( new ZigZagValue( htpt.Time, htpt.Low, Movement.Downward, 0 ) );

                            direction = Movement.Upward;
                            start = i + 1;

                            anchorBar = current;
                            counter = i;

                            break;
                        }
                        else if ( (decimal)dn >= change )
                        {
                            mData.AddDataPoint( new ZigZagValue( htpt.Time, htpt.High, Movement.Upward, 0 ) );

                            direction = Movement.Downward;
                            start = i + 1;

                            anchorBar = current;
                            counter = i;

                            break;
                        }
                    }
                }

                // Main scan; if the seed found no reversal, it still runs from bar 1 with the
                // first bar as an upward anchor.
                for ( var i = start; i < BarData.Count; i++ )
                {
                    var current = BarData[i];

                    if ( direction == Movement.Upward )
                    {
                        // A higher high extends the current up leg instead of marking a reversal.
                        if ( current.High > anchorBar.High )
                        {
                            // new higher high
                            anchorBar = current;
                            counter = i;
                        }
                        else if ( current.Low < anchorBar.High )
                        {
                            var change = (mChange.Type == Delta.DeltaType.Percent ) ? mChange.Amount / 100 : mChange.Amount * (decimal)BarData.Market.MinPriceIncrement;

                            // down delta is previous high - this price divided by prev high
                            var delta =  (mChange.Type == Delta.DeltaType.Percent ) ? ( ( anchorBar.High - current.Low ) / anchorBar.High ) : ( anchorBar.High - current.Low );

                            if ( (decimal)delta >= change )
                            {
                                // add a new point for the previous high
                                mData.AddDataPoint( new ZigZagValue( anchorBar.Time, anchorBar.High, Movement.Upward, counter ) );

                                // set direction to down trend, anchor at this bar
                                counter = i;
                                // The reversing bar becomes the anchor of the new down leg and its
                                // low is tracked from here.
                                anchorBar = current;
                                direction = Movement.Downward;
                            }
                        }
                    }
                    else
                    {
                        // A lower low extends the current down leg instead of marking a reversal.
                        if (current.Low < anchorBar.Low )
                        {
                            // new lower low
                            anchorBar = current;
                            counter = i;
                        }
                        else if ( current.High > anchorBar.Low )
                        {
                            var change = ( mChange.Type == Delta.DeltaType.Percent ) ? mChange.Amount / 100 : mChange.Amount * (decimal)BarData.Market.MinPriceIncrement;

                            // up delta is this price - previous low divided by this price
                            var delta =  ( mChange.Type == Delta.DeltaType.Percent ) ? ( ( current.High - anchorBar.Low ) / current.High ) : ( current.High - anchorBar.Low );

                            if ( (decimal)delta >= change )
                            {
                                // add a new point for the previous low
                                mData.AddDataPoint( new ZigZagValue( anchorBar.Time, anchorBar.Low, Movement.Downward, counter ) );

                                // set direction to up trend, anchor at this bar
                                counter = i;
                                // The reversing bar becomes the anchor of the new up leg and its
                                // high is tracked from here.
                                anchorBar = current;
                                direction = Movement.Upward;
                            }
                        }
                    }
                }

                // last line when we have min delta
                if ( mData.Count > 0 )
                {
                    // The running extreme of the unfinished leg is added as the provisional last
                    // point; this is the point that OnUpdateStudy later removes and recomputes.
                    if ( direction == Movement.Upward )
                    {
                        mData.AddDataPoint( new ZigZagValue( anchorBar.Time, anchorBar.High, Movement.Upward, counter ) );
                    }
                    else
                    {
                        mData.AddDataPoint( new ZigZagValue( anchorBar.Time, anchorBar.Low, Movement.Downward, counter ) );
                    }
                }
            }
            catch ( Exception e )
            {
                global::Tracing.ErrorTrace( "ZigZagStudy.ComputeStudy(), Computation failed. {0}", e );
            }
            finally
            {
                // EndUpdate runs in finally so the series is never left in update mode after a
                // failed computation.
                mData.EndUpdate();
            }
        }
        #endregion

        //////////////////////////////////////////////////////////////////////
        #region Data Source
        //////////////////////////////////////////////////////////////////////
        public enum Movement
        {
            Upward,
            Downward
        }

        /// <summary>
        /// A value containing the information about a zigzag turn.
        /// </summary>
        public class ZigZagValue : IDataPointValue, IDataPoint, IDataSourceValue
        {
            /// <summary>
            /// First datasource field in the appended value.
            /// </summary>
            public readonly double ZigZag;

            /// <summary>
            /// Second datasource field in the appended value.
            /// </summary>
            public readonly Movement Movement;

            /// <summary>
            /// Index of the bar where this reversal occurs.
            /// </summary>
            public readonly int DataIndex;

            /// <summary>
            /// The time associated with this value.
            /// </summary>
            private readonly DateTime mTime;

            /// <summary>
            /// Creates a new instance of our value to be used as a datasource value in the frame.
            /// </summary>
            /// <param name="zigzag"></param>
            public ZigZagValue( DateTime time, double zigzag, Movement movement, int idx )
            {
                this.mTime = time;
                this.ZigZag = zigzag;
                this.Movement = movement;
                this.DataIndex = idx;
            }

            /// <summary>
            /// The datasource value, which is this instance itself.
            /// </summary>
            object IDataSourceValue.Value
            {
                get
                {
                    // Returning the instance itself lets the data definition's field accessors
                    // read ZigZag and Movement from it.
                    return this;
                }
            }

            /// <summary>
            /// Interface required method.
            /// </summary>
            public double Value
            {
                get
                {
                    return ZigZag;
                }
            }

            /// <summary>
            /// Interface required method.
            /// </summary>
            public DateTime Time
            {
                get
                {
                    return this.mTime;
                }
            }

            public override string ToString()
            {
                // N0 rounds the price to a whole number, so fractional prices appear rounded in
                // this text.
                return string.Format( "Time: {0:MM/dd/yyyy HH:mm:ss}, Value: {1:N0}, Movement: {2}, DataIndex: {3}",
                    this.mTime, this.ZigZag, Movement, DataIndex );
            }
        }
        #endregion
    }
}
