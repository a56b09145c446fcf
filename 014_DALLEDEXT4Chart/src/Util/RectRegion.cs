/*
 * Rectangular hit-test region in integer coordinates carrying a value and tag, accepting points
 * within a fixed 4-pixel border around the rectangle, plus event arguments holding one boolean
 * state.
 */
using System;
using System.Drawing;

namespace DALLEDEX.T4Chart.Util
{
    internal class RectRegion<T, R>: IObjectRegion<T, R>
    {
        public readonly Rectangle Rect;
        private readonly T mValue;
        private readonly R mTag;

        public RectRegion(Rectangle rect, T value, R tag)
        {
            Rect = rect;
            mValue = value;
            mTag = tag;
        }

        public RectRegion(int x, int y, int sz, T value, R tag)
        {
            // Integer division halves sz: sz 5 at (10, 10) gives X = Y = 8, covering pixels 8 to
            // 12 and centred on 10.
            var a = sz / 2;
            Rect = new Rectangle(x - a, y - a, sz, sz);
            mValue = value;
            mTag = tag;
        }

        public RectRegion(int x1, int y1, int x2, int y2, T value, R tag)
        {
            Rect = new Rectangle(x1, y1, x2, y2);
            mValue = value;
            mTag = tag;
        }

        public bool HitTest(int x, int y)
        {
            int margin = 4;
            // Contains includes the left and top edges but excludes the right and bottom, so Rect
            // (10, 10, 20, 20) grows to (6, 6, 28, 28) and accepts x from 6 to 33.
            Rectangle rect = new Rectangle()
            {
                X = (Rect.X - margin),
                Y = (Rect.Y - margin),
                Width = (Rect.Width + 2 * margin),
                Height = (Rect.Height + 2 * margin)

            };
            return rect.Contains(new Point(x, y));
        }

        public T Value { get { return mValue; } }
        public R Tag { get { return mTag; } }
    }

    internal class ToggleEventArgs : EventArgs
    {
        public readonly bool State;
        public ToggleEventArgs(bool state)
        {
            State = state;
        }
    }
}
