/*
 * Lets a handler paint a column header cell. It carries the grid, column, style, Graphics,
 * GraphicsCache and bounds, plus helpers for the background, border, caption, sort arrow and focus
 * highlight. Unlike the other helpers, the border pen is created and disposed on each call rather
 * than taken from the cache. The highlighted flag given at construction is only held privately,
 * and DrawHighlight acts solely on its own argument.
 */
using System;
using DALLEDEX.T4Grid.Util;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Drawing2D;

namespace DALLEDEX.T4Grid
{
    public class CustomDrawHeaderCellEventArgs : EventArgs
    {
        T4Grid mGrid;
        GridColumn mGridColumn;
        Rectangle mBoundingRect;
        Style mStyle;
        Graphics mGraphics;
        GraphicsCache mGC;
        bool mHighlighted;
        bool mHandled;

        internal CustomDrawHeaderCellEventArgs(T4Grid grid, GridColumn col, Rectangle boundingrect, Style style, Graphics g, GraphicsCache gc, bool highlighted)
        {
            mGrid = grid;
            mGridColumn = col;
            mBoundingRect = boundingrect;
            mStyle = style;
            mGraphics = g;
            mGC = gc;
            mHighlighted = highlighted;
        }

        public T4Grid Grid
        {
            get
            {
                return mGrid;
            }
        }

        public GridColumn Column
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

        public void DrawCellBackground()
        {
            Brush bRush = mGC.GetBackgroundBrush(mStyle);
            mGraphics.FillRectangle(bRush, mBoundingRect);
        }

        /// <summary>
        /// The pen uses the grid's ColumnHeaderBorderColor and is disposed when the using block
        /// ends.
        /// </summary>
        public void DrawCellBorder()
        {
            using (Pen pen = new Pen(mGrid.ColumnHeaderBorderColor))
            {
                mGraphics.DrawRectangle(pen, mBoundingRect);
            }
        }

        /// <summary>
        /// By default, draws the column's Caption in the cell's own style.
        /// </summary>
        public void DrawCellContents()
        {
            DrawCellContents(mGridColumn.Caption, this.Style);
        }

        /// <summary>
        /// The caption is laid out inside the bounds shrunk by the given style's margins. The font
        /// falls back on the grid's Font.
        /// </summary>
        public void DrawCellContents(string fmtvalue, Style style)
        {
            Rectangle r = new Rectangle(
                style.MarginLeft + mBoundingRect.X,
                style.MarginTop + mBoundingRect.Y,
                mBoundingRect.Width - (style.MarginLeft + style.MarginRight),
                mBoundingRect.Height - (style.MarginTop + style.MarginBottom));

            Font font = mGC.GetFont(style, mGrid.Font);

            Brush bRush = mGC.GetForegroundBrush(style);

            StringFormat format = mGC.GetStringFormat(style, fmtvalue);

            mGraphics.DrawString(fmtvalue, font, bRush, r, format);
        }

        /// <summary>
        /// Nothing is drawn unless the grid shows sort glyphs and the column is wider than 10
        /// pixels. Any other direction also draws nothing. The arrow is a small filled triangle
        /// near the top-right corner. Descending points down, spanning y+4 to y+7. Ascending points
        /// up, spanning y+8 to y+4. The paths are added to a collection that is disposed when the
        /// using block ends.
        /// </summary>
        public void DrawSortGylph()
        {
            if (mGrid.DisplaySortGlyphs)
            {
                if (mGridColumn.Width > 10) //too small to draw
                {
                    using (DisposableCollection toDispose = new DisposableCollection())
                    {
                        if (mGridColumn.SortDirection == SortDirection.Descending)
                        {
                            GraphicsPath downarrow = new GraphicsPath(); toDispose.Add(downarrow);
                            downarrow.AddLine(mBoundingRect.Right - 10, mBoundingRect.Y + 4, mBoundingRect.Right - 5, mBoundingRect.Y + 4);
                            downarrow.AddLine(mBoundingRect.Right - 5, mBoundingRect.Y + 4, mBoundingRect.Right - 8, mBoundingRect.Y + 7);
                            downarrow.AddLine(mBoundingRect.Right - 8, mBoundingRect.Y + 7, mBoundingRect.Right - 10, mBoundingRect.Y + 4);
                            mGraphics.FillPath(SystemBrushes.ControlDark, downarrow);
                        }
                        else if (mGridColumn.SortDirection == SortDirection.Ascending)
                        {
                            GraphicsPath uparrow = new GraphicsPath(); toDispose.Add(uparrow);
                            uparrow.AddLine(mBoundingRect.Right - 11, mBoundingRect.Y + 8, mBoundingRect.Right - 5, mBoundingRect.Y + 8);
                            uparrow.AddLine(mBoundingRect.Right - 5, mBoundingRect.Y + 8, mBoundingRect.Right - 8, mBoundingRect.Y + 4);
                            uparrow.AddLine(mBoundingRect.Right - 8, mBoundingRect.Y + 4, mBoundingRect.Right - 11, mBoundingRect.Y + 8);
                            mGraphics.FillPath(SystemBrushes.ControlDark, uparrow);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The rectangle moves one pixel right and down while losing one pixel of width and height,
        /// so only the top and left edges are inset. For example, (0,0,100,20) becomes (1,1,99,19),
        /// and the right edge stays at 100.
        /// </summary>
        public void DrawHighlight(bool highlighted)
        {
            if (highlighted)
            {
                Rectangle r = Rectangle.Round(mBoundingRect);
                r.X += 1;
                r.Width -= 1;
                r.Y += 1;
                r.Height -= 1;
                ControlPaint.DrawFocusRectangle(mGraphics, r);
            }
        }

        private bool IsHighlighted
        {
            get
            {
                return mHighlighted;
            }
        }
    }
}
