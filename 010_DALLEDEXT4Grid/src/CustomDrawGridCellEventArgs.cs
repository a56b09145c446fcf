/*
 * Lets a handler paint a grid cell itself. It carries the grid, row, column, formatted text,
 * flags, style, target Graphics, a GraphicsCache and the cell bounds. Its helpers draw the stock
 * background, gridlines and text, so a handler can mix default and custom drawing in any order.
 * Brushes, pens, fonts and string formats come from the GraphicsCache rather than being created
 * here, so this class disposes none of them. Handled is the only writable member.
 */
using System;
using System.Drawing;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid
{
    public class CustomDrawGridCellEventArgs : EventArgs
    {
        T4Grid mGrid = null;
        GridRow mGridRow = null;
        GridColumn mGridColumn = null;
        string mFormattedValue = null;
        CellFlags mCellFlags;
        bool mHasBufferedImage;
        Style mStyle;
        Graphics mGraphics;
        GraphicsCache mGC;
        Rectangle mBoundingRect;
        bool mHandled = false;
        Object mTag;
        bool mIsPrinting;

        /// <summary>
        /// printing is optional and defaults to false, so callers that omit it produce a
        /// non-printing event.
        /// </summary>
        internal CustomDrawGridCellEventArgs(T4Grid grid, GridRow row, GridColumn col, string formattedvalue, CellFlags flags, bool buffered, Style style, Graphics g, GraphicsCache gc, Rectangle boundingrect, Object tag,bool printing = false)
        {
            mGrid = grid;
            mGridRow = row;
            mGridColumn = col;
            mFormattedValue = formattedvalue;
            mCellFlags = flags;
            mHasBufferedImage = buffered;
            mStyle = style;
            mGraphics = g;
            mGC = gc;
            mBoundingRect = boundingrect;
            mTag = tag;
            mIsPrinting = printing;
        }

        public GridRow Row
        {
            get
            {
                return mGridRow;
            }
        }

        public GridColumn Column
        {
            get
            {
                return mGridColumn;
            }
        }

        public string FormattedCellValue
        {
            get
            {
                return mFormattedValue;
            }
        }

        public CellFlags CellFlags
        {
            get
            {
                return mCellFlags;
            }
        }

        public bool IsBuffered
        {
            get
            {
                return mHasBufferedImage;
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

        /// <summary>
        /// This is the bounding rectangle shrunk by the style margins. For example, bounds
        /// (10,20,100,30) with margins left 2, top 3, right 4 and bottom 5 give (12,23,94,22).
        /// There is no clamping, so margins larger than the cell produce a negative width or
        /// height.
        /// </summary>
        public Rectangle ContentRect
        {
            get
            {
                return new Rectangle(mBoundingRect.X + mStyle.MarginLeft, mBoundingRect.Y + mStyle.MarginTop,
                                     mBoundingRect.Width - mStyle.MarginLeft - mStyle.MarginRight, mBoundingRect.Height - mStyle.MarginTop - mStyle.MarginBottom);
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

        public Object Tag
        {
            get
            {
                return mTag;
            }
        }

        public bool IsPrinting {
            get {
                return mIsPrinting;
            }
        }


        /// <summary>
        /// Fills the whole bounding rectangle, including the margins, with the style's background
        /// brush.
        /// </summary>
        public void DrawCellBackground()
        {
            Brush bRush = mGC.GetBackgroundBrush(mStyle);
            mGraphics.FillRectangle(bRush, mBoundingRect);
        }


        /// <summary>
        /// Which lines are drawn follows the grid's GridLines value. Both outlines the full
        /// rectangle. Horizontal draws only the top and bottom edges. Vertical draws only the left
        /// and right edges. Any other value draws nothing.
        /// </summary>
        public void DrawCellBorder()
        {
            Pen pen = mGC.GetPen(mGrid.GridlineColor);

            if (mGrid.GridLines == GridLines.Both)
            {
                mGraphics.DrawRectangle(pen, mBoundingRect.X, mBoundingRect.Y, mBoundingRect.Width, mBoundingRect.Height);
            }
            else if (mGrid.GridLines == GridLines.Horizontal)
            {
                mGraphics.DrawLine(pen, mBoundingRect.Left, mBoundingRect.Top, mBoundingRect.Right, mBoundingRect.Top);
                mGraphics.DrawLine(pen, mBoundingRect.Left, mBoundingRect.Bottom, mBoundingRect.Right, mBoundingRect.Bottom);
            }
            else if (mGrid.GridLines == GridLines.Vertical)
            {
                mGraphics.DrawLine(pen, mBoundingRect.Left, mBoundingRect.Top, mBoundingRect.Left, mBoundingRect.Bottom);
                mGraphics.DrawLine(pen, mBoundingRect.Right, mBoundingRect.Top, mBoundingRect.Right, mBoundingRect.Bottom);
            }
        }

        /// <summary>
        /// Draws the formatted value the grid supplied at construction.
        /// </summary>
        public void DrawCellContents()
        {
            DrawCellContents(mFormattedValue);
        }

        /// <summary>
        /// The text is placed in the margin-shrunk rectangle, the same area ContentRect reports.
        /// The font falls back on the grid's Font through the cache.
        /// </summary>
        public void DrawCellContents(string fmtvalue)
        {
            Rectangle r = new Rectangle(mStyle.MarginLeft + mBoundingRect.X, mStyle.MarginTop + mBoundingRect.Y,
                                 mBoundingRect.Width - (mStyle.MarginLeft + mStyle.MarginRight),
                                 mBoundingRect.Height - (mStyle.MarginTop + mStyle.MarginBottom));

            Font font = mGC.GetFont(mStyle, mGrid.Font);

            Brush bRush = mGC.GetForegroundBrush(mStyle);

            StringFormat format = mGC.GetStringFormat(mStyle, mFormattedValue);

            mGraphics.DrawString(fmtvalue, font, bRush, r, format);
        }

        /// <summary>
        /// Same as the overload above, except that the margins, font, brush and format all come
        /// from the given style instead of the cell's own.
        /// </summary>
        public void DrawCellContents(string fmtvalue, Style style)
        {
            Rectangle r = new Rectangle(style.MarginLeft + mBoundingRect.X, style.MarginTop + mBoundingRect.Y,
                                 mBoundingRect.Width - (style.MarginLeft + style.MarginRight),
                                 mBoundingRect.Height - (style.MarginTop + style.MarginBottom));

            Font font = mGC.GetFont(style, mGrid.Font);

            Brush bRush = mGC.GetForegroundBrush(style);

            StringFormat format = mGC.GetStringFormat(style, mFormattedValue);

            mGraphics.DrawString(fmtvalue, font, bRush, r, format);
        }
    }

}
