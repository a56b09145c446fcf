using System.Collections.Generic;
using System.Drawing;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Controls.Util;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Controls.MarketLadder
{
	/// <summary>The arguments needed to be passed to the PaintColumn method.</summary>
	internal sealed class PaintArgs
	{
		#region Fields

		/// <summary>
		/// Per paint pass values, fixed for the whole pass.
		/// </summary>
		public readonly Graphics Graphics;
		public readonly RectRegions LadderRegions;
		public readonly RectRegions HeaderRegions;
		public readonly int RowHeight;
		public readonly Rectangle ColumnHeaderRect;
		public readonly Rectangle LadderRect;
		public readonly GraphicsCache GC;
		public readonly bool FullRefresh;

		/// <summary>The offset for rows at the end of the drawable area.</summary>
		public int Offset = 0;

		/// <summary>The rows that are being updated (or all rows if a Full Refresh is indicated</summary>
		public Dictionary<Price, DepthRowChange> DepthRowChanges = new Dictionary<Price, DepthRowChange>();

		public bool PriceHighlightChanged = false;
		public bool TradeHistoryChanged = false;

		#endregion
		#region Constructors

		public PaintArgs(Graphics g, RectRegions ladderregs, RectRegions hdrregs, int rowh, Rectangle colhdrrect, Rectangle ldrrect, GraphicsCache gc, bool fullrefresh)
		{
			Graphics = g;
			LadderRegions = ladderregs;
			HeaderRegions = hdrregs;
			RowHeight = rowh;
			ColumnHeaderRect = colhdrrect;
			LadderRect = ldrrect;
			GC = gc;
			FullRefresh = fullrefresh;
		}

		#endregion
	}
}
