/*
 * Hover highlighting: each mouse move stores the hit under the pointer and repaints the grid only
 * when the hovered row, column or cell has changed in a way the active Highlight flags care about.
 * During painting, OnCustomCellStyle merges mHighlightStyle into every cell that matches the
 * stored hit. Leaving the grid, or setting Highlight to None, clears the stored hit and refreshes,
 * so the repaint drops all highlighting.
 */
using System;
using System.Windows.Forms;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Controllers;

namespace DALLEDEX.T4Grid.Controllers.MouseHighlight
{
	/// <summary>
	/// This is a High Light Controller
	/// </summary>
	public class MouseHighlightController : GridController
	{						
		/// <summary>
		/// Current hit
		/// </summary>
		private HitInfo    mCurrentHit          = null;
	
		/// <summary>
		/// Highlight
		/// </summary>
		private Highlight mHighlight = Highlight.RowAndColumn;
		
		/// <summary>
		/// Highlight style
		/// </summary>
		private Style     mHighlightStyle = new Style();
		
		#region Constructor 

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="grid"></param>
		public MouseHighlightController(T4Grid grid) : base (grid)
		{			
		}

		#endregion
		
		#region Handles
		/// <summary>
		/// Handles
		/// </summary>
		public override Handles Handles
		{
			get
			{
				return Handles.CustomCellStyle | Handles.Leave | Handles.MouseMove;
			}
		}

		#endregion

		#region Event Handlers 
		/// <summary>
		/// OnCustomCellStyle
		/// </summary>
		/// <param name="e"></param>
		/// <returns></returns>
		protected override HandlerResult OnCustomCellStyle(CustomCellStyleEventArgs e)
		{
			bool isHighlightCell = false;
			// The stored hit is null before the first move, after OnLeave and after Highlight is
			// set to None, so in those states no cell is highlighted.
			if (mHighlight != Highlight.None && mCurrentHit != null)
			{
				// The tests run in the order Row, Column, Cell, and passing any one is enough.
				// With only Cell set, a cell needs both the hovered row and the hovered column.
				if ((mHighlight & Highlight.Row) == Highlight.Row && 
					mCurrentHit.Row != null && e.Row.Equals(mCurrentHit.Row)) {
					isHighlightCell = true;
				}
				else if ((mHighlight & Highlight.Column) == Highlight.Column &&
                    mCurrentHit.Column != null && e.Column.Equals(mCurrentHit.Column)) {
					isHighlightCell = true;
				}
				else if ((mHighlight & Highlight.Cell) == Highlight.Cell &&
                    mCurrentHit.Row != null && e.Row.Equals(mCurrentHit.Row) &&
					mCurrentHit.Column != null && e.Column.Equals(mCurrentHit.Column)) {
					isHighlightCell = true;
				}
			}
		
			if (isHighlightCell) {
				e.Style.Merge(mHighlightStyle);
				return HandlerResult.Handled;
			}
			else {
    			return HandlerResult.NotHandled;
			}
		}
		
		/// <summary>
		/// OnLeave
		/// </summary>
		/// <param name="e"></param>
		/// <returns></returns>
		protected override HandlerResult OnLeave(EventArgs e)
		{
			mCurrentHit = null;
			try {
				Grid.Refresh();
			}
			catch (Exception ex) {
				Tracing.ErrorTrace("MouseHighlightController.OnLeave(), Error: {0}", ex);
			}
		
			return HandlerResult.NotHandled;
		}
		
		/// <summary>
		/// OnMouseMove
		/// </summary>
		/// <param name="e"></param>
		/// <returns></returns>
		protected override HandlerResult OnMouseMove(MouseEventArgs e)
		{
			if (mHighlight != Highlight.None) {
				HitInfo hit = Grid.ComputeHitInfo(e.Location);           
			    
				bool invalidate = false;
				
				if (mCurrentHit == null)
    				invalidate = true;
				else {
				    
					// A null previous row or column counts as a change, so moving from empty space
					// onto a row repaints.
					bool rowChanged = mCurrentHit.Row == null || mCurrentHit.Row.Equals(hit.Row) == false;
					bool colChanged = mCurrentHit.Column == null || mCurrentHit.Column.Equals(hit.Column) == false;	
				
					// Only changes that matter to the active flags cause a refresh. With
					// Highlight.Row alone, moving across columns within one row leaves invalidate
					// false, and no repaint happens.
					if ((mHighlight & Highlight.Row) == Highlight.Row && rowChanged) {
  						invalidate = true;
					}	
					else if ((mHighlight & Highlight.Column) == Highlight.Column && colChanged) {
						invalidate = true;	
					}
					else if ((mHighlight & Highlight.Cell) == Highlight.Cell && (rowChanged || colChanged) )
					{
						invalidate = true;	
					}
				}
				
				// The hit is stored even when no repaint happens, so the next move compares
				// against the latest position.
				mCurrentHit = hit;
				
				if (invalidate)
				    Grid.Refresh();
			}
			
			return HandlerResult.NotHandled;
		}

		#endregion

		#region Properties 

		/// <summary>
		/// HighlightMode
		/// </summary>
		public Highlight Highlight
		{
			get { return mHighlight; }
			set { mHighlight = value; 
				// Setting None also forgets the hit. Any exception from the refresh is traced
				// instead of thrown out of the setter.
				if (mHighlight == Highlight.None)
				    mCurrentHit = null;

				try {
					Grid.Refresh();
				}
				catch (Exception ex) {
					Tracing.ErrorTrace("MouseHighlightController.OnLeave(), Error: {0}", ex);
				}
			}
		}

		/// <summary>
		/// HighlightStyle
		/// </summary>
		public Style HighlightStyle
		{
			// There is no setter, so the highlight look is changed through the returned Style
			// instance, which is merged on every highlighted cell.
			get { return mHighlightStyle; }
		}
		#endregion
		
	} // End of class MouseHighlightController
} // End of name space...
