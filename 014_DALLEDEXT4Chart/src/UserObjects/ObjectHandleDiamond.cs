/*
 * A square selection handle of configurable size centred on a point, with a hit area one pixel
 * wider on every side. Its id is the value that OnMoveHandle implementations switch on to decide
 * which point to move.
 */
using System;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Chart.Util;


namespace DALLEDEX.T4Chart.UserObjects
{
    class ObjectHandleDiamond : IObjectHandle
    {
        private Point mPosition;
        private Int32 mHandleSize;
        public readonly object HandleId;
        private Color mFillColor = Color.White;


        /// <summary>
        /// Constructs a new object handle.
        /// </summary>
        public ObjectHandleDiamond(Point handlepos, int size, object id)
        {
            mPosition = handlepos;
            mHandleSize = size;
            HandleId = id;
        }


        public ObjectHandleDiamond(Point handlepos, int size, Color color, object id)
        {
            mPosition = handlepos;
            mHandleSize = size;
            mFillColor = color;
            HandleId = id;
        }


        /// <summary>
        /// Gets the position of the handle.
        /// </summary>
        public Point Position
        {
            get { return mPosition; }
        }


        /// <summary>
        /// Performs a hit-test with the object handle returning true if the specified
        /// point falls within the hit area for the object handle.
        /// </summary>
        public bool HitTest(Int32 x, Int32 y)
        {
            // With size 6 the offset is 3, and the hit rectangle runs from X - 4 with width 8.
            // That is one pixel beyond the painted square on every side, since Contains includes
            // the left edge and excludes the right.
            Int32 offset = mHandleSize/2;
            Rectangle rect = new Rectangle(
                mPosition.X - (offset + 1),
                mPosition.Y - (offset + 1),
                mHandleSize + 2, mHandleSize + 2);
            return rect.Contains(x, y);
        }


        /// <summary>
        /// Returns the handle id.
        /// </summary>
        public object Id()
        {
            return HandleId;
        }


        /// <summary>
        /// Paints the object handle.
        /// </summary>
        public void PaintHandle(Graphics g, ObjectState state)
        {
            Int32 offset = mHandleSize/2;
            Rectangle rect = new Rectangle(
                mPosition.X - offset,
                mPosition.Y - offset,
                mHandleSize, mHandleSize);
            // The tracker disposes the brush and pen made for this paint.
            using (DisposableCollection tracker = new DisposableCollection())
            {
                Brush fill;
                // Group-selected objects get a gray fill, so they read differently from a single
                // selection, which uses the stored fill colour (white unless given).
                if (state == ObjectState.GroupSelected)
                {
                    fill = new SolidBrush(Color.Gray);
                }
                else
                {
                    fill = new SolidBrush(mFillColor);
                }
                tracker.Add(fill);
                Pen pen = new Pen(Color.Black);
                tracker.Add(pen);
                g.FillRectangle(fill, rect);
                g.DrawRectangle(pen, rect);
                // A single black pixel marks the exact handle position inside the square.
                g.DrawImageUnscaled(DrawingUtil.BlackPixel,
                                    mPosition.X, mPosition.Y);
            }
        }
    }
}
