/*
 * Holds one BorderStyle for each side of an item, and every side starts as BorderStyle.Empty. Set
 * assigns one style to every side whose flag is in a combined BorderSide mask, while the
 * properties set one side at a time.
 */
using System.Drawing.Drawing2D;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
	/// <summary>
	/// This class holds the border styles to draw on each side of MatrixItems
	/// </summary>
	internal class Borders
	{
		/// <summary>
		/// Sides start as the shared Empty preset rather than null, so reading a side yields null
		/// only if a caller assigns null.
		/// </summary>
		private BorderStyle mTop = BorderStyle.Empty;
		private BorderStyle mBottom = BorderStyle.Empty;
		private BorderStyle mLeft = BorderStyle.Empty;
		private BorderStyle mRight = BorderStyle.Empty;

		public Borders() { }

		public BorderStyle Top { get { return this.mTop; } set { this.mTop = value; } }
		public BorderStyle Bottom { get { return this.mBottom; } set { this.mBottom = value; } }
		public BorderStyle Left { get { return this.mLeft; } set { this.mLeft = value; } }
		public BorderStyle Right { get { return this.mRight; } set { this.mRight = value; } }

		/// <summary>
		/// Each flag is tested on its own, so a mask such as Top | Left changes only those two
		/// sides; a mask with no side flags changes nothing.
		/// </summary>
		public void Set(BorderStyle style, BorderSide sides)
		{
			if ((sides & BorderSide.Top) == BorderSide.Top)
			{
				this.mTop = style;
			}
			if ((sides & BorderSide.Bottom) == BorderSide.Bottom)
			{
				this.mBottom = style;
			}
			if ((sides & BorderSide.Left) == BorderSide.Left)
			{
				this.mLeft = style;
			}
			if ((sides & BorderSide.Right) == BorderSide.Right)
			{
				this.mRight = style;
			}
		}
	}
}
