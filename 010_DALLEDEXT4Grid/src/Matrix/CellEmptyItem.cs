/*
 * A cell with no content whose Text is always empty; MatrixBuilder creates it to carry borders
 * where no value was set.
 */
using DALLEDEX.T4Grid;

using Drawing = System.Drawing;
using Drawing2D = System.Drawing.Drawing2D;

namespace DALLEDEX.T4Grid.Matrix
{
	public sealed class CellEmptyItem : CellItem
	{
		public CellEmptyItem(int row, int col)
			: base(row, col)
		{
		}

		public CellEmptyItem(int row, int col, Style style)
			: base(row, col, style)
		{
		}

		public override string Text
		{
			get { return string.Empty; }
		}
	}

}
