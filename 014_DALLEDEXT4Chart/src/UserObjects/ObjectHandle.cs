using System;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Chart.Util;


namespace DALLEDEX.T4Chart.UserObjects
{
    class ObjectHandle : IObjectHandle
    {
        /// <summary>
        /// This is the painted diameter in pixels. The hit area is 2px larger, and each side
        /// extends HandleSize/2 + 1 from the centre.
        /// </summary>
        private const Int32 HandleSize = 6;
        private Point mPosition;
        public readonly object HandleId;
        private Color mFillColor = Color.White;


        /// <summary>
        /// Constructs a new object handle.
        /// </summary>
        public ObjectHandle(Point handlepos, object id)
        {
            mPosition = handlepos;
            HandleId = id;
        }


        public ObjectHandle(Point handlepos, Color color, object id)
        {
            mPosition = handlepos;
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
            // The hit box is 8x8 centred on the position, one pixel wider on each side than the
            // painted circle, so the handle is easier to grab.
            var rect = new Rectangle(
                mPosition.X - (HandleSize/2 + 1),
                mPosition.Y - (HandleSize/2 + 1),
                HandleSize + 2, HandleSize + 2);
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
            var rect = new Rectangle(
                mPosition.X - (HandleSize/2),
                mPosition.Y - (HandleSize/2),
                HandleSize, HandleSize);
            using (var tracker = new DisposableCollection())
            {
                Brush fill;
                // Group selection always paints gray, overriding the fill colour passed in.
                if (state == ObjectState.GroupSelected)
                {
                    fill = new SolidBrush(Color.Gray);
                }
                else
                {
                    fill = new SolidBrush(mFillColor);
                }
                tracker.Add(fill);
                var pen = new Pen(Color.Black);
                tracker.Add(pen);
                g.FillEllipse(fill, rect);
                g.DrawEllipse(pen, rect);
                // A single pixel marks the exact anchor position at the centre of the handle.
                g.DrawImageUnscaled(DrawingUtil.BlackPixel,
                                    mPosition.X, mPosition.Y);
            }
        }
    }
}
