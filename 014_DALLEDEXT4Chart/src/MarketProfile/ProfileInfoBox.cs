/*
 * Collects label/value pairs through AddItem. Paint then measures them, sizes a box to the widest
 * label plus the widest value, places it 2 px inside the chosen corner of the bounds, and draws
 * the pairs in two columns. Items can be added between Paint calls, because each Paint measures
 * again from the full list.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace DALLEDEX.T4Chart.MarketProfile
{
    /// <summary>
    /// A box of "label value" lines painted in one corner of a profile's rectangle.
    /// RenderRect is where the last Paint put it (empty before and for Empty).
    /// </summary>
    internal class ProfileInfoBox
    {
        public enum Position
        {
            TopLeft,
            TopRight,
            BottomLeft,
            BottomRight
        }

        /// <summary>
        /// One shared instance; its null font makes Paint return before measuring anything.
        /// </summary>
        public static readonly ProfileInfoBox Empty = new ProfileInfoBox(RectangleF.Empty, Position.TopLeft, null, Color.Empty);

        private readonly RectangleF mBounds;
        private readonly Position mPosition;
        private readonly Font mFont;
        private readonly Color mBackColor;
        /// <summary>
        /// The list keeps insertion order, and labels may repeat; each pair becomes one line.
        /// </summary>
        private readonly List<KeyValuePair<string, string>> mItems = new List<KeyValuePair<string, string>>();

        public ProfileInfoBox(RectangleF bounds, Position position, Font font, Color backcolor)
        {
            mBounds = bounds;
            mPosition = position;
            mFont = font;
            mBackColor = backcolor;
        }

        public RectangleF RenderRect { get; private set; } = RectangleF.Empty;

        public void AddItem(string label, string value)
        {
            mItems.Add(new KeyValuePair<string, string>(label, value));
        }

        public void Paint(Graphics g)
        {
            if (mFont == null || mItems.Count == 0) return;

            float labelWidth = 0, valueWidth = 0, lineHeight = mFont.GetHeight(g);
            foreach (var item in mItems)
            {
                labelWidth = Math.Max(labelWidth, g.MeasureString(item.Key, mFont).Width);
                valueWidth = Math.Max(valueWidth, g.MeasureString(item.Value ?? string.Empty, mFont).Width);
            }
            // The extra 8 px cover the 2 px margins and the 4 px gap between columns: a 40 px
            // label and a 30 px value give 78 px, and three 15 px lines give 3 × 15 + 4 = 49 px.
            float width = labelWidth + valueWidth + 8, height = lineHeight * mItems.Count + 4;
            // Left corners start 2 px right of bounds.Left, and right corners end 2 px left of
            // bounds.Right; the top and bottom corners follow the same rule.
            float x = (mPosition == Position.TopLeft || mPosition == Position.BottomLeft) ? mBounds.Left + 2 : mBounds.Right - width - 2;
            float y = (mPosition == Position.TopLeft || mPosition == Position.TopRight) ? mBounds.Top + 2 : mBounds.Bottom - height - 2;
            RenderRect = new RectangleF(x, y, width, height);

            using (var back = new SolidBrush(mBackColor))
            using (var fore = new SolidBrush(mBackColor.GetBrightness() < 0.5 ? Color.White : Color.Black))
            using (var pen = new Pen(Color.Gray))
            {
                g.FillRectangle(back, RenderRect);
                g.DrawRectangle(pen, x, y, width, height);
                float ly = y + 2;
                foreach (var item in mItems)
                {
                    g.DrawString(item.Key, mFont, fore, x + 2, ly);
                    // Values start 6 px past the box edge plus the widest label, so all values
                    // share one column; a null value is drawn as empty.
                    g.DrawString(item.Value ?? string.Empty, mFont, fore, x + 6 + labelWidth, ly);
                    ly += lineHeight;
                }
            }
        }
    }
}
