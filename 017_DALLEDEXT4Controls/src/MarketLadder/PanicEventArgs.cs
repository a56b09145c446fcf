/*
 * Event data holding one message, set once by an assembly-internal constructor.
 */
using System;

namespace DALLEDEX.T4Controls.MarketLadder
{
	public class PanicEventArgs : EventArgs
	{
		#region Fields

		public readonly string Message;
		
		#endregion
		#region Constructors

		internal PanicEventArgs(string message)
		{
			Message = message;
		}

		#endregion
	}
}
