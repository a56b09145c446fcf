using System;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Chart.Util;


namespace DALLEDEX.T4Chart.UserObjects
{
    /// <summary>
    /// This is an invisible handle: it is hit by being near its line segment and paints nothing.
    /// </summary>
    sealed class ObjectHandleLine : IObjectHandle
    {
        private readonly PointF mPoint1;
        private readonly PointF mPoint2;
        public readonly object HandleId;


        /// <summary>
        /// Constructor
        /// </summary>
        public ObjectHandleLine(PointF pt1, PointF pt2, object id)
        {
            this.mPoint1 = pt1;
            this.mPoint2 = pt2;
            this.HandleId = id;
        }


        /// <summary>
        /// InfoBox uses the integer overload for its box edges.
        /// </summary>
        public ObjectHandleLine(Int32 x1, Int32 y1, Int32 x2, Int32 y2, object id)
            : this(new PointF(x1, y1), new PointF(x2, y2), id)
        {
        }


        public ObjectHandleLine(Point pt1, Point pt2, object id)
            : this(new PointF((float)pt1.X, (float)pt1.Y), new PointF((float)pt2.X, (float)pt2.Y), id)
        {
        }


        public ObjectHandleLine(float x1, float y1, float x2, float y2, object id)
            : this(new PointF(x1, y1), new PointF(x2, y2), id)
        {
        }


        /// <summary>
        /// Performs a hit-test with the object handle.  The hit should only succeed
        /// when the point intersects with the line seg
        /// </summary>
        public bool HitTest(Int32 x, Int32 y)
        {
            // Any point closer than 4px to the segment counts as a hit. The final argument to
            // LinePointDist is passed as true.
            var dist = Geometry.LinePointDist(mPoint1, mPoint2, new PointF(x, y), true);
            return (dist < 4);
        }


        /// <summary>
        /// Gets the handle object id.
        /// </summary>
        public object Id()
        {
            return HandleId;
        }


        /// <summary>
        /// Paints the graphic handle placing it at the given location.
        /// </summary>
        public void PaintHandle(Graphics g, ObjectState state)
        {
            // this is a line handle so do nothing;. 
        }
    }
}
