/*
 * Base for one cell of a matrix: it knows its row and column, spans, style and borders, and paints
 * itself. The grid's hooks let it adjust style, text and best-fit sizes. OnCustomPaint draws
 * background and contents through the event args, then PaintCellBorders draws each side either in
 * the back color or with the side's own border pen. Subclasses supply Text and call
 * OnItemContentsChanged so that GetContentsChanged reports the change.
 */
using System;
using System.Drawing;

using DALLEDEX.T4Grid;

using Drawing = System.Drawing;
using Drawing2D = System.Drawing.Drawing2D;

namespace DALLEDEX.T4Grid.Matrix
{
	public abstract class CellItem
	{
		private readonly int mRow;
		private readonly int mColumn;

		public CellItem(int row, int col)
		{
			mRow = row;
			mColumn = col;
		}

		public CellItem(int row, int col, Style style)
		{
			mRow = row;
			mColumn = col;
			// mStyle is already created by its field initializer when this body runs, so the given
			// style is merged into the cell's own Style and the caller's object is not kept as
			// mStyle.
			this.mStyle.Merge(style);
		}

		public event EventHandler Updated;
		public int Row => mRow;
		public int Column => mColumn;

		private int mRowSpan = 1;
		public int RowSpan
		{
			get { return mRowSpan; }
			set { mRowSpan = value; }
		}

		private int mColSpan = 1;
		public int ColumnSpan
		{
			get { return mColSpan; }
			set { mColSpan = value; }
		}

		private Style mStyle = new Style();
		public Style Style
		{
			get { return mStyle; }
		}

		private Borders mBorders = new Borders();
		public Borders Borders
		{
			get { return mBorders; }
		}

		/// <summary>
		/// Starts true so the first call reports the cell as changed.
		/// </summary>
		private bool mContentsChanged = true;
		public bool GetContentsChanged(bool reset)
		{
			// The flag is read before the optional reset, so a call with reset true still returns
			// a pending change once.
			bool changed = mContentsChanged;
			if (reset) mContentsChanged = false;
			return changed;
		}

		public override string ToString()
		{
			return Text;
		}

		public virtual string Text => "";

		// called before an item is drawn, so it can customize its visual style
		public virtual void OnCustomizeDisplayStyle(T4Grid grid, CustomCellStyleEventArgs e)
		{
			// Merges this cell's own style into the display style carried by the event args.
			e.Style.Merge(mStyle);
		}

		// called before the contents of an item is drawn, so it can customize the text used for display
		public virtual void OnCustomizeDisplayText(T4Grid grid, CustomFormatTextEventArgs e)
		{
		}

		public virtual void OnCustomBestFitColumn(T4Grid grid, CustomBestFitColumnWidthEventArgs e)
		{
		}

		public virtual void OnCustomBestFitRow(T4Grid grid, CustomBestFitRowHeightEventArgs e)
		{
		}

		public virtual void OnCustomPaint(T4Grid grid, CustomDrawGridCellEventArgs e)
		{
			e.DrawCellBackground();
			e.DrawCellContents();

			// The bottom side is drawn here only when it has its own border; otherwise the cell
			// below paints that edge as its own top border.
			BorderSide sides = BorderSide.Left | BorderSide.Right | BorderSide.Top;
			if (!mBorders.Bottom.IsEmpty)
				sides = sides | BorderSide.Bottom;
			PaintCellBorders(e.Graphics, e.BoundingRect, e.Style.BackColor, sides);
			e.Handled = true;
		}

		public virtual void OnUpdated()
		{
			if (Updated != null)
			{
				try
				{
					// A handler that throws is traced and the exception does not reach the caller
					// of OnUpdated.
					Updated(this, EventArgs.Empty);
				}
				catch (Exception e)
				{
					Tracing.ErrorTrace("CellItem.OnUpdated(), Event handler raised an unhandled exception: {0}", e);
				}
			}
		}

		protected void OnItemContentsChanged()
		{
			mContentsChanged = true;
		}

		protected void PaintCellBorders(Graphics g, Rectangle boundRect, Color backcolor, BorderSide side)
		{
			try
			{
				// Sides requested in side that have no border of their own are drawn first with a
				// 1-pixel pen in the cell's back color.
				using (Pen pen = new Pen(backcolor, 1.0F))
				{
					if (side.Contains(BorderSide.Left) && mBorders.Left.IsEmpty)
						g.DrawLine(pen, boundRect.Left, boundRect.Top, boundRect.Left, boundRect.Bottom);
					if (side.Contains(BorderSide.Right) && mBorders.Right.IsEmpty)
						g.DrawLine(pen, boundRect.Right, boundRect.Top, boundRect.Right, boundRect.Bottom);
					if (side.Contains(BorderSide.Top) && mBorders.Top.IsEmpty)
						g.DrawLine(pen, boundRect.Left, boundRect.Top, boundRect.Right, boundRect.Top);
					if (side.Contains(BorderSide.Bottom) && mBorders.Bottom.IsEmpty)
						g.DrawLine(pen, boundRect.Left, boundRect.Bottom, boundRect.Right, boundRect.Bottom);
				}

				if (side.Contains(BorderSide.Left) && !mBorders.Left.IsEmpty)
				{
					using (Pen pen = mBorders.Left.CreatePen())
					{
						// Vertical border lines end at Bottom + 1, one pixel further than the
						// back-color lines drawn above.
						g.DrawLine(pen, boundRect.Left, boundRect.Top, boundRect.Left, boundRect.Bottom + 1);
					}
				}
				if (side.Contains(BorderSide.Right) && !mBorders.Right.IsEmpty)
				{
					using (Pen pen = mBorders.Right.CreatePen())
					{
						g.DrawLine(pen, boundRect.Right, boundRect.Top, boundRect.Right, boundRect.Bottom + 1);
					}
				}
				if (side.Contains(BorderSide.Top) && !mBorders.Top.IsEmpty)
				{
					using (Pen pen = mBorders.Top.CreatePen())
					{
						g.DrawLine(pen, boundRect.Left, boundRect.Top, boundRect.Right, boundRect.Top);
					}
				}
				if (side.Contains(BorderSide.Bottom) && !mBorders.Bottom.IsEmpty)
				{
					using (Pen pen = mBorders.Bottom.CreatePen())
					{
						g.DrawLine(pen, boundRect.Left, boundRect.Bottom, boundRect.Right, boundRect.Bottom);
					}
				}
			}
			catch (Exception e)
			{
				// Any drawing error is traced and not rethrown.
				Tracing.ErrorTrace("CellItem.PaintCellBorders(), Error: {0}", e);
			}
		}
	}

}
