using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Controllers;
using DALLEDEX.T4Grid.Scroll;
using DALLEDEX.T4Grid.GridData;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Grid.Controllers.DragSort
{
	/// <summary>
	/// Provides drag sorting behavior within the grid.
	/// </summary>
	public class DragSortController : GridController
	{			
		/// <summary>
		/// Event invoke when drag sort is about to begin.
		/// </summary>
		public event EventHandler<BeginDragSortEventArgs> BeginDragSort;			   
		
		/// <summary>
		/// Event invoked when rows are about to the swapped when being dragged. Allows for 
		/// preventing the swap. The rows being dragged has the row header cell dragged 
		/// with the mouse in it.
		/// </summary>
		public event EventHandler<CanSwapRowsEventArgs> CanSwapRows;
		
		/// <summary>
		/// Event invoked when a drag sort of rows is completed.
		/// </summary>
		public event EventHandler<EndDragSortEventArgs> EndDragSort;
		
		/// <summary>
		/// The row that is being moved during drag sorting.
		/// </summary>
		private GridRow	mDragRow;
		
		/// <summary>
		/// The index of the data value used to identify unique rows. Used during 
		/// processing to match rows in different collections that reference the same 
		/// row.
		/// </summary>
		private int mRowIDDataIndex;
		
		/// <summary>
		/// The pixel position of the mouse when the mouse down event takes place.
		/// </summary>
		private int mStartPosition;
		
		/// <summary>
		/// The amount that each row has been vertically offset from its original 
		/// position while dragging. The key of the dictionary is the unique row id.
		/// </summary>
		private Dictionary<object, int> mRowOffsets = new Dictionary<object, int>();

		/// <summary>
		/// The amount of pixels between rows when "dragged through" another row.
		/// </summary>
		private int mGap = 2;
		
		/// <summary>
		/// The pixes position of the mouse when the mouse move event takes place.
		/// </summary>
		private int	mCurrPosition;

		/// <summary>
		/// The start position of the vertical scroll at the time of the mouse down 
		/// event.
		/// </summary>
		private int mStartVScrollPosition;
		
		/// <summary>
		/// The grid row for which the row header is currently being painted differently
		/// to indicate "drop point".
		/// </summary>
		private GridRow mPrevRow;
		
		/// <summary>
		/// AutoScroller for smooth scrolling while drag sorting is in progress.
		/// </summary>
		private GridAutoScroller mAutoScroller;

		#region DragSortController Constructor

		/// <summary>
		/// DragSortController Constructor.
		/// </summary>
		/// <param name="grid">The <b>T4Grid</b> for which to create the 
		/// <b>DragSortController</b>.</param>
		public DragSortController(T4Grid grid) : base(grid)
		{	
			mAutoScroller = new GridAutoScroller(Grid, AutoScrollScrollbar.Vertical);
			mAutoScroller.ScrollType = AutoScrollType.Pixel;
			mAutoScroller.ScrollInterval = 250;
			mAutoScroller.ScrollAmount = 1;
			mAutoScroller.ReverseDirection = false;
		}

		#endregion

		#region Handles

		/// <summary>
		/// Returns the <see cref="Handles"/> for this <see cref="GridController"/>.		
		/// </summary>
		public override Handles Handles
		{
			get
			{
				return Handles.MouseDown | Handles.MouseMove | Handles.MouseUp |
				Handles.CustomDrawRowHeaderCell | 
				Handles.OffsetRow | 
				Handles.CustomRowRenderOrder |
				Handles.ScrollPositionChanged;
			}
		}
		#endregion

		#region Event Handlers

		/// <summary>
		/// Callback for mouse down.
		/// </summary>
		/// <param name="e">A <see cref="MouseEventArgs"/>.</param>
		protected override HandlerResult OnMouseDown(MouseEventArgs e)
		{
			HitInfo hit = Grid.ComputeHitInfo(e.Location);
			// Dragging is offered only for a row header press on a real row; BeginDragSort
			// handlers may still veto or force it through BeginDragging.
			bool canDrag = hit.InRowHeader && hit.Row != null;
			BeginDragSortEventArgs ea = new BeginDragSortEventArgs(hit, canDrag);
			this.OnBeginDragSort(ea);
            canDrag = ea.BeginDragging;	
			
            if (canDrag)
            {
				mRowOffsets.Clear();
				mDragRow = hit.Row;
            	// The row id column keys mRowOffsets and matches rows across collections; a
            	// negative index from the grid means the row's own RowId.
            	mRowIDDataIndex = Grid.RowIDDataIndex;	
            	if (mRowIDDataIndex < 0) {
            		mRowIDDataIndex = GridDataIndex.RowId;
            	}
            	// Start pointer and scroll positions are both kept so that scrolling during the
            	// drag is counted as part of the row's movement.
            	mStartPosition = e.Y;
            	mStartVScrollPosition = Grid.VerticalScrollPosition;
            }
            return HandlerResult.NotHandled;
		}
		
		/// <summary>
		/// Callback for mouse move.
		/// </summary>
		/// <param name="e">A <see cref="MouseEventArgs"/> that is generated. </param>
		protected override HandlerResult OnMouseMove(MouseEventArgs e)
		{			
			// With no drag in progress, only the hovered row header is repainted, together with
			// the previously hovered one so its drop indication is cleared.
			if (mDragRow == null) {
				HitInfo hit = Grid.ComputeHitInfo(e.Location);
				if (hit.InRowHeader && hit.Row != null) {
					if (mPrevRow != null) {
						Grid.InvalidateRow(mPrevRow);
					}
					Grid.InvalidateRow(hit.Row);
					mPrevRow = hit.Row;
				}
				return HandlerResult.NotHandled;
			}	

			mCurrPosition = e.Y;	
			// Pointer movement minus scroll change since mouse down. Example: pointer moved 30 px
			// down while the view scrolled 20 px down gives 30 - (0 - 20) = 50.
			int offset = (e.Y - mStartPosition - (mStartVScrollPosition - Grid.VerticalScrollPosition));		
			// initialize
			int dragRowOffset = GetDragRowOffset(offset);
			UpdateRowOffsets(dragRowOffset);

			bool doUpdated = UpdateAutoScroll(dragRowOffset);		
			
			ScrollDirection dir = ScrollDirection.Forward;
			if (mAutoScroller != null) {
				// Scroller direction is mapped to the grid's scroll direction to test whether the
				// view can scroll further.
				dir = mAutoScroller.ScrollDirection == AutoScrollDirection.Decreasing  ? ScrollDirection.Forward : ScrollDirection.Back;
			}
    		
			// While auto scrolling is active, repaint comes from the scroll changes; a manual
			// refresh is needed only when it is idle or already at the limit.
			if (doUpdated == false || Grid.AtVerticalScrollLimit(dir))
			    Grid.DoRefresh(false);
			
			return HandlerResult.Handled;
		}

		/// <summary>
		/// Callback for mouse up.
		/// </summary>
		/// <param name="e">A <see cref="MouseEventArgs"/>.</param>
		protected override HandlerResult OnMouseUp(MouseEventArgs e)
		{			
			if (mDragRow != null)
			{
				EndDragSortEventArgs ea = new EndDragSortEventArgs(mDragRow);
				
				try {			
					// The scroller is stopped first so no further scroll changes the positions
					// used to compute the final order.
					mAutoScroller.Stop();
					
					Grid.BeginUpdate();
				
					// The final offsets are recomputed from the release point rather than reusing
					// those from the last move.
					int offset = (e.Y - mStartPosition - (mStartVScrollPosition - Grid.VerticalScrollPosition));
					int dragRowoffset = GetDragRowOffset(offset);
					UpdateRowOffsets(dragRowoffset);

					FinalizeRowOrder();
									
					// Clearing the drag row ends the drag for all other handlers, which test
					// mDragRow for null.
					mRowOffsets.Clear();
					mDragRow = null;
						
					OnEndDragSort(ea);
					
					return HandlerResult.Handled;
				}
				catch (Exception ex) {
					Tracing.ErrorTrace("DragSortController.OnMouseUp(), Error: {0}", ex);
				}
				finally {
					// EndUpdate runs even when finalizing fails, so the grid is never left
					// suspended.
					Grid.EndUpdate();
				}
			}
			
			return HandlerResult.NotHandled;
		}

		/// <summary>
		/// Callback for custom drawing the row header cell.
		/// </summary>
		/// <param name="e">A <see cref="CustomDrawRowHeaderCellEventArgs"/>.</param>
		protected override HandlerResult OnCustomDrawRowHeaderCell(CustomDrawRowHeaderCellEventArgs e)
		{
			Point p;			
			// The current cursor position is used because this paint callback carries no mouse
			// coordinates.
			p = Cursor.Position;
			p = e.Grid.PointToClient(p);
			HitInfo hit = Grid.ComputeHitInfo(p);

			if (mDragRow != null) {
				// Rows are matched by RowId rather than by reference; during a drag only the
				// dragged row's header gets the alternate drawing.
				if (e.Row.DataRow != null && mDragRow.DataRow.RowId == e.Row.DataRow.RowId) {
				    e.DrawCellBackground();
				    e.DrawCellContents(true);
				    e.DrawCellBorder();
					return HandlerResult.Handled;
				}
			}
			else if (hit.InRowHeader && hit.Row != null) {
				if (e.Row.DataRow != null && hit.Row.DataRow.RowId == e.Row.DataRow.RowId) {
				    e.DrawCellBackground();
				    e.DrawCellContents(true);
				    e.DrawCellBorder();
					return HandlerResult.Handled;
				}
			}
			
			return HandlerResult.NotHandled;
		}

		/// <summary>
		/// Callback for row offset events.
		/// </summary>
		/// <param name="e">A <see cref="RowOffsetEventArgs"/>.</param>
		/// <returns>
		/// The <see cref="HandlerResult"/> that indicates if the event was 
		/// handled or not.
		/// </returns>
		protected override HandlerResult OnOffsetRow(RowOffsetEventArgs e)
		{
			int offset;
			// Only rows given an offset by UpdateRowOffsets are moved; all others render normally.
			if (mDragRow != null && mRowOffsets.TryGetValue(e.Row[mRowIDDataIndex], out offset)) {
				if (e.Row.DataRow.RowId == mDragRow.DataRow.RowId) {
					// Get the height that is okay to allow to move the dragged row off of
					// the visible region.
				    int moveMargin = e.Row.Height / 3;
					
					// Limit the position of the dragged row within 1/3rd of a row height to the
					// outside of the visible scrollable area.
				    
					offset = Math.Max(offset, e.ScrollRect.Top - e.RowYPos - moveMargin);
					// Example: row height 30 gives a 10 px margin, so the dragged row may stick
					// out at most 10 px above or below the scrollable area.
					offset = Math.Min(offset, e.ScrollRect.Bottom - e.RowYPos - e.Row.Height + moveMargin);
				}
				
				e.Offset = new Point(0, offset);
				return HandlerResult.Handled;
			}
    
			return HandlerResult.NotHandled;
		}

		/// <summary>
		/// Callback for custom row render order.
		/// </summary>
		/// <param name="e">A <see cref="CustomRowRenderOrderEventArgs"/>.</param>
		protected override HandlerResult OnCustomRowRenderOrder(CustomRowRenderOrderEventArgs e)
		{
			if (mDragRow != null) {
				// Move the dragged row to the end so that it will be rendered last and on top
				List<IDataRow> rows = new List<IDataRow>();
                foreach (IDataRow row in e.Rows)
                {
	                if (row.RowId != mDragRow.DataRow.RowId) {
                		rows.Add(row);
	                }
                }
            	rows.Add(mDragRow.DataRow);
                if (e.Rows.Length != rows.Count) {
	                // The array is resized only when the count differs, which happens if the
	                // dragged row was not in the render list.
	                Array.Resize(ref e.Rows, rows.Count);
                }
                for (int i = 0; i < rows.Count; i++) {
               		e.Rows[i] = rows[i];
                }
				return HandlerResult.Handled;
			}
			return HandlerResult.NotHandled;
		}

		/// <summary>
		/// Callback for scroll position changed.
		/// </summary>
		/// <param name="e">A <see cref="ScrollPositionChangedEventArgs"/>.</param>
		protected override HandlerResult OnScrollPositionChanged(ScrollPositionChangedEventArgs e)
		{
			if (mDragRow != null) {				
				// Recomputed with the last pointer position, since auto scrolling moves the view
				// while the mouse stays still.
				int offset = (mCurrPosition - mStartPosition - (mStartVScrollPosition - Grid.VerticalScrollPosition));		
				UpdateRowOffsets(offset);
				UpdateAutoScroll(offset);
			}			
			
			return HandlerResult.NotHandled;
		}
		
		#endregion
		
		#region Event Raisers

		/// <summary>
		/// Handler exceptions are traced and swallowed, so a failing handler leaves BeginDragging
		/// at its current value.
		/// </summary>
		private void OnBeginDragSort(BeginDragSortEventArgs e)
		{
			if (BeginDragSort != null) {
				try {
					BeginDragSort(this, e);
				}
				catch (Exception ex) {
					Tracing.ErrorTrace("DragSortController.OnBeginDragSort()," +
					                   " Event handler raised an unhandled exception: {0}", ex); 
				}
			}
		}
		
		private void OnEndDragSort(EndDragSortEventArgs e)
		{
			if (EndDragSort != null) {
				try {
					EndDragSort(this, e);
				}
				catch (Exception ex) {
					Tracing.ErrorTrace("DragSortController.OnEndDragSort()," +
					                   " Event handler raised an unhandled exception: {0}", ex); 
				}
			}
		}
		#endregion

		#region Private Methods
		
		/// <summary>
		/// Get how much the row can be offset while dragging. Base on the grids 
		/// scrollable rect and if CanSwapRow event is used.
		/// </summary>
		/// <param name="offset"></param>
		/// <returns></returns>
		private int GetDragRowOffset(int offset)
		{			
			// The offsets map is rebuilt here, then rebuilt again by UpdateRowOffsets, which the
			// callers always run next.
			mRowOffsets = null;
			mRowOffsets = new Dictionary<object, int>();			
			
			Range<int> dragRange = Grid.GetRowPosition(mDragRow);
			int dragRowStarPos = dragRange.Start;
			
			int dragRowHeight = dragRange.End - dragRange.Start;
			
			// Offset drag row
			Rectangle r = Grid.GetScrollableRect();

			// Dragging above the top of the scrollable area is clamped to align the dragged row
			// with that top, skipping any swap checks.
			if (offset + dragRowStarPos < r.Top) {
				offset = r.Top - dragRowStarPos;
				return offset;
			}

			
			// Check if drag row can be swapped and if so update.
			if (CanSwapRows != null) {
				Range<int> range;
				foreach (GridRow row in Grid.Rows.VisibleRows) {
					// Get row position
					range = Grid.GetRowPosition(row);
					if (range.IsEmpty)
						continue;
					
					int rowStartPos = range.Start;
					int rowHeight = range.End - range.Start;
					
					// if not the dragged row
					if (row[mRowIDDataIndex].Equals(mDragRow[mRowIDDataIndex]) == false) {
						
						// dragging up
						if (offset < 0 && rowStartPos < dragRowStarPos) {
							
							// is the visible part of the row below 0
							int visibleHeight = ((rowStartPos + rowHeight) - (dragRowStarPos + offset));
							if (visibleHeight < 0) {
								continue;
							}
							
							// check whether rows can be swapped
							CanSwapRowsEventArgs ea = new CanSwapRowsEventArgs(mDragRow, row);
							
							try {
								CanSwapRows(this, ea);
							}
							catch (Exception e) {
								Tracing.ErrorTrace("DragSortController.GetDragRowOffset(), CanSwapRow event handler raised" + 
									" an unhandled exception. {0}", e);
							}
							
							// cannot swap, then don't allow to drag beyond the row.
							if (ea.CanSwap == false) {
								// A refused swap stops the dragged row at the bottom edge of the
								// blocking row; rows are visited top down, so the last blocking
								// row found, the nearest above the dragged row, wins.
								offset = (rowStartPos + rowHeight) - dragRowStarPos;
							}
						}
						// dragging down
						else if (offset > 0 && rowStartPos > dragRowStarPos)
						{
							// if the dragged row reaches into the row, then check swapping
							if (((dragRowStarPos + dragRowHeight + offset) - rowStartPos) >= 0) {
								// check whether rows can be swapped
								CanSwapRowsEventArgs ea = new CanSwapRowsEventArgs(mDragRow, row);
								try {
									CanSwapRows(this, ea);
								}
								catch (Exception e) {
									Tracing.ErrorTrace("DragSortController.GetDragRowOffset(), CanSwapRow event handler raised" + 
										" an unhandled exception. {0}", e);
								}
								
								if (ea.CanSwap == false) {
									// Stops the dragged row's bottom at the top of the refusing
									// row.
									offset = rowStartPos - dragRowStarPos - dragRowHeight;
									return offset;
								}
							}
						}
					}
				}		
			}
			
			return offset;
		}
		
		/// <summary>
		/// Update row offsets
		/// </summary>
		/// <param name="offset"></param>
		private void UpdateRowOffsets(int offset)
		{
			mRowOffsets = null;
			mRowOffsets = new Dictionary<object, int>();
			
			Range<int> dragRange = Grid.GetRowPosition(mDragRow);
			int dragRowStarPos = dragRange.Start;
			
			int dragRowHeight = dragRange.End - dragRange.Start;
			
			Grid.GetScrollableRect();
			
			foreach (GridRow row in Grid.Rows.VisibleRows) {
				int rowOffsetBy = 0;
				
				// Get row position
				Range<int> rowRange = Grid.GetRowPosition(row);
				if (rowRange.IsEmpty)
					continue;
				
				int rowStartPos = rowRange.Start;
				int rowHeight = rowRange.End - rowRange.Start;
				
				// if this is the dragrow
				if (row[mRowIDDataIndex].Equals(mDragRow[mRowIDDataIndex])) {
					rowOffsetBy = offset;
				}	
				// offset jump
                else if (offset < 0 && rowStartPos < dragRowStarPos) {
					// Drag up
					int visibleHeight = ((rowStartPos + rowHeight) - (dragRowStarPos + offset));
					if (visibleHeight >= 0) {
						float visPart;
						if (visibleHeight > rowHeight) {
							// A fully passed row shifts by the drag row's height less mGap,
							// leaving a 2 px gap.
							rowOffsetBy = dragRowHeight - mGap;		
						}
						else {
							visPart = ((float)dragRowHeight / (float)rowHeight);
							float val = (visPart*visibleHeight);
							rowOffsetBy = Math.Min((int)val, dragRowHeight - mGap);
						}
					}
                }
				// Drag down
				else if (offset > 0 && rowStartPos > dragRowStarPos) {                    				    
					// Overlap of the dragged row's bottom into a row below it; those rows shift
					// upward, hence negative offsets.
					int visibleHeight = ((dragRowStarPos + offset + dragRowHeight) - rowStartPos);
					if (visibleHeight >= 0) {
						float visPart;
						if (visibleHeight > rowHeight) {
							rowOffsetBy = mGap - dragRowHeight;
						}
						else {
							visPart = ((float)dragRowHeight / (float)rowHeight);
							float val = (visPart*visibleHeight);
							rowOffsetBy = Math.Max(0 - (int)val, mGap - dragRowHeight);
						}
					}
				}
				
				// Store or update offset value
				mRowOffsets[row[mRowIDDataIndex]] = rowOffsetBy;
			}
		}
		
		/// <summary>
		/// Update the behavior of the auto scrolling. 
		/// </summary>
		/// <param name="offset"></param>
		/// <returns></returns>
		private bool UpdateAutoScroll(int offset)
		{
			int? mDragRowPos = Grid.GetRowPosition(mDragRow.DataRow);
			
			Rectangle r = Grid.GetScrollableRect();
			if (mDragRowPos.HasValue) {
				int pos = mDragRowPos.Value + offset;
				// Auto scrolling starts when the dragged row comes within two of its heights of
				// either edge.
				int scrollBuffer = 2 * mDragRow.Height;
				if (pos > r.Bottom - scrollBuffer) {
					mAutoScroller.ScrollDirection = AutoScrollDirection.Increasing;
					// Fast scrolling during a drag replaces the slower defaults set in the
					// constructor.
					mAutoScroller.ScrollInterval = 20;
					mAutoScroller.ScrollAmount = 5;
					if (mAutoScroller.Active == false) {
						mAutoScroller.Start();
					}
				}
				else if (pos < r.Top + scrollBuffer) {
					mAutoScroller.ScrollDirection = AutoScrollDirection.Decreasing;
					mAutoScroller.ScrollInterval = 20;
					mAutoScroller.ScrollAmount = 5;
					if (mAutoScroller.Active == false) {
						mAutoScroller.Start();
					}
				}
				else {
					mAutoScroller.Stop();
				}
			}
			
			// Returns whether scrolling is running, which tells OnMouseMove whether to refresh
			// itself.
			return mAutoScroller.Active;
		}
		

		/// <summary>
		/// Update the DataRow.ManualSortIndex values to reflect the rows in a 
		/// positional updated order.
		/// </summary>
		private void FinalizeRowOrder()
		{
			// Manual sorting is switched on so the ManualSortIndex values set below decide the
			// order.
			Grid.ManualSort = true;
			
			Grid.BeginSort();
			
			try {
				// Create a List<T> and reorder.
				List<GridRow>	rows = new List<GridRow>(Grid.Rows.VisibleRows);
				rows.Sort(delegate(GridRow a, GridRow b) {
					// Rows are ordered by their displayed position, original position plus drag
					// offset; rows without a position go last.
					int? aPos = Grid.GetRowPosition(a.DataRow);
					int? bPos = Grid.GetRowPosition(b.DataRow);
					
					if (aPos.HasValue && bPos.HasValue) {
						int aOffset = 0;
						int bOffset = 0;
						mRowOffsets.TryGetValue(a[mRowIDDataIndex], out aOffset);
						mRowOffsets.TryGetValue(b[mRowIDDataIndex], out bOffset);
						return (aPos.Value + aOffset).CompareTo(bPos.Value + bOffset);
					}
					else if (aPos.HasValue == false && bPos.HasValue == true) {
						return 1;
					}
					else if (aPos.HasValue == true && bPos.HasValue == false) {
						return -1;
					}
						
					return 0;
				});
				
				int i = 0;
				foreach (GridRow row in rows) {
					// Indexes are assigned 0, 1, 2... in the new visual order, only for visible
					// rows.
					row.DataRow.ManualSortIndex = i;
					i++;
				}
			}
			catch (Exception e) {
				Tracing.ErrorTrace("DragSortController.FinalizeRowOrder(), Error: {0}", e);
			}
			finally {
				Grid.EndSort();	
			}

		}
		#endregion
		
	} // End of class DragSortController
	
} // End of name space...
