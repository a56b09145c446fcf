/*
 * Event data handed to a handler that custom-draws one column header cell. It carries the grid,
 * the column, the cell bounds, a Style, the Graphics surface and a GraphicsCache. Its helper
 * methods redraw pieces of the stock header separately: background, border, caption text, sort
 * glyph and focus highlight. A handler can therefore mix its own painting with parts of the
 * default look and then set Handled.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;

using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.StackedGrid
{
    public class StackedGridCustomDrawColumnHeaderCellEventArgs : EventArgs
    {
        StackedGridView mGrid;
        StackedGridColumn mGridColumn;
        Rectangle mBoundingRect;
        Style mStyle;
        Graphics mGraphics;
        GraphicsCache mGC;
        bool mHighlighted;
        bool mHandled;

        internal StackedGridCustomDrawColumnHeaderCellEventArgs(
                StackedGridView grid,
                StackedGridColumn col,
                Rectangle boundingrect,
                Style style,
                Graphics g,
                GraphicsCache gc,
                bool highlighted)
        {
            mGrid = grid;
            mGridColumn = col;
            mBoundingRect = boundingrect;
            mStyle = style;
            mGraphics = g;
            mGC = gc;
            mHighlighted = highlighted;
        }

        public StackedGridView Grid
        {
            get
            {
                return mGrid;
            }
        }

        public StackedGridColumn Column
        {
            get
            {
                return mGridColumn;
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
        /// Fills the whole bounding rectangle, margins included, with the background brush the
        /// cache returns for mStyle. The brush is not disposed here.
        /// </summary>
        public void DrawCellBackground()
        {
            Brush b = mGC.GetBackgroundBrush(mStyle);
            mGraphics.FillRectangle(b, mBoundingRect);

        }

        /// <summary>
        /// Unlike the body-cell border helpers, this builds its own pen from the grid's
        /// ColumnHeaderBorderColor and disposes it after one draw. It always outlines all four
        /// sides, whatever the grid line setting. GDI+ DrawRectangle spans Width + 1 pixels, so the
        /// right and bottom lines fall on the pixel just past the cell.
        /// </summary>
        public void DrawCellBorder()
        {
            using (Pen p = new Pen(mGrid.ColumnHeaderBorderColor))
            {
                mGraphics.DrawRectangle(p, mBoundingRect);
            }
            
        }

        /// <summary>
        /// Draws the column's Caption with the event's own Style. Use the two-argument overload to
        /// draw other text or to use another style.
        /// </summary>
        public void DrawCellContents()
        {
            DrawCellContents( mGridColumn.Caption, Style);
        }

        /// <summary>
        /// Shrinks the bounds by the style's four margins before drawing. For example, bounds
        /// (10,20,100,30) with margins left 2, top 1, right 3 and bottom 1 give a text rectangle of
        /// (12,21,95,28). The grid's Font is passed to GetFont along with the style, and the string
        /// format is looked up for both the style and the text itself.
        /// </summary>
        public void DrawCellContents(string fmtvalue, Style style)
        {
            Rectangle cntRect = new Rectangle(
                    style.MarginLeft + mBoundingRect.X,
                    style.MarginTop + mBoundingRect.Y,
                    mBoundingRect.Width - (style.MarginLeft + style.MarginRight),
                    mBoundingRect.Height - (style.MarginTop + style.MarginBottom)
                    );

            Font f = mGC.GetFont(style, mGrid.Font);
            Brush b = mGC.GetForegroundBrush(style);
            StringFormat fmt = mGC.GetStringFormat(style, fmtvalue);

            mGraphics.DrawString(fmtvalue, f, b, cntRect, fmt);

        }

        /// <summary>
        /// Draws a small filled triangle in the top-right corner of the header, pointing down for
        /// Descending and up for Ascending; any other direction draws nothing. Nothing is drawn
        /// when the grid turns sort glyphs off or the column is 10 pixels wide or less, since the
        /// glyph reaches 11 pixels in from the right edge.
        /// </summary>
        public void DrawSortGylph()
        {
            if (mGrid.DisplaySortGlyphs && mGridColumn.Width > 10)
            {
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    if (mGridColumn.SortDirection == SortDirection.Descending)
                    {
                        var p = new GraphicsPath();
                        // Adding the path to the collection ties its lifetime to the using block,
                        // which disposes the collection after the fill.
                        disposables.Add(p);
                        // With Right = 100 and Y = 0 the points are (90,4), (95,4) and (92,7).
                        // That gives a flat top edge with the apex below, a downward triangle.
                        p.AddLine(mBoundingRect.Right - 10, mBoundingRect.Y + 4, mBoundingRect.Right - 5, mBoundingRect.Y + 4);
                        p.AddLine(mBoundingRect.Right - 5, mBoundingRect.Y + 4, mBoundingRect.Right - 8, mBoundingRect.Y + 7);
                        p.AddLine(mBoundingRect.Right - 8, mBoundingRect.Y + 7, mBoundingRect.Right - 10, mBoundingRect.Y + 4);
                        mGraphics.FillPath(SystemBrushes.ControlDark, p);
                    }
                    else if (mGridColumn.SortDirection == SortDirection.Ascending)
                    {
                        var p = new GraphicsPath();
                        disposables.Add(p);
                        // With Right = 100 and Y = 0 the points are (89,8), (95,8) and (92,4).
                        // That gives a flat base with the apex above, an upward triangle.
                        p.AddLine(mBoundingRect.Right - 11, mBoundingRect.Y + 8, mBoundingRect.Right - 5, mBoundingRect.Y + 8);
                        p.AddLine(mBoundingRect.Right - 5, mBoundingRect.Y + 8, mBoundingRect.Right - 8, mBoundingRect.Y + 4);
                        p.AddLine(mBoundingRect.Right - 8, mBoundingRect.Y + 4, mBoundingRect.Right - 11, mBoundingRect.Y + 8);
                        mGraphics.FillPath(SystemBrushes.ControlDark, p);
                    }

                }
            }
        }

        /// <summary>
        /// Draws only when the argument is true. The highlighted value given to the constructor is
        /// not read here, so the caller passes it in.
        /// </summary>
        public void DrawHighlight(bool highlighted)
        {
            if (highlighted)
            {
                // Moves the left and top edges in by one pixel and keeps the right and bottom
                // edges where they were. For example, (0,0,50,20) becomes (1,1,49,19) before
                // ControlPaint draws the dotted focus rectangle.
                Rectangle r = Rectangle.Round(mBoundingRect);
                r.X += 1;
                r.Width -= 1;
                r.Y += 1;
                r.Height -= 1;
                ControlPaint.DrawFocusRectangle(mGraphics, r);
            }
        }

        bool IsHighlighted
        {
            get
            {
                return mHighlighted;
            }
        }
    }
}
