/*
 * Base for chart drawing tools anchored to time and value points, with a factory that builds the
 * concrete tool for a ChartTool and then applies theme-filtered defaults. Each paint drops the hit
 * regions and handles registered by the previous paint before the subclass's OnPaint registers new
 * ones, so HitTest and OnHandle reflect the last paint. Mouse input runs in two phases. While
 * fewer points are laid than the object holds, the next point follows the cursor. Once the object
 * is complete, a press on a registered handle starts a handle drag, and a press anywhere else
 * drags the whole object from a snapshot of its points. Anchor points convert to and from screen
 * positions through the owning panel, with snapping taken from the tool's attributes and inverted
 * while Alt is held.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;

using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

using DALLEDEX;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.WinAPI;

namespace DALLEDEX.T4Chart.UserObjects
{
    abstract class UserObject : IMouseHandler, IDisposable
    {
        /// <summary>
        /// Says what the current mouse drag is moving.
        /// </summary>
        public enum Action
        {
            None = 0,
            MovingObject,
            MovingHandle
        }

        public abstract ChartTool Type { get; }
        protected bool IsDisposed { get; set; } = false;
        private Guid mId;
        private ChartPanel mPanel;
        private StudyMarket mMarket;
        private AnchorPoint[] mPoints;
        /// <summary>
        /// IsComplete holds once this count reaches the length of the point array. Constructors
        /// without a handle set it to the full length; a constructor given a handle leaves it at 1,
        /// so placement continues from the second point.
        /// </summary>
        private int mPointsLain = 1; // Number of points lain by user
        private ObjectState mState = ObjectState.None;
        private List<IObjectRegion> mObjectRegions = new List<IObjectRegion>();
        private List<IObjectHandle> mObjectHandles = new List<IObjectHandle>();

        Action mAction;
        /// <summary>
        /// Screen position of the last press; whole-object drag offsets are measured from it.
        /// </summary>
        Point mMouseDownPoint;
        /// <summary>
        /// Points captured at the start of a whole-object drag. Each move offsets these by the
        /// total distance from the press instead of adding up step-by-step deltas.
        /// </summary>
        AnchorPoint[] mPointStarts = new AnchorPoint[0];

        /// <summary>
        /// Handle being dragged, or null when a press did not land on a handle.
        /// </summary>
        IObjectHandle mMovingHandle = null;


        /// <summary>
        /// Two-point convenience overload; it wraps both points into an array for the general
        /// factory.
        /// </summary>
        public static UserObject CreateUserObject(ChartTool tool, ChartPanel chart, StudyMarket market,
            AnchorPoint startpt, AnchorPoint endpt, bool active)
        {
            return CreateUserObject(tool, chart, market, new AnchorPoint[] { startpt, endpt }, active);
        }

        /// <summary>
        /// Tools built from two points read points[0] and points[1], so they need at least two
        /// entries; tools that take the array receive it as passed. Pitchfork and
        /// FibonacciExtension use the first two points when active and the full array otherwise. A
        /// tool missing from the switch leaves obj null, and the factory returns null.
        /// </summary>
        public static UserObject CreateUserObject(ChartTool tool, ChartPanel panel, StudyMarket market, AnchorPoint[] points, bool active)
        {
            UserObject obj = null;

            switch (tool)
            {
                case ChartTool.Box:
                    obj = new Box(panel, market, points, active);
                    break;
                case ChartTool.Line:
                    obj = new Line(panel, market, points[0], points[1], active);
                    break;
                case ChartTool.TrendLine:
                    obj = new TrendLine(panel, market, points[0], points[1], active);
                    break;
                case ChartTool.PriceMeasure:
                    obj = new PriceMeasure(panel, market, points[0], points[1], active);
                    break;
                case ChartTool.Channel:
                    obj = new Channel(panel, market, points[0], points[1], active);
                    break;
                case ChartTool.FanLines:
                    obj = new FanLines(panel, market, points[0], points[1], active);
                    break;
                case ChartTool.SpeedLines:
                    obj = new SpeedLines(panel, market, points[0], points[1], active);
                    break;
                case ChartTool.Scale:
                    obj = new Scale(panel, market, points[0], points[1], active);
                    break;
                case ChartTool.FixedScale:
                    obj = new FixedScale(panel, market, points[0], points[1], active);
                    break;
                case ChartTool.Ellipse:
                    obj = new Ellipse(panel, market, points[0], points[1], active);
                    break;
                case ChartTool.Annotation:
                    obj = new Annotation(panel, market, points[0], points[1], active);
                    break;
                case ChartTool.HorizontalLine:
                    obj = new HorizontalLine(panel, market, points, active);
                    break;
                case ChartTool.VerticalLine:
                    obj = new VerticalLine(panel, market, points, active);
                    break;
                case ChartTool.DiagonalLineUp:
                    obj = new DiagonalLineUp(panel, market, points, active);
                    break;
                case ChartTool.DiagonalLineDown:
                    obj = new DiagonalLineDown(panel, market, points, active);
                    break;
                case ChartTool.RegressionChannel:
                    obj = new AutoChannel(panel, market, points[0], points[1], active);
                    break;
                case ChartTool.AndrewsPitchfork:
                    if (active)
                        obj = new Pitchfork(panel, market, points[0], points[1], active);
                    else
                        obj = new Pitchfork(panel, market, points, active);
                    break;
                case ChartTool.FibonacciExtension:
                    if (active)
                        obj = new FibonacciExtension(panel, market, points[0], points[1], active);
                    else
                        obj = new FibonacciExtension(panel, market, points, active);
                    break;
                case ChartTool.FibonacciRetracement:
                    obj = new FibonacciRetracement(panel, market, points[0], points[1], active);
                    break;
                case ChartTool.FibonacciTimeZones:
                    obj = new FibonacciTimeZones(panel, market, points, active);
                    break;
                case ChartTool.Arrow:
                    obj = new Arrow(panel, market, points, active);
                    break;
                case ChartTool.GannAngles:
                    obj = new GannAngles(panel, market, points, active);
                    break;
                case ChartTool.InfoBox:
                    obj = new InfoBox(panel, market, points, active);
                    break;
                case ChartTool.AVWAP:
                    obj = new AVWAP(panel, market, points, active);
                    break;
            }

            // if the object was created set the default properties

            if (obj != null)
            {
                // Defaults are applied only to an object that was actually created, filtered by
                // the chart's current display theme.
                ChartSettings.DefaultsManager.SetObjectDefaults(obj, new DALLEDEX.T4Grid.Configuration.DisplayThemeDefaultValueFilter(panel.Chart.ChartProperties.DisplayTheme));
            }

            return obj;
        }

        public UserObject()
        {
        }

        /// <summary>
        /// Builds an object with no panel on the primary market; every passed point counts as laid,
        /// so it starts out complete.
        /// </summary>
        public UserObject(params AnchorPoint[] points)
        {
            mId = System.Guid.NewGuid();

            mPanel = null;
            mMarket = StudyMarket.Primary;
            mPoints = points;
            mPointsLain = mPoints.Length;
        }

        // Used for creating static object given a start point and an end point
        public UserObject(ChartPanel panel, StudyMarket market, AnchorPoint startpt, AnchorPoint endpt, IObjectHandle handle)
        {
            mId = System.Guid.NewGuid();

            mPanel = panel;
            mMarket = market;
            mPoints = new AnchorPoint[] { startpt, endpt };

            // A handle marks an object still being placed: the laid count stays at 1 and the
            // object starts in a handle drag. Without a handle, every point counts as laid.
            if (handle != null)
            {
                mMovingHandle = handle;
                mAction = Action.MovingHandle;
            }
            else
                mPointsLain = mPoints.Length;
        }

        // Used for creating static object given a set of points
        public UserObject(ChartPanel panel, StudyMarket market, AnchorPoint[] points, IObjectHandle handle)
        {
            mId = System.Guid.NewGuid();

            mPanel = panel;
            mMarket = market;
            mPoints = points;

            // Same rule as the two-point constructor: a handle starts a handle drag with one point
            // laid; otherwise the object is complete.
            if (handle != null)
            {
                mMovingHandle = handle;
                mAction = Action.MovingHandle;
            }
            else
                mPointsLain = mPoints.Length;
        }

        public virtual void Dispose()
        {
        }

        public StudyMarket Market
        {
            get => mMarket;
        }

        public TradeChart Chart
        {
            get => mPanel.Chart;
        }

        public AnchorPoint[] Points
        {
            get => mPoints;
        }

        public ObjectState ObjectState
        {
            get
            {
                return mState;
            }

            set
            {
                mState = value;
            }
        }

        /// <summary>
        /// Example: a two-point object with one point laid is still being drawn; after the release
        /// that lays the second point, it is complete.
        /// </summary>
        public bool IsComplete
        {
            get
            {
                return mPointsLain >= mPoints.Length;
            }
        }

        protected int PointsLain
        {
            get
            {
                return mPointsLain;
            }

            set
            {
                mPointsLain = value;
            }
        }

        protected string Guid
        {
            get
            {
                return mId.ToString();
            }
        }

        protected ChartPanel Panel
        {
            get
            {
                return mPanel;
            }
        }

        protected Action MouseAction
        {
            get
            {
                return mAction;
            }
        }

        protected IObjectHandle[] ObjectHandles
        {
            get
            {
                // Returns a copy, so callers cannot change the registered list.
                return mObjectHandles.ToArray();
            }
        }

        /// <summary>
        /// Saves the graphics state and clips to the plot area, then clears the last paint's
        /// regions and handles before OnPaint registers new ones. Any exception is traced and not
        /// rethrown, and the state is restored in every case so the clip does not carry over into
        /// later painting.
        /// </summary>
        public void Paint(PaintArgs p)
        {
            GraphicsState gs = p.Graphics.Save();

            try
            {
                p.Graphics.SetClip(p.PlotRect);

                ClearObjectRegions();
                ClearObjectHandles();

                OnPaint(p);
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("UserObject.Paint(), Render error: {0}", e);
            }
            finally
            {
                p.Graphics.Restore(gs);
            }
        }

        /// <summary>
        /// Exceptions from a subclass's OnUpdate are traced and not passed back to the caller.
        /// </summary>
        public void Update()
        {
            try
            {
                OnUpdate();
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("UserObject.Update(), OnUpdate method threw an unhandled exception: {0}", e);
            }
        }

        /// <summary>
        /// The chart is notified only when the object is attached to a panel that has a chart.
        /// </summary>
        protected void ObjectConfigurationChanged()
        {
            if (mPanel != null && mPanel.Chart != null)
            {
                mPanel.Chart.OnChartConfigChanged();
            }
        }

        public virtual string Description
        {
            get
            {
                return Type.ToString();
            }
        }

        public virtual bool HitTest(int x, int y)
        {
            return PointOnObject(x, y);
        }

        public virtual bool OnHandle(int x, int y)
        {
            return PointOnHandle(x, y);
        }

        /// <summary>
        /// Starts empty and widens to each point's time after that point's bar offset is applied
        /// through GetAnchorPointTime.
        /// </summary>
        public virtual TimeRange TimeRange
        {
            get
            {
                TimeRange tr = TimeRange.Empty;

                for (int i = 0; i < mPoints.Length; i++)
                {
                    DateTime dt = GetAnchorPointTime(mPoints[i]);
                    tr = tr.Expanded(dt);
                }

                return tr;
            }
        }

        /// <summary>
        /// Starts empty and widens to each point's raw value; no screen conversion is involved.
        /// </summary>
        public virtual DALLEDEX.T4Grid.Types.Range<double> ValueRange
        {
            get
            {
                DALLEDEX.T4Grid.Types.Range<double> vr = DALLEDEX.T4Grid.Types.Range<double>.Empty;

                for (int i = 0; i < mPoints.Length; i++)
                {
                    vr = vr.Expanded(mPoints[i].Value);
                }

                return vr;
            }
        }

        public virtual Cursor GetCursor(int x, int y)
        {
            return null;
        }

        public virtual Studies.Summary GetSummary(DateTime time)
        {
            return Studies.Summary.Empty;
        }

        /// <summary>
        /// Captures the current points so OnMoveObject can offset from where the drag began.
        /// </summary>
        protected virtual void OnBeginMoveObject()
        {
            mPointStarts = new AnchorPoint[mPoints.Length];
            for (int i = 0; i < mPoints.Length; i++)
            {
                mPointStarts[i] = mPoints[i];
            }
        }

        /// <summary>
        /// Converts each start point to screen, shifts it by the drag offset and maps it back with
        /// the tool's snapping. Example: a start at (100, 50) dragged by (10, -5) is resolved at
        /// (110, 45).
        /// </summary>
        protected virtual void OnMoveObject(AnchorPoint[] startpoints, int dx, int dy)
        {
            for (int i = 0; i < mPoints.Length; i++)
            {
                Point pt = GetAnchorPointPosition(startpoints[i]);
                pt.Offset(dx, dy);
                mPoints[i] = GetPositionAnchorPoint(pt.X, pt.Y);
            }
        }

        protected virtual void OnEndMoveObject()
        {
        }

        protected virtual void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
        {
        }

        protected virtual void OnUpdate()
        {
        }

        /// <summary>
        /// Clears both hit caches at once, the same as calling ClearObjectRegions and
        /// ClearObjectHandles.
        /// </summary>
        protected void ClearHitCache()
        {
            mObjectRegions.Clear();
            mObjectHandles.Clear();
        }

        protected void RegisterObjectRegion(IObjectRegion reg)
        {
            mObjectRegions.Add(reg);
        }

        protected void RegisterObjectHandle(IObjectHandle handle)
        {
            mObjectHandles.Add(handle);
        }

        protected void ClearObjectRegions()
        {
            mObjectRegions.Clear();
        }

        protected void ClearObjectHandles()
        {
            mObjectHandles.Clear();
        }

        /// <summary>
        /// True when any region registered during the last paint contains the point; false before
        /// the first paint.
        /// </summary>
        protected bool PointOnObject(int x, int y)
        {
            foreach (IObjectRegion reg in mObjectRegions)
            {
                if (reg.HitTest(x, y))
                    return true;
            }

            return false;
        }

        protected bool PointOnHandle(int x, int y)
        {
            foreach (IObjectHandle handle in mObjectHandles)
            {
                if (handle.HitTest(x, y))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Without a panel there is no coordinate mapping, so Point.Empty is returned.
        /// </summary>
        protected Point GetAnchorPointPosition(AnchorPoint pt)
        {
            if (mPanel != null)
            {
                return mPanel.GetAnchorPointPosition(mMarket, pt);
            }

            return Point.Empty;
        }

        /// <summary>
        /// Maps the time to a fractional index on the chart's time scale, subtracts the point's bar
        /// offset and maps back. Example: index 20 with offset 3 gives the time at index 17.
        /// </summary>
        public DateTime GetAnchorPointTime(AnchorPoint pt)
        {
            float pos = Chart.GetTimeScale().GetTimeIndex(pt.Time);

            pos -= pt.Offset;

            return Chart.GetTimeScale().GetIndexTime(pos);
        }

        protected AnchorPoint GetPositionAnchorPoint(int x, int y)
        {
            if (mPanel != null)
            {
                ChartToolAttribute attr = ChartToolAttribute.GetToolAttribute(Type);

                // The high bit from GetAsyncKeyState is set while the Alt key (Keys.Menu) is down;
                // holding Alt flips both snapping choices below.
                bool reverse = ((User32.GetAsyncKeyState(Keys.Menu) & 0x8000) != 0);

                // Snaps to bar data when the tool always snaps and Alt is up, or when it does not
                // always snap and Alt is down.
                bool snaptodata = (attr.SnapToBar == SnapToBar.Always && !reverse)
                    || (attr.SnapToBar != SnapToBar.Always && reverse);

                // Snaps to the scale when the tool has a scale-snap mode and Alt is up, or when it
                // has none and Alt is down.
                bool snaptoscale = (attr.SnapToScale != SnapToScale.None && !reverse)
                    || (attr.SnapToScale == SnapToScale.None && reverse);

                return GetPositionAnchorPoint(x, y, snaptodata, snaptoscale);
            }
            else
                return new AnchorPoint(DateTime.MinValue, 0, 0);
        }

        protected AnchorPoint GetPositionAnchorPoint(int x, int y, bool snaptodata, bool snaptoscale)
        {
            if (mPanel != null)
            {
                return mPanel.GetMouseAnchorPoint(mMarket, x, y, snaptodata, snaptoscale);
            }
            else
                return new AnchorPoint(DateTime.MinValue, 0, 0);
        }

        protected Point ExtendLineRight(Point startpt, Point endpt, RectangleF rect)
        {
            return ExtendLineRight(new PointF(startpt.X, startpt.Y), new PointF(endpt.X, endpt.Y), rect);
        }

        protected Point ExtendLineRight(Point startpt, Point endpt, Rectangle rect)
        {
            return ExtendLineRight(new PointF(startpt.X, startpt.Y), new PointF(endpt.X, endpt.Y), new RectangleF(rect.X, rect.Y, rect.Width, rect.Height));
        }

        /// <summary>
        /// Projects the line beyond endpt along the slope of startpt to endpt, rounding the result
        /// away from zero. Going right, the run becomes the segment's run plus the distance from
        /// startpt to rect.Right. Example: start (10,10), end (30,20), Right 100 gives a run of 20
        /// + 90 = 110, a rise of 55, and the result (120,65).
        /// </summary>
        protected Point ExtendLineRight(PointF startpt, PointF endpt, RectangleF rect)
        {
            Point res = Point.Empty;

            try
            {
                double deltaY = endpt.Y - startpt.Y;
                double deltaX = endpt.X - startpt.X;

                // With no horizontal run, the end goes to rect.Top when endpt has the smaller y
                // and to rect.Bottom when it has the larger y. Coincident points leave the result
                // at Point.Empty.
                if (deltaX == 0) //vertical line
                {
                    if (startpt.Y > endpt.Y)   // down
                        res = new Point(Convert.ToInt32(Math.Round(startpt.X, MidpointRounding.AwayFromZero)), Convert.ToInt32(Math.Round(rect.Top, MidpointRounding.AwayFromZero)));
                    else if (startpt.Y < endpt.Y) //up
                        res = new Point(Convert.ToInt32(Math.Round(startpt.X, MidpointRounding.AwayFromZero)), Convert.ToInt32(Math.Round(rect.Bottom, MidpointRounding.AwayFromZero)));
                }
                else
                {
                    double angle = Math.Atan(deltaY / deltaX);
                    if (startpt.X < endpt.X) //going right
                        deltaX = deltaX + (rect.Right - startpt.X);
                    else if (startpt.X > endpt.X) //going left
                        deltaX = deltaX - (startpt.X - rect.Left);

                    //y rise = x distance * tangent of slope
                    deltaY = deltaX * Math.Tan(angle);

                    //get ex and ey in rect coordinates
                    res = new Point(Convert.ToInt32(Math.Round(startpt.X + deltaX, MidpointRounding.AwayFromZero)), Convert.ToInt32(Math.Round(startpt.Y + deltaY, MidpointRounding.AwayFromZero)));
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("UserObject.ExtendLine(), Error computing line extension. {0}", ex);
            }

            return res;
        }

        /// <summary>
        /// Swaps the points, so the projection runs beyond startpt instead of endpt.
        /// </summary>
        protected Point ExtendLineLeft(Point startpt, Point endpt, RectangleF rect)
        {
            return ExtendLineRight(endpt, startpt, rect);
        }

        protected Point ExtendLineLeft(Point startpt, Point endpt, Rectangle rect)
        {
            return ExtendLineRight(endpt, startpt, rect);
        }

        protected Point ExtendLineLeft(PointF startpt, PointF endpt, RectangleF rect)
        {
            return ExtendLineRight(endpt, startpt, rect);
        }

        protected Point ExtendLine(Point startpt, Point endpt, int dx)
        {
            PointF pt = ExtendLine(new PointF(startpt.X, startpt.Y), new PointF(endpt.X, endpt.Y), dx);
            return new Point((int)Math.Round(pt.X, 0, MidpointRounding.AwayFromZero), (int)Math.Round(pt.Y, 0, MidpointRounding.AwayFromZero));
        }

        /// <summary>
        /// Lengthens the run by xval pixels along the same slope. Example: start (0,0), end (10,5),
        /// xval 10 gives a run of 20 and the result (20,10). A vertical segment returns endpt
        /// unchanged.
        /// </summary>
        protected PointF ExtendLine(PointF startpt, PointF endpt, int xval)
        {
            double dy = endpt.Y - startpt.Y;
            double dx = endpt.X - startpt.X;

            if (dx == 0)
                return endpt;

            double angle = Math.Atan(dy / dx);
            dx = dx + xval;

            //y rise = x distance * tangent
            dy = dx * Math.Tan(angle);

            //get ex and ey in rect coordinates
            return new PointF(startpt.X + (float)dx, startpt.Y + (float)dy);
        }

        /// <summary>
        /// While placing, the next unlaid point follows the cursor, and every later point is set to
        /// it, so the unfinished part collapses onto the cursor. Once the object is complete, the
        /// move either drags the held handle or shifts the whole object by the offset from the
        /// press.
        /// </summary>
        public virtual void MouseMove(MouseEventArgs e)
        {
            // Handle object creation
            if (!IsComplete)
            {
                AnchorPoint anchPt = GetPositionAnchorPoint(e.X, e.Y);
                Points[PointsLain] = anchPt;

                for (int i = PointsLain + 1; i < mPoints.Length; i++)
                    Points[i] = Points[i - 1];

                return;
            }

            if (mAction == Action.MovingHandle)
                OnMoveHandle(mMovingHandle, new Point(e.X, e.Y), GetPositionAnchorPoint(e.X, e.Y));
            else if (mAction == Action.MovingObject)
            {
                int dx = e.X - mMouseDownPoint.X;
                int dy = e.Y - mMouseDownPoint.Y;
                OnMoveObject(mPointStarts, dx, dy);
            }
        }

        /// <summary>
        /// While placing, a press only repositions the next point and starts no drag. Otherwise
        /// handles are searched from last to first, so the later-registered one wins where handles
        /// overlap; a press off every handle starts a whole-object drag.
        /// </summary>
        public virtual void MouseDown(MouseEventArgs e)
        {
            // Handle object creation
            if (!IsComplete)
            {
                AnchorPoint anchPt = GetPositionAnchorPoint(e.X, e.Y);
                Points[PointsLain] = anchPt;

                for (int i = PointsLain + 1; i < mPoints.Length; i++)
                    Points[i] = Points[i - 1];

                return;
            }

            mMouseDownPoint = new Point(e.X, e.Y);

            for (int i = mObjectHandles.Count - 1; i >= 0; i--)
            {
                IObjectHandle handle = mObjectHandles[i];
                if (handle.HitTest(e.X, e.Y))
                {
                    mMovingHandle = handle;
                    break;
                }
            }

            if (mMovingHandle != null)
                mAction = Action.MovingHandle;
            else
            {
                mAction = Action.MovingObject;
                OnBeginMoveObject();
            }
        }

        /// <summary>
        /// While placing, each release fixes the current point and advances the count, except as
        /// described below. Drag state is reset only after the object is complete; a finished
        /// whole-object drag, with no handle held, calls OnEndMoveObject.
        /// </summary>
        public virtual void MouseUp(MouseEventArgs e)
        {
            // Handle object creation
            if (!IsComplete)
            {
                AnchorPoint anchPt = GetPositionAnchorPoint(e.X, e.Y);

                // With one point laid, a release at the first point's anchor keeps the count at 1;
                // for a two-point tool, advancing here would complete a zero-length object from a
                // plain click.
                if (PointsLain == 1 && anchPt.Equals(Points[0]))
                {
                    // If the point is the same as the start do not advance the point index
                    Points[0] = anchPt;
                    for (int i = 1; i < mPoints.Length; i++)
                        Points[i] = Points[i - 1];
                }
                else
                {
                    Points[PointsLain] = anchPt;
                    for (int i = PointsLain + 1; i < mPoints.Length; i++)
                        Points[i] = Points[i - 1];

                    mPointsLain++;
                }

                if (!IsComplete)
                    return;
            }
            else if (mMovingHandle == null)
                OnEndMoveObject();

            mMouseDownPoint = Point.Empty;
            mMovingHandle = null;
        }

        public void MouseLeave(EventArgs e)
        {
        }

        public void Cancel()
        {
        }

        /// <summary>
        /// Produces text such as "VerticalLine : [p1]", with the type name followed by each point's
        /// own text.
        /// </summary>
        public override string ToString()
        {
            List<string> Points = new List<string>();
            foreach (AnchorPoint apt in mPoints)
                Points.Add(apt.ToString());

            return string.Format("{0} : [{1}]", this.GetType().Name, string.Join(", ", Points.ToArray()));
        }

        protected abstract void OnPaint(PaintArgs p);
    }
}
