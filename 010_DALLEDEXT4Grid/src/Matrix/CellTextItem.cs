/*
 * A cell whose text is fixed at construction; Text, and so ToString, return that string unchanged.
 */
using DALLEDEX.T4Grid;

namespace DALLEDEX.T4Grid.Matrix
{
	public sealed class CellTextItem : CellItem
	{
		private string mText = "";

		public CellTextItem(string text, int row, int col)
			: base (row, col)
		{
			this.mText = text;
		}

		public CellTextItem(string text, int row, int col, Style style)
			: base(row, col, style)
		{
			this.mText = text;
		}

		public override string Text => mText;
	}

}
