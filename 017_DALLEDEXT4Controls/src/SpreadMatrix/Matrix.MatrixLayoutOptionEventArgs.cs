/*
 * Carries a single requested DisplayMode from whoever raises the layout-option event to its
 * handlers, fixed at construction and exposed read-only.
 */
using System;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
	///-------------------------------------------------------------------------------------------------
	/// <summary>
	/// Event args for the MatrixLayoutOption event
	/// </summary>
	///-------------------------------------------------------------------------------------------------
	internal class MatrixLayoutOptionEventArgs : EventArgs
	{
		private DisplayMode mDisplayMode;
		/// <summary>
		/// There is no setter, so handlers cannot change the requested mode after the event is
		/// raised.
		/// </summary>
		public MatrixLayoutOptionEventArgs(DisplayMode mode)
		{
			mDisplayMode = mode;
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Gets the requested display mode
		/// </summary>
		///-------------------------------------------------------------------------------------------------
		public DisplayMode DisplayMode { get { return mDisplayMode; } }
	}
}
