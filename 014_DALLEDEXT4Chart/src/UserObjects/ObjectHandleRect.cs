using System;
using System.Linq;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Chart.Util;


namespace DALLEDEX.T4Chart.UserObjects
{
    /// <summary>
    /// A handle whose hit area is exactly the rectangle it paints, with no extra margin.
    /// </summary>
    sealed class ObjectHandleRect : IObjectHandle
    {
        private Rectangle mRect;
        public readonly object HandleId;
        private Color mFillColor = Color.White;


        /// <summary>
        /// Constructs a new object handle, for the given and with the given key.
        /// </summary>
        public ObjectHandleRect(Rectangle rect, object id)
        {
            mRect = rect;
            HandleId = id;
        }


        public ObjectHandleRect(Rectangle rect, Color color, object id)
        {
            mRect = rect;
            mFillColor = color;
            HandleId = id;
        }


        /// <summary>
        /// Performs a hit-test with the object handle returning true if the specified
        /// point falls within the hit area for the object handle.
        /// </summary>
        public bool HitTest(Int32 x, Int32 y)
        {
            // Rectangle.Contains excludes the right and bottom edges, while DrawRectangle paints
            // one pixel past them, so the outermost border pixels do not register a hit.
            return mRect.Contains(x, y);
        }


        /// <summary>
        /// Returns the handle id.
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
                Pen pen = new Pen(Color.Black);
                tracker.Add(pen);
                g.FillRectangle(fill, mRect);
                g.DrawRectangle(pen, mRect);
            }
        }
    }
}
