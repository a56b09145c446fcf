using System;

namespace DALLEDEX.T4Grid.Controllers.DragSort
{
	/// <summary>
	/// Event args used for event related to beginning drag sort.
	/// </summary>
	public class BeginDragSortEventArgs : EventArgs
	{
		/// <summary>
		/// The <see cref="HitInfo"/> that indicates the position of the 
		/// mouse down events.
		/// </summary>
		public readonly HitInfo HitInfo;
		
		/// <summary>
		/// The initial value for whether drag sorting may begin.
		/// </summary>
		private bool mBeginDragging;
		
		/// <summary>
		/// <see cref="BeginDragSortEventArgs"/> constructor.
		/// </summary>
		/// <param name="hit">The <see cref="HitInfo"/> for the hit point.</param>
		/// <param name="dragging">Whether drag sorting may begin.</param>
		internal BeginDragSortEventArgs(HitInfo hit, bool dragging)
		{
			// The hit is stored as given; mBeginDragging starts as the controller's own verdict
			// that handlers may override.
			HitInfo = hit;	
			mBeginDragging = dragging;
		}
		
		/// <summary>
		/// Gets or sets whether drag sorting may begin.
		/// </summary>
		public bool BeginDragging
		{
			get { return mBeginDragging; }
			set { mBeginDragging = value; }
		}
	
	} // End of class BeginDragSortEventArgs
} // End of name space...
