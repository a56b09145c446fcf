/*
 * Event data for custom-drawing a row that has a level and formatted text but no row or column
 * object. It carries the style, the drawing surfaces, the bounds, a caller Tag and a printing
 * flag. The handler can paint on its own or call the draw helpers for background, grid lines and
 * text, which reuse brushes, pens and fonts from the GraphicsCache, and can then set Handled.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.StackedGrid
{
    public class StackedGridCustomDrawEmptyRowEventArgs : EventArgs
    {
        /// <summary>
        /// Kept only to read the grid's Font, GridlineColor and GridLines while drawing; it is not
        /// exposed.
        /// </summary>
        StackedGridView mGrid;

        internal StackedGridCustomDrawEmptyRowEventArgs(
                StackedGridView grid,
                int level,
                string formattedvalue,
                Style style,
                Graphics g,
                GraphicsCache gc,
                Rectangle boundingrect,
                object tag,
                bool printing = false)
        {
            mGrid = grid;

            Level = level;
            FormattedCellValue = formattedvalue;
            Style = style;
            Graphics = g;
            GraphicsCache = gc;
            BoundingRect = boundingrect;
            Tag = tag;
            // printing defaults to false, so callers painting to the screen can leave it out.
            IsPrinting = printing;
        }

        public int Level
        {
            get;
            private set;
        }

        public string FormattedCellValue
        {
            get;
            private set;
        }

        public Graphics Graphics
        {
            get;
            private set;
        }

        public GraphicsCache GraphicsCache
        {
            get;
            private set;
        }

        public Style Style
        {
            get;
            private set;
        }

        public Rectangle BoundingRect
        {
            get;
            private set;
        }

        public bool Handled
        {
            get;
            set;
        }

        public object Tag
        {
            get;
            private set;
        }

        public bool IsPrinting
        {
            get;
            private set;
        }

        /// <summary>
        /// Fills the full bounds, margins included, so call it before the border and the text.
        /// </summary>
        public void DrawCellBackground()
        {
            Brush b = GraphicsCache.GetBackgroundBrush(Style);
            Graphics.FillRectangle(b, BoundingRect);

        }

        /// <summary>
        /// Borders follow the grid's GridLines setting. Both outlines the rectangle, Horizontal
        /// draws only the top and bottom edges, Vertical only the left and right, and any other
        /// value draws nothing. The pen comes from GraphicsCache by GridlineColor and is not
        /// disposed here.
        /// </summary>
        public void DrawCellBorder()
        {
            Pen p = GraphicsCache.GetPen(mGrid.GridlineColor);
            if (mGrid.GridLines == GridLines.Both)
            {
                Graphics.DrawRectangle(p, BoundingRect.X, BoundingRect.Y, BoundingRect.Width, BoundingRect.Height);
            }
            else if (mGrid.GridLines == GridLines.Horizontal)
            {
                Graphics.DrawLine(p, this.BoundingRect.Left, this.BoundingRect.Top, this.BoundingRect.Right, this.BoundingRect.Top);
                Graphics.DrawLine(p, this.BoundingRect.Left, this.BoundingRect.Bottom, this.BoundingRect.Right, this.BoundingRect.Bottom);
            }
            else if (mGrid.GridLines == GridLines.Vertical)
            {
                Graphics.DrawLine(p, this.BoundingRect.Left, this.BoundingRect.Top, this.BoundingRect.Left, this.BoundingRect.Bottom);
                Graphics.DrawLine(p, this.BoundingRect.Right, this.BoundingRect.Top, this.BoundingRect.Right, this.BoundingRect.Bottom);
            }

        }

        /// <summary>
        /// Draws FormattedCellValue with the event's Style.
        /// </summary>
        public void DrawCellContents()
        {
            DrawCellContents(FormattedCellValue);
        }

        /// <summary>
        /// Lets the handler draw different text in the default Style. The StringFormat is still
        /// looked up for FormattedCellValue, not for fmtvalue.
        /// </summary>
        public void DrawCellContents(string fmtvalue)
        {
            Rectangle cntRect = new Rectangle(
                    Style.MarginLeft + BoundingRect.X,
                    Style.MarginTop + BoundingRect.Y,
                    BoundingRect.Width - (Style.MarginLeft + Style.MarginRight),
                    BoundingRect.Height - (Style.MarginTop + Style.MarginBottom)
                    );

            Font f = GraphicsCache.GetFont(Style, mGrid.Font);
            Brush b = GraphicsCache.GetForegroundBrush(Style);
            StringFormat fmt = GraphicsCache.GetStringFormat(Style, FormattedCellValue);

            Graphics.DrawString(fmtvalue, f, b, cntRect, fmt);
        }

        /// <summary>
        /// Same layout as the one-argument overload, but margins, font, brush and string format all
        /// come from the given style. The Style property itself is not changed.
        /// </summary>
        public void DrawCellContents(string fmtvalue, Style style)
        {

            Rectangle cntRect = new Rectangle(
                    style.MarginLeft + BoundingRect.X,
                    style.MarginTop + BoundingRect.Y,
                    BoundingRect.Width - (style.MarginLeft + style.MarginRight),
                    BoundingRect.Height - (style.MarginTop + style.MarginBottom)
                    );

            Font f = GraphicsCache.GetFont(style, mGrid.Font);
            Brush b = GraphicsCache.GetForegroundBrush(style);
            StringFormat fmt = GraphicsCache.GetStringFormat(style, FormattedCellValue);
            Graphics.DrawString(fmtvalue, f, b, cntRect, fmt);

        }
        
    }
}
