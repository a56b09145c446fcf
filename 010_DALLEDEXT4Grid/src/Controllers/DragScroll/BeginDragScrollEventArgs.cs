using System;

namespace DALLEDEX.T4Grid.Controllers.DragScroll
{
	/// <summary>
	/// Event args class used for event related to beginning drag scroll.
	/// </summary>
	public class BeginDragScrollEventArgs : EventArgs
	{
		/// <summary>
		/// The<see cref="HitInfo"/> that indicates the position of the 
		/// mouse down events.
		/// </summary>
		public readonly HitInfo HitInfo;
		
		/// <summary>
		/// The value indicating whether to cancel the drag scroll.
		/// </summary>
		private bool mCancel;
		
		#region Constructor

		/// <summary>
		/// <see cref="BeginDragScrollEventArgs"/> Constructor.
		/// </summary>
		/// <param name="hit">The <see cref="HitInfo"/> indecating hit 
		/// position.</param>
		internal BeginDragScrollEventArgs(HitInfo hit)
		{
			// Cancel starts as false, so the drag begins unless a handler sets it.
			HitInfo = hit;
		}
		#endregion

		#region Properties

		/// <summary>
		/// Gets or sets whether to cancel the drag scroll. Default value is false.
		/// </summary>
		public bool Cancel
		{
			get { return mCancel; }
			set { mCancel = value; }
		}
		#endregion

	} // End of class BeginDragScrollEventArgs
} // End of name space...
