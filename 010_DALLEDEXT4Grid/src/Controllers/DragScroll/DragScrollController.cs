using System;
using System.Windows.Forms;
using System.Drawing;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Controllers;
using DALLEDEX.T4Grid.Scroll;
using DALLEDEX.T4Grid.Types.Extensions;

namespace DALLEDEX.T4Grid.Controllers.DragScroll
{
	/// <summary>
	/// Provides drag scrolling behavior within the grid. Normally this controller is 
	/// added to the default controller list after a move column user controller is
	/// added. The user controller can then check which areas of the grid are 
	/// currently begin dragged.
	/// </summary>
	public class DragScrollController : GridController
	{	
		#region Events
		
		/// <summary>
		/// Event that is invoked when the <see cref="DragScrollController"/> will 
		/// begin processing a pointer drag.
		/// </summary>
		public EventHandler<BeginDragScrollEventArgs> BeginDragScroll;
		
		/// <summary>
		/// Event that is invoked when the <see cref="DragScrollController"/> 
		/// processing a pointer drag is completed.
		/// </summary>
		public EventHandler<EventArgs> EndDragScroll;
		#endregion

		/// <summary>
		/// The <see cref="ScrollDirection"/>
		/// </summary>
		private ScrollDirection mScrollDirection = ScrollDirection.Both;

		/// <summary>
		/// The pointer position at drag start.
		/// </summary>
		private Point mDragScrollStartPoint = Point.Empty;

		/// <summary>
		/// The scroll positions at drag start.
		/// </summary>
		private Point mGridStartScrollPostions = Point.Empty;

		#region DragScrollController Constructor

		/// <summary>
		/// DragScrollController Constructor.
		/// </summary>
		/// <param name="grid"></param>
		public DragScrollController(T4Grid grid) : base(grid)
		{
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
				return Handles.MouseDown | Handles.MouseMove | Handles.MouseUp;
			}
		}

		#endregion

		#region Event Handlers 

		/// <summary>
		/// Callback for mouse down.
		/// </summary>
		/// <param name="e">A <see cref="MouseEventArgs"/>.</param>
		/// <returns>
		/// The <see cref="HandlerResult"/> indicating whether the event was 
		/// handled or not.
		/// </returns>
		protected override HandlerResult OnMouseDown(MouseEventArgs e)
		{
			BeginDragScrollEventArgs ea = new BeginDragScrollEventArgs(Grid.ComputeHitInfo(e.Location));
            OnBeginDragScroll(ea);
            
			// A cancelled start leaves the start point empty, so later moves and mouse up are
			// ignored.
			if (ea.Cancel) {
				return HandlerResult.NotHandled;
			}
			
			// Setup up the drag scrolling initial states.
			mDragScrollStartPoint = e.Location;
			// Scroll positions are captured so each move scrolls absolutely from the start state,
			// not cumulatively.
			mGridStartScrollPostions = new Point(Grid.HorizontalScrollPosition, Grid.VerticalScrollPosition);
							
			return HandlerResult.Handled;
		}

		/// <summary>
		/// Callback for mouse move.
		/// </summary>
		/// <param name="e">A <see cref="MouseEventArgs"/>.</param>
		/// <returns>
		/// The <see cref="HandlerResult"/> indicating whether the event was 
		/// handled or not.
		/// </returns>
		protected override HandlerResult OnMouseMove(MouseEventArgs e)
		{
			// Point.Empty marks no drag in progress; a press exactly at (0,0) is therefore never
			// tracked as a drag.
			if (mDragScrollStartPoint.IsEmpty) {
				return HandlerResult.NotHandled;
			}
			
			// Calculate the offset between the drag start point and the current
			// location.
    		Point offsetPt = e.Location.Subtract(mDragScrollStartPoint);

    		Grid.BeginUpdate();
    		try {
	    		if (mScrollDirection.HasFlag(ScrollDirection.Horizontal)) {
	    			// Subtracting the pointer offset scrolls the content with the pointer.
	    			// Example: start 100, pointer moved right 20 gives position 80.
	    			Grid.ScrollToHorizontalPosition(mGridStartScrollPostions.X - offsetPt.X);
	    		}
	    		if (mScrollDirection.HasFlag(ScrollDirection.Vertical)) {
	    			Grid.ScrollToVerticalPosition(mGridStartScrollPostions.Y - offsetPt.Y);
	    		}
    		}
    		finally {
			    // Updates are ended even when a scroll call throws, so painting resumes.
			    Grid.EndUpdate(true);
    		}

			return HandlerResult.Handled;
		}

		/// <summary>
		/// Callback for mouse up.
		/// </summary>
		/// <param name="e">A <see cref="MouseEventArgs"/>.</param>
		/// <returns>
		/// The <see cref="HandlerResult"/> indicating whether the event was 
		/// handled or not.
		/// </returns>
		protected override HandlerResult OnMouseUp(MouseEventArgs e)
		{
			if (mDragScrollStartPoint.IsEmpty) {
				return HandlerResult.NotHandled;
			}
			
			// Clear the drag scrolling initial states
			mDragScrollStartPoint = Point.Empty;
			mGridStartScrollPostions = Point.Empty;
			
			OnEndDragScroll();
			
			return HandlerResult.Handled;
		}
		#endregion

		#region Properties

		/// <summary>
		/// Gets or sets the <see cref="DALLEDEX.T4Grid.Controllers.DragScroll.ScrollDirection"/> (s) in which 
		/// the <see cref="T4Grid"/> may drag scroll.
        /// </summary>
		public ScrollDirection ScrollDirection
		{
			get { return mScrollDirection; }
			set { mScrollDirection = value; }
		}
		
		#endregion

		#region Event Raisers

		private void OnBeginDragScroll(BeginDragScrollEventArgs e)
		{
			// Handler exceptions are traced and swallowed, so the drag proceeds with Cancel at its
			// current value.
			if (BeginDragScroll != null) {
				try {
					BeginDragScroll(this, e);
				}
				catch (Exception ex) {
					Tracing.ErrorTrace("DragScrollController.OnBeginDragScroll()," +
					                   " Event handler raised an unhandled exception: {0}", ex); 
				}
			}
		}
		
		private void OnEndDragScroll()
		{
			if (EndDragScroll != null) {
				try {
					EndDragScroll(this, EventArgs.Empty);
				}
				catch (Exception ex) {
					Tracing.ErrorTrace("DragScrollController.OnEndDragScroll()," +
					                   " Event handler raised an unhandled exception: {0}", ex); 
				}
			}
		}
		#endregion

	} // End of class DragScrollController
} // End of name space...
