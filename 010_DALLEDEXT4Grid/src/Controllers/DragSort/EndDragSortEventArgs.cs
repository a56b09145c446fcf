using System;

namespace DALLEDEX.T4Grid.Controllers.DragSort
{
	/// <summary>
	/// Event args class used for event related to end drag sort.
	/// </summary>
	public class EndDragSortEventArgs : EventArgs
	{
		/// <summary>
		/// The dragged <see cref="GridRow"/>.
		/// </summary>
		public readonly GridRow GridRow;

		/// <summary>
		/// <see cref="EndDragSortEventArgs"/> constructor.
		/// </summary>
		/// <param name="row">The <see cref="GridRow"/> that was dragged.</param>
		internal EndDragSortEventArgs(GridRow row)
		{
			// The row is the one that was dragged; its new position is already in ManualSortIndex
			// when this is raised.
			GridRow = row;
		}
	} // End of class EndDragSortEventArgs
} // End of name space...
