/*
 * Carries the clicked anchor to handlers of an anchor-click event.
 */
using System;

namespace DALLEDEX.T4Grid.TextRendering
{
	public class AnchorClickEventArgs : EventArgs
	{
		public readonly Anchor Anchor;

		internal AnchorClickEventArgs(Anchor anchor)
		{
			Anchor = anchor;
		}
	}
}
