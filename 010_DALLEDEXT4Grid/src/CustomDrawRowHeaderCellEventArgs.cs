/*
 * Lets a handler paint a row header cell: its background, its border, and content made of optional
 * drag-handle bars and a selection triangle. It holds the raw IDataRow and builds a GridRow
 * wrapper only when Row is first read, then reuses it. The selected and draggable flags are fixed
 * at construction and decide both what DrawCellContents draws and where the triangle sits.
 */
using System;
using DALLEDEX.T4Grid.GridData;
using System.Drawing;
using DALLEDEX.T4Grid.Util;
using System.Drawing.Drawing2D;

namespace DALLEDEX.T4Grid
{
    public class CustomDrawRowHeaderCellEventArgs : EventArgs
    {
        readonly T4Grid mGrid;
        readonly IDataRow mRow;
        readonly Rectangle mBoundingRect;
        readonly Style mStyle;
        readonly Graphics mGraphics;
        readonly GraphicsCache mGC;
        private readonly bool mSelected,mDragable;
        bool mHandled;
        GridRow mGridRow;

        internal CustomDrawRowHeaderCellEventArgs(T4Grid grid, IDataRow row, Rectangle boundingrect, Style style, Graphics g, GraphicsCache gc,bool selected,bool dragable)
        {
            mGrid = grid;
            mRow = row;
            mBoundingRect = boundingrect;
            mStyle = style;
            mGraphics = g;
            mGC = gc;
            mSelected = selected;
            mDragable = dragable;
        }

        public T4Grid Grid
        {
            get
            {
                return mGrid;
            }
        }

        /// <summary>
        /// A new wrapper is created on first access and cached, so later reads return the same
        /// instance.
        /// </summary>
        public GridRow Row
        {
            get { 
                if (mGridRow == null){
                    mGridRow = new GridRow(mGrid, mRow);
                }
                return mGridRow; 
            }
        }

        public Graphics Graphics
        {
            get
            {
                return mGraphics;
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

        bool IsRowSelected {
            get {
                return mSelected;
            }
        }

        bool IsRowDragable {
            get {
                return mDragable;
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

        public void DrawCellBackground() {
            mGraphics.FillRectangle(mGC.GetBrush(mStyle.BackColor), mBoundingRect);
        }

        public void DrawCellBorder() {
            mGraphics.DrawRectangle(mGC.GetPen(mGrid.ColumnHeaderBorderColor), mBoundingRect);
        }

        /// <summary>
        /// Drag bars appear when a row exists and either the row is draggable or dragHandle is
        /// true. The triangle appears only when the row is selected and dragHandle is false, so
        /// passing true draws the bars alone.
        /// </summary>
        public void DrawCellContents(bool dragHandle = false) {
            //draw drag glyph
            if (mRow != null && (mDragable || dragHandle)) {
                 DrawDragHandles();
            }
            //we're selected, draw glyph
            if (mSelected && !dragHandle) {
                 DrawSelectionGlyph();
            }
            
        }

        /// <summary>
        /// Without drag bars, the triangle fits the smaller side minus 8 and is centred. With them,
        /// it uses the full height minus 8 and sits 12 pixels in to clear the bars. An even height
        /// is made odd, and the width is half of that rounded up. For example, a 20×20 cell that is
        /// not draggable gives height 12, then 11, and width 6, placed at Left+7, Top+4.
        /// </summary>
        void DrawSelectionGlyph() {
            int height = 0;
            if (!mDragable) {
                height = Math.Min(mBoundingRect.Height, mBoundingRect.Width) - 8;
            } else {
                height = mBoundingRect.Height - 8;
            }
            
            height -= (height % 2 == 0) ? 1 : 0;

            int width = (int)(height + 1) / 2;

            Rectangle r = Rectangle.Empty;
            if (!mDragable) {
                r = new Rectangle(mBoundingRect.Left + (mBoundingRect.Width - width) / 2, mBoundingRect.Top + (mBoundingRect.Height - height) / 2,width,height);
            } else {
                r = new Rectangle(mBoundingRect.Left + 12, mBoundingRect.Top + (mBoundingRect.Height - height) / 2+1,width,height);
            }
            
            GraphicsPath triangle = new GraphicsPath();
            // The path is handed to the GraphicsCache instead of being disposed locally.
            mGC.AddItem(triangle);

            triangle.AddLine(r.Left, r.Top-1, r.Right, r.Top+(r.Bottom - r.Top)/2);
            triangle.AddLine(r.Right, r.Top + (r.Bottom-r.Top) /2, r.Left, r.Bottom);
            triangle.AddLine(r.Left, r.Bottom, r.Left, r.Top - 1);


            mGraphics.FillPath(SystemBrushes.ControlDark, triangle);

            mGraphics.DrawPath(SystemPens.ControlDarkDark, triangle);

            // A white line over the lower edge, from the tip to the bottom-left, gives that side a
            // light bevel.
            mGraphics.DrawLine(Pens.White, r.Right, r.Top + (r.Bottom - r.Top) / 2, r.Left, r.Bottom);
        }

        /// <summary>
        /// Draws two dark-and-white line pairs at x 4–5 and 8–9. They are vertically centred, with
        /// 4 pixels clear above and below.
        /// </summary>
        void DrawDragHandles() {
            int height = mBoundingRect.Height - 8;
            int y = mBoundingRect.Top + (mBoundingRect.Height - height) / 2;
            mGraphics.DrawLine(Pens.DarkGray, 4, y, 4, y + height);
            mGraphics.DrawLine(Pens.White, 5, y, 5, y + height);
            mGraphics.DrawLine(Pens.DarkGray, 8, y, 8, y + height);
            mGraphics.DrawLine(Pens.White, 9, y, 9, y + height);
        }
    }
}
