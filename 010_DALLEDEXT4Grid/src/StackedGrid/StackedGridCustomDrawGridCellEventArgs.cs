/*
 * Event data for custom-drawing one body cell. It carries the view row and column, the formatted
 * text, the cell flags, the style, the drawing surfaces, the bounds, a caller Tag and whether the
 * pass is for printing. A handler can paint the cell itself or call DrawCellBackground,
 * DrawCellBorder and DrawCellContents to get pieces of the stock rendering, and can set Handled
 * when done.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Grid.StackedGrid
{
    public class StackedGridCustomDrawGridCellEventArgs : EventArgs
    {
        /// <summary>
        /// Read only for Font, GridlineColor and GridLines while drawing.
        /// </summary>
        StackedGridView mGrid;

        internal StackedGridCustomDrawGridCellEventArgs(
                StackedGridView grid,
                StackedGridViewRow row,
                StackedGridColumn col,
                string formattedvalue,
                CellFlags flags,
                Style style,
                Graphics g,
                GraphicsCache gc,
                Rectangle boundingrect,
                object tag,
                bool printing = false)
        {
            mGrid = grid;

            ViewRow = row;
            Column = col;
            FormattedCellValue = formattedvalue;
            CellFlags = flags;
            Style = style;
            Graphics = g;
            GraphicsCache = gc;
            BoundingRect = boundingrect;
            Tag = tag;
            // IsPrinting lets a handler tell a print pass from screen painting; it is false unless
            // the caller passes true.
            IsPrinting = printing;
        }

        public StackedGridViewRow ViewRow
        {
            get;
            private set;
        }

        public StackedGridColumn Column
        {
            get;
            private set;
        }

        public string FormattedCellValue
        {
            get;
            private set;
        }

        /// <summary>
        /// Handed through unchanged for the handler; nothing in this class reads it.
        /// </summary>
        public CellFlags CellFlags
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

        /// <summary>
        /// Whatever object the caller passed in; this class never reads it.
        /// </summary>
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
        /// Paints over the whole BoundingRect and covers anything drawn before it, so it must come
        /// first.
        /// </summary>
        public void DrawCellBackground()
        {
            Brush b = GraphicsCache.GetBackgroundBrush(Style);
            Graphics.FillRectangle(b, BoundingRect);

        }

        /// <summary>
        /// With GridLines.Horizontal and bounds (0,0,80,20), the lines run from (0,0) to (80,0) and
        /// from (0,20) to (80,20). If the cell below starts at y = 20, the two cells share that
        /// pixel row.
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

        public void DrawCellContents()
        {
            DrawCellContents(FormattedCellValue);
        }

        /// <summary>
        /// Margins come from Style; with bounds (0,0,80,20) and every margin 2, the text box is
        /// (2,2,76,16). No clamping is done, so margins wider than the cell give a negative width
        /// or height.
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
        /// Lets a handler restyle only the text, such as its font or colour, while the background
        /// and border stay with Style. The string format lookup still uses FormattedCellValue.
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
