/*
 * Lets a handler paint a group row itself, with helpers for the stock parts. The base class, built
 * from the data manager, row and group level, supplies group state such as GroupCollapsed. This
 * class adds the formatted group text, style, Graphics, GraphicsCache and four rectangles: the
 * whole row, the expand/collapse area, the text area and the indent margin. Pens and brushes for
 * the background come from the cache, while the glyph uses the stock system pens and brushes.
 * Handled is the only writable member.
 */
using DALLEDEX.T4Grid.GridData;
using System.Drawing;
using DALLEDEX.T4Grid.Util;
using System.Drawing.Drawing2D;

namespace DALLEDEX.T4Grid
{
    public class CustomDrawGroupRowEventArgs : GroupRowEventArgsBase
    {
        T4Grid mGrid;
        string mFormattedValue;
        bool mHandled;
        Style mStyle;
        Graphics mGraphics;
        GraphicsCache mGC;
        Rectangle mBoundingRect;
        Rectangle mCollapseRect;
        Rectangle mTextRect;
        Rectangle mIndentMarginRect;
        bool mPrinting;

        /// <summary>
        /// This form leaves mPrinting false. The overload below differs only in setting it.
        /// </summary>
        internal CustomDrawGroupRowEventArgs(T4Grid grid, DataManager mgr, GridRow row, int level,
                                             string formattedvalue, Style style, Graphics g, GraphicsCache gc,
                                             Rectangle boundingrect, Rectangle collapserect, Rectangle textrect, Rectangle marginrect) : base(mgr, row, level)
        {
            mGrid = grid;
            mFormattedValue = formattedvalue;
            mStyle = style;
            mGraphics = g;
            mGC = gc;
            mBoundingRect = boundingrect;
            mCollapseRect = collapserect;
            mTextRect = textrect;
            mIndentMarginRect = marginrect;
        }
        internal CustomDrawGroupRowEventArgs(T4Grid grid, DataManager mgr, GridRow row, int level,
                                            string formattedvalue, Style style, Graphics g, GraphicsCache gc,
                                            Rectangle boundingrect, Rectangle collapserect, Rectangle textrect, Rectangle marginrect,bool printing) : base(mgr, row, level) {
            mGrid = grid;
            mFormattedValue = formattedvalue;
            mStyle = style;
            mGraphics = g;
            mGC = gc;
            mBoundingRect = boundingrect;
            mCollapseRect = collapserect;
            mTextRect = textrect;
            mIndentMarginRect = marginrect;
            mPrinting = printing;
        }

        public string FormattedGroupRowValue
        {
            get
            {
                return mFormattedValue;
            }
        }

        public Graphics Graphics
        {
            get
            {
                return mGraphics;
            }
        }

        public GraphicsCache GraphicsCache
        {
            get
            {
                return mGC;
            }
        }

        public Style Style
        {
            get
            {
                return mStyle;
            }
        }

        public Rectangle BoundingRect
        {
            get
            {
                return mBoundingRect;
            }
        }

        public Rectangle CollapseAreaRect
        {
            get
            {
                return mCollapseRect;
            }
        }

        public Rectangle GroupTextRect
        {
            get
            {
                return mTextRect;
            }
        }

        public Rectangle IndentMarginRect
        {
            get
            {
                return mIndentMarginRect;
            }
        }

        public bool Handled
        {
            get
            {
                return mHandled;
            }
            set
            {
                mHandled = value;
            }
        }

        /// <summary>
        /// Fills and outlines the whole row first. Only when the grid's IndentGroups is true is the
        /// indent margin also filled, with a single separating line drawn down its left edge.
        /// </summary>
        public void DrawGroupRowBackgroundAndBorders()
        {
            Pen pen = mGC.GetPen(mGrid.GridlineColor);
            Brush bg = mGC.GetBackgroundBrush(mStyle);

            mGraphics.FillRectangle(bg, mBoundingRect.X, mBoundingRect.Y, mBoundingRect.Width, mBoundingRect.Height);
            mGraphics.DrawRectangle(pen, mBoundingRect.X, mBoundingRect.Y, mBoundingRect.Width, mBoundingRect.Height);

            if (mGrid.IndentGroups)
            {
                mGraphics.FillRectangle(bg, mIndentMarginRect.X, mIndentMarginRect.Y, mIndentMarginRect.Width, mIndentMarginRect.Height);
                mGraphics.DrawLine(pen, mIndentMarginRect.Left, mIndentMarginRect.Top, mIndentMarginRect.Left, mIndentMarginRect.Bottom);
            }
        }

        public void DrawGroupRowText()
        {
            // save graphics state
            GraphicsState state = mGraphics.Save();

            // set clipping region
            Rectangle textrect = mTextRect;
            // Intersect keeps any clip the caller already set while also stopping long group text
            // from painting outside the text area. Restore afterwards brings back the caller's
            // clip.
            mGraphics.SetClip(textrect, CombineMode.Intersect);

            // draw the group row text
            Font font = mGC.GetFont(mStyle, mGrid.Font);
            Brush bRush = mGC.GetForegroundBrush(mStyle);
            StringFormat format = mGC.GetStringFormat(mStyle, mFormattedValue);
            mGraphics.DrawString(mFormattedValue, font, bRush, textrect, format);

            // restore state
            mGraphics.Restore(state);
        }

        /// <summary>
        /// The glyph is a fixed 8×8 square at the collapse area's top-left, shifted right and down
        /// by the same amount so it is vertically centred. For example, a collapse area 20 high
        /// gives adjust = 10 - 4 = 6, placing the glyph at (Left+6, Top+6). The horizontal shift
        /// also uses the height.
        /// </summary>
        public void DrawExpandCollapseGlyph()
        {
            Brush innerBrush = Brushes.White;
            Pen outer = SystemPens.ControlDarkDark;
            Pen innerpen = Pens.Black;

            Rectangle glyphrect = new Rectangle(mCollapseRect.Left, mCollapseRect.Top, 8, 8);
            int adjust = (mCollapseRect.Height / 2) - (glyphrect.Height / 2);
            glyphrect.Offset(adjust, adjust);

            mGraphics.FillRectangle(innerBrush, glyphrect);
            mGraphics.DrawRectangle(outer, glyphrect);
            // The horizontal bar is always drawn, four pixels down and from 2 to 6 across. Adding
            // the vertical bar when the group is collapsed turns the minus into a plus.
            mGraphics.DrawLine(innerpen, glyphrect.Left + 2, glyphrect.Top + 4, glyphrect.Right - 2, glyphrect.Top + 4);

            if (this.GroupCollapsed)
            {
                mGraphics.DrawLine(innerpen, glyphrect.Left + 4, glyphrect.Top + 2, glyphrect.Left + 4, glyphrect.Bottom - 2);
            }
        }

        public bool IsPrinting {
            get {
                return mPrinting;
            }
        }
    }
}
