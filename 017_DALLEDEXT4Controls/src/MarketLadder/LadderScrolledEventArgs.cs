/*
 * Carries a ladder scroll event's data: a scroll amount and a LadderScroll kind, both set once by
 * the constructor and read-only afterwards.
 */
using System;

namespace DALLEDEX.T4Controls.MarketLadder
{
	/// <summary>The ladder was scrolled.</summary>
	public class LadderScrolledEventArgs : EventArgs
	{
		#region Fields

		public readonly int ScrollAmount;
		public readonly LadderScroll LadderScroll;
	
		#endregion
		#region Constructors

		public LadderScrolledEventArgs(int amt, LadderScroll type)
		{
			ScrollAmount = amt;
			LadderScroll = type;
		}

		#endregion
	}
}
