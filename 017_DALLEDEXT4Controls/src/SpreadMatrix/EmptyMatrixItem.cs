using System;
using System.Windows.Forms;
using System.Drawing;
using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
	/// <summary>
	/// This class represents an area in the SpreadMatrix that is empty
	/// </summary>
	internal sealed class EmptyMatrixItem : MatrixItem
	{
		/// <summary>
		/// Create a new MatrixItem and initializes it from the specified row and
		/// column in the specified SpreadMatrix
		/// </summary>
		public EmptyMatrixItem(IMatrixGridController owner, int row, int col)
			: base(owner, row, col)
		{
		}

		/// <summary>
		///	Gets and sets the current text on this MatrixItem
		/// </summary>
		public override string Text
		{
			get
			{
				return "";
			}
			// Setting Text does nothing, so the cell always shows blank.
			set
			{
				// read only
			}
		}

		/// <summary>
		/// Returns the underlying value for this MatrixItem
		/// </summary>
		public override double? Value
		{
			get { return null; }
		}

		/// <summary>
		/// Renders this MatrixItem
		/// </summary>
		public override void OnCustomPaint(CustomDrawGridCellEventArgs e)
		{
			if (e.IsBuffered)
				return;

			try
			{
				e.Graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighSpeed;
				// The fill is stretched over every row the item spans: a 20-pixel cell with a
				// RowSpan of 3 is filled 60 pixels tall, and the borders are drawn around that
				// whole area.
				Rectangle r = new Rectangle(e.BoundingRect.X, e.BoundingRect.Y, e.BoundingRect.Width, e.BoundingRect.Height * this.RowSpan);

				e.Graphics.FillRectangle(e.GraphicsCache.GetBackgroundBrush(e.Style), r);
				this.PaintCellBorders(e.Graphics, e.GraphicsCache, r);
			}
			catch (Exception oEx)
			{
				Tracing.ErrorTrace("EmptyMatrixItem.OnCustomPaint(), Error: {0}", oEx);
			}
			finally
			{
				// Handled is set even if painting fails, so the grid does not draw this cell
				// itself.
				e.Handled = true;
			}
		}

		/// <summary>
		/// Called when we need to determine the display style for this item
		/// </summary>
		/// <param name="e"></param>
		public override void OnCustomizeDisplayStyle(DALLEDEX.T4Grid.CustomCellStyleEventArgs e)
		{
			base.OnCustomizeDisplayStyle(e);
			// The background is set after the base style so that it always matches the grid's own
			// background.
			e.Style.BackColor = this.Owner.Grid.BackColor;
		}
	}
}
