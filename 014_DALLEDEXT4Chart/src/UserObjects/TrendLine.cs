using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Configuration;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.UserObjects
{
    [Configurable(name: "TrendLine", description: "Draws an trendLine on the chart.", UserDefaults = true)]
    class TrendLine : UserObject, global::DALLEDEX.T4Grid.Configuration.IConfigurable, IDataProvider
    {
        #region ObjectTool Overrides


        //////////////////////////////////////////////////////////////////////////
        public TrendLine() { mDataSource = new TrendlineDataSource( this ); }
        /// <summary>
        /// This overload does not create mDataSource, so Data returns null for objects built this
        /// way.
        /// </summary>
        public TrendLine(params AnchorPoint[] points) : base(points) { }
        /// <summary>
        /// Only an active line gets a starting handle, with id 2.
        /// </summary>
        public TrendLine(ChartPanel panel, StudyMarket market, AnchorPoint startpt, AnchorPoint endpt, bool active) : base(panel, market, startpt, endpt, active ? (IObjectHandle)new ObjectHandle( new Point(0, 0), 2) : null)
        {
            mDataSource = new TrendlineDataSource( this );
        }

        //////////////////////////////////////////////////////////////////////////

        public string ObjectName {
            get { return "TrendLine"; }
        }


        //////////////////////////////////////////////////////////////////////////

        public string ObjectId {
            get { return Guid.ToString(); }
        }


        //////////////////////////////////////////////////////////////////////////

        public string Category { 
            get { return "UserObject"; }
        }


        //////////////////////////////////////////////////////////////////////////
        
        public bool FilterProperty(string propertyname) {
            return false;
        }


        //////////////////////////////////////////////////////////////////////////
        
        public bool IsEnabled(string propertyname) {
            return true;
        }
        #endregion


        #region IDataProvider members


        //////////////////////////////////////////////////////////////////////////
        /// <summary>
        /// Global data definition for all instances of this data provider type.
        /// </summary>

        static TrendLine() {
            // Built once per type in the static constructor and shared by every instance through
            // DataDefinition; the single "Price" field reads TrendlineValue.Value.
            DataDef = new DataDefinition("Trendline", typeof(TrendlineValue) );
            DataDef.AddDataField(new DataField<TrendlineValue, double>("Price", v => v.Value, true, "", true, true));
        }


        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;


        public DataDefinition DataDefinition {
            get { return DataDef;  }
        }


        public IDataSource Data { 
            get { return mDataSource; }
        }
        #endregion


        //////////////////////////////////////////////////////////////////////////

        public class TrendlineValue : IDataPointValue
        {
            public TrendlineValue(DateTime time, double value)
            {
                Time = time;
                Value = value;
            }

            
            public DateTime Time { get; }
            public double Value  { get; }

            object IDataSourceValue.Value => this;
        }


        //////////////////////////////////////////////////////////////////////////

        public class TrendlineDataSource : IDataSource
        {
            public TrendLine mTrendline;

            public TrendlineDataSource( TrendLine trendline )
            {
                mTrendline = trendline;
            }


            /// <summary>
            /// Index 0 and 1 map straight to Points; Count is fixed at 2, so any other index goes
            /// straight to Points with no check here.
            /// </summary>
            public IDataSourceValue this[int index] => new TrendlineValue( mTrendline.Points[index].Time, mTrendline.Points[index].Value );


            /// <summary>
            /// Only positional access and enumeration are provided; every time-based lookup below
            /// throws NotSupportedException, so callers must not rely on them.
            /// </summary>
            public IDataSourceValue this[DateTime dt] => throw new NotSupportedException();


            public int Count => 2;


            /// <summary>
            /// Normalized keeps the range in order when the second point was placed earlier in time
            /// than the first.
            /// </summary>
            public TimeRange TimeRange => new TimeRange(mTrendline.Points[0].Time, mTrendline.Points[1].Time).Normalized();


            public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
            public event EventHandler<CheckSubscriptionEventArgs> CheckSubscription;


            public void Dispose()
            { }


            public IEnumerator GetEnumerator()
            {
                // Values are built fresh from Points each time, so enumeration reflects the
                // current anchor positions rather than a stored copy.
                yield return new TrendlineValue( mTrendline.Points[0].Time, mTrendline.Points[0].Value );
                yield return new TrendlineValue( mTrendline.Points[1].Time, mTrendline.Points[1].Value );
            }


            public IDataSourceValue GetFirstItem()
            {
                return new TrendlineValue( mTrendline.Points[0].Time, mTrendline.Points[0].Value );
            }


            public IDataSourceValue GetLastItem()
            {
                return new TrendlineValue( mTrendline.Points[1].Time, mTrendline.Points[1].Value );
            }


            public IDataSourceValue GetNearestItem(DateTime dt)
            {
                throw new NotSupportedException();
            }


            public IDataSourceValue GetNextItem(DateTime dt)
            {
                throw new NotSupportedException();
            }


            public IEnumerable GetPointsBetween(TimeRange range, RangeType rangetype)
            {
                throw new NotSupportedException();
            }


            public IDataSourceValue GetPreceedingItem(DateTime dt)
            {
                throw new NotSupportedException();
            }


            public DataSeriesSubscriptionType GetSubscriptionState()
            {
                throw new NotSupportedException();
            }


            public void PurgePointsFollowing(DateTime purgeTime)
            {
                throw new NotSupportedException();
            }
        }


        readonly TrendlineDataSource mDataSource;
        readonly static DataDefinition DataDef;

        //////////////////////////////////////////////////////////////////////////
        /// <summary>
        /// The type of chart tool.
        /// </summary>

        public override ChartTool Type { get { return ChartTool.TrendLine; } }


        //////////////////////////////////////////////////////////////////////////
        /// <summary>
        /// Renders the user object drawing on a chart.  Takes a canvas as param.
        /// </summary>
        
        protected override void OnPaint(PaintArgs p)
        {
            // Paint errors are traced and swallowed so one bad object cannot stop the rest of the
            // chart from drawing.
            try
            {
                // The pen is added to this collection so it is disposed when painting ends, even
                // on the clip-failure path.
                using ( DisposableCollection disposables = new DisposableCollection() )
                {
                    AnchorPoint pt1 = Points[0];
                    AnchorPoint pt2 = Points[1];

                    // sort the points, so pt1 is always earlier than pt2.
                    if ( pt1.Time > pt2.Time )
                    {
                        AnchorPoint tempPt = pt1;
                        pt1 = pt2;
                        pt2 = tempPt;
                    }

                    // the location of the points to draw.
                    Point p1 = GetAnchorPointPosition( pt1 );
                    Point p2 = GetAnchorPointPosition( pt2 );
                    bool right = mExtendLine;


                    // if we are drawing a vertical line, make sure the right x value is not the same as the x value of the left, otherwise the ClipLineSegmentToRect will not draw at all!.
                    Point p3;
                    if ( p1 != p2 )
                        p3 = ExtendLineRight( p1, p2, p.PlotRect );
                    else
                    {
                        p3 = new Point( (int)Math.Round(p.PlotRect.Right, 0), p1.Y );
                        right = true;
                    }


                    // the clipped rendering coords of the points to draw.
                    Point start = p1;
                    // With extension on, the drawn segment runs from the earlier point to the
                    // projected edge point, so p2 lies on the line but is not an endpoint of what
                    // gets drawn.
                    Point end   = right ? p3 : p2;

                    // if there is anything inside the portion to draw, clip it to the plot rectangle, and if it makes it through that render it within the selected theme.
                    if ( Geometry.ClipLineSegmentToRect(ref start, ref end, Rectangle.Round(p.PlotRect)) )
                    {
                        Pen  pen1 = new Pen( mLineColor );
                        pen1.DashStyle = DashStyle.Dot;
                        pen1.Width     = mLineThickness;
                        pen1.EndCap    = LineCap.Round;
                        disposables.Add( pen1 );

                        p.Graphics.DrawLine( pen1, start, end );
                        RegisterObjectRegion(new LineRegion(start, end));

                        // only draw the handles if this is being hovered.
                        if ( ObjectState == ObjectState.Selected || ObjectState == ObjectState.GroupSelected || ObjectState == ObjectState.Highlighted )
                        {
                            // Ids 1 and 2 must match the cases in OnMoveHandle: 1 moves Points[0]
                            // and 2 moves Points[1], even though pt1 and pt2 may have been swapped
                            // for drawing.
                            IObjectHandle ohStart = new ObjectHandle(GetAnchorPointPosition(Points[0]), 1);
                            ohStart.PaintHandle(p.Graphics, ObjectState);
                           
                            IObjectHandle ohEnd = new ObjectHandle(GetAnchorPointPosition(Points[1]), 2);
                            ohEnd.PaintHandle(p.Graphics, ObjectState);

                            // register the handles.
                            RegisterObjectHandle(ohStart); 
                            RegisterObjectHandle(ohEnd);
                        }
                        else
                        {
                            // do not highlight it at all even if we are right over it.
                            IObjectHandle ohStart = new ObjectHandleDiamond(p1, mLineThickness + 2, 0);
                            ohStart.PaintHandle(p.Graphics, DALLEDEX.T4Chart.UserObjects.ObjectState.None);
                           
                            IObjectHandle ohEnd = new ObjectHandleDiamond(p2, mLineThickness + 2, 0);
                            ohEnd.PaintHandle(p.Graphics, DALLEDEX.T4Chart.UserObjects.ObjectState.None);
                        }

                        if ( right == true )
                        {
                            // just register it, do not draw/highlight it at all.
                            // p3 is an add on (virtual position), not a real handle, so it is always ID=3.
                            IObjectHandle ohRight = new ObjectHandle(p3, 3);
                            RegisterObjectHandle(ohRight);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                global::Tracing.InfoTrace(@"TrendLine.PaintUserObject(), Render error. {0}", ex.ToString());
            }
        }


        //////////////////////////////////////////////////////////////////////////
        /// <summary>
        /// Called automatically by chart when it needs to figure out what is the time range to show this user object on.
        /// </summary>

        public override TimeRange TimeRange
        {
            get
            {
                TimeRange result = base.TimeRange;

                // if we are extending the trend line to the right and there is no need to show the whole thing.. just show from this object to the left, otherwise all the way out to the right.
                if ( mExtendLine == true && ( ObjectHandles.Length == 0 ) )
                    return result.Expanded( DateTime.MaxValue );
                else
                {
                    // the object goes off to the right...
                    foreach (ObjectHandle oh in ObjectHandles)
                    {
                        AnchorPoint ap = GetPositionAnchorPoint(oh.Position.X, oh.Position.Y, false, true);
                        DateTime dt = GetAnchorPointTime(ap);
                        result = result.Expanded(dt);
                    }

                    return result;
                }
            }
        }


        //////////////////////////////////////////////////////////////////////////
        /// <summary>
        /// Called automatically when the chart needs to know what is the Y axis range of all the UserObject's objects... 
        /// </summary> 

        public override DALLEDEX.T4Grid.Types.Range<double> ValueRange
        {
            get
            {
                DALLEDEX.T4Grid.Types.Range<double> result = base.ValueRange;

                // the object may go off to the right...
                foreach ( ObjectHandle oh in ObjectHandles )
                {
                    AnchorPoint ap = GetPositionAnchorPoint( oh.Position.X, oh.Position.Y, false, true );
                    result = result.Expanded( ap.Value );
                }

                return result;
            }
        }


        //////////////////////////////////////////////////////////////////////////
        /// <summary>
        /// Called automatically by chart whenever it has inited/spontenously re-placed/user added a user object to itself. Gives it a chance to do any extra initialization/modifications after being added to chart.
        /// </summary>

        protected override void OnUpdate()
        {
            
        }


        #region Configuration Stuff

        [PropertyConfig(name: "Label", description: "Label to display on the summary for this trend line.")]
        [DefaultValue("Trend Line")]
        [DefaultOverridable(false)]
        public string Label
        {
            get { return this.mLabel; }
            set { this.mLabel = value; }
        }

        string mLabel = "Trend Line";


        [PropertyConfig(name: "Display Summary", description: "Whether to display the marker value in the chart summaries or not.")]
        [DefaultValue(true)]
        [DefaultOverridable(true)]
        public bool DisplaySummary
        {
            get { return mDispaySummary; }
            set { mDispaySummary = value; }
        }
        bool mDispaySummary = true;


        [PropertyConfig(name: "Extend Line", description: "Whether to extend the trendline out on chart.")]
        [DefaultValue(true)]
        [DefaultOverridable(true)]
        public bool ExtendTrendLine
        {
            get { return mExtendLine; }
            set { mExtendLine = value; }
        }
        bool mExtendLine = true;


        [PropertyConfig("Line Color", description: "The color to draw the pitchfork lines.")]
        [DefaultValue(typeof(Color), "Blue")]
        [DefaultOverridable(true)]
        public Color LineColor
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }
        Color mLineColor = Color.Blue;


        [PropertyConfig("Thickness", description: "The thickness of the pitchfork lines.", order: 1, MinValue = 0, MaxValue = 7)]
        [DefaultValue(2)]
        [DefaultOverridable(true)]
        public int Thickness
        {
            get { return mLineThickness; }
            set { mLineThickness = value; }
        }
        int mLineThickness = 2;
        #endregion

        //////////////////////////////////////////////////////////////////////////
        /// <summary>
        /// Each chart tool can provide its live 'Summary' at a point in time of the chart.
        /// </summary>

        public override Summary GetSummary(DateTime time)
        {
            if (mDispaySummary == false)
                return Summary.Empty;

            string value = mLabel + @"  --";

            // A time of DateTime.MaxValue is treated as having no position and leaves the
            // placeholder "--" value.
            if ( time < DateTime.MaxValue )
            {
                try
                {
                    // sort the points so the left most one is "Point A"...
                    AnchorPoint pt1 = Points[0];
                    AnchorPoint pt2 = Points[1];
                    Point       p1  = GetAnchorPointPosition(pt1);
                    Point       p2  = GetAnchorPointPosition(pt2);

                    // make sure is sorted by x coord...
                    if ( p1.X > p2.X )
                    {
                        AnchorPoint tempPt = pt1;
                        pt1 = pt2;
                        pt2 = tempPt;

                        Point pTemp = p1;
                        p1 = p2;
                        p2 = pTemp;
                    }

                    // Equal times would make a vertical line with no single y at a given x, so no
                    // price is shown then. With extension on, any time from the left point onward
                    // gets a value; with it off, only times between the two points do.
                    if ( pt1.Time != pt2.Time &&
                    ( ( mExtendLine == true && time >= pt1.Time ) || ( mExtendLine == false && time >= pt1.Time && time <= pt2.Time ) ) )
                    {
                        float x  = Panel.Chart.GetTimeScale().GetTimePosition(time);
                        // The price is found in screen space: the y on the line at the time's x is
                        // converted back to a price, so it depends on the current scale and pixel
                        // rounding.
                        float y  = Geometry.LineYInterceptAt(p1, p2, (int)x);

                        AnchorPoint ap = GetPositionAnchorPoint( (int)Math.Round(x, 0), (int)Math.Round(y, 0), false, true );
                        value = mLabel + @"  " + Panel.FormatValue(Market, ap.Value);
                    }
                }
                catch ( Exception ex )
                {
                    Tracing.ErrorTrace(@"TrendLine.GetSummary(), Error: {0}", ex);
                    // Any failure while working out the price falls back to the same placeholder
                    // text so a summary is always returned.
                    value = mLabel + @"  --";
                } 
            } 


            return new Summary(SummaryIcon.Line, value, mLineColor);
        }


        //////////////////////////////////////////////////////////////////////////
        /// <summary>
        /// Called automatically by the chart when a user is moving a handle's position, and gives a chance for the object to deal with it.  
        /// </summary>

        protected override void OnMoveHandle( IObjectHandle handle, Point newpos, AnchorPoint newpt )
        {
            // move this point...
            int handleid = (int)handle.Id();

            switch( handleid )
            {
                case 1:
                    // Storing the new anchor is enough; the next paint reads Points again and
                    // redraws from it.
                    Points[0] = newpt;
                    break;
                case 2:
                    Points[1] = newpt;
                    break;
            }

            // actually we don't need to do anything else, the new position is stored now, and will be rendered from the new position.
        }
    }
}
