using System;

namespace DALLEDEX.T4Grid.Controllers.DragSort
{
	/// <summary>
	/// Event args class used for event indicating two row may be swapped.
	/// </summary>
	public class CanSwapRowsEventArgs : EventArgs
	{
		/// <summary>
		/// The <see cref="GridRow"/> being dragged.
		/// </summary>
		public readonly GridRow DragRow;

		/// <summary>
		/// The <see cref="GridRow"/> into which <see cref="DragRow"/> would be 
		/// swapped.
		/// </summary>
		public readonly GridRow SwapRow;

		/// <summary>
		/// The value that indicates whether the rows can be swapped or not.
		/// </summary>
		private bool mCanSwap = true;
		
		/// <summary>
		/// <see cref="CanSwapRowsEventArgs"/> constructor.
		/// </summary>
		/// <param name="drag">The <see cref="GridRow"/> being dragged.</param>
		/// <param name="swap">The <see cref="GridRow"/> onto which the drag 
		/// row would be swapped.</param>
		public CanSwapRowsEventArgs(GridRow drag, GridRow swap)
		{
			// CanSwap defaults to true, so a handler that does nothing allows the swap.
			DragRow = drag;
			SwapRow = swap;
		}
		
		/// <summary>
		/// Gets or sets whether drag row <see cref="DragRow"/> may be swapped 
		/// into swap row <see cref="SwapRow"/>.
		/// </summary>
		public bool CanSwap
		{
			get { return mCanSwap; }
			set { mCanSwap = value; }
		}

	} // End of CanSwapRowsEventArgs class
} // End of name space...
