/*
 * A matrix cell that shows a text string and paints it itself. Setting Text raises OnUpdated only
 * when the string actually changes, and Value offers the text as a number when it parses.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
	internal sealed class TextMatrixItem: MatrixItem
    {
        
        
		private string mText = "";

        public TextMatrixItem(string text, IMatrixGridController owner, int row, int col) : base(owner, row, col)
        {
			mText = text;
        }

        public TextMatrixItem(string text, IMatrixGridController owner, int row, int col, Style style, Borders borders) : base(owner, row, col)
		{
			mText = text;
			// Merges the passed style into the item's Style after base construction.
			Style.Merge(style);
		}


		public override string Text
		{
			get
			{
				return (mText);
			}

			set
			{
				if (mText!=value)
				{
					mText = value;
					OnUpdated();
				}
			}
		}

		public override double? Value
		{
			get
			{
				double r;
				// Parses with the current culture: "12.5" gives 12.5, while empty or non-numeric
				// text gives null.
				if (double.TryParse(mText, out r))
					return (r);

				return null;
			}
		}

		public override void OnCustomPaint(CustomDrawGridCellEventArgs e)
		{
			// Buffered passes return at once, without setting Handled.
			if (e.IsBuffered)
				return;

			try 
			{
				e.Graphics.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighSpeed;

				Rectangle r = e.BoundingRect;

				if (e.Style.BackColor != Color.Empty)
					e.DrawCellBackground();

				// Text that is empty or only whitespace is not drawn, but the borders below are
				// still painted.
				if (mText.Trim()!="")
				{
					System.Drawing.Font font = e.GraphicsCache.GetFont(e.Style, Owner.Font);
					Brush text_brush = e.GraphicsCache.GetForegroundBrush(e.Style);
					StringFormat format = GetDefaultStringFormat(e.GraphicsCache);
					e.Graphics.DrawString(mText, font, text_brush, e.BoundingRect, format);
				}
				PaintCellBorders(e.Graphics, e.GraphicsCache, e.BoundingRect);
			}
			catch (Exception err)
			{
				Tracing.ErrorTrace("TextMatrixItem.OnCustomPaint(), Error: {0}", err);
			}
			finally 
			{
				// Set even when painting threw an exception and it was traced.
				e.Handled = true;
			}

		}
		
    }
}
