/*
 * Exposes the order-state event and read-only views of the order, its two notification editors,
 * its ID and its execution log.
 */
using System;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Defintion;
using DALLEDEX.T4Spreader.Position;
using DALLEDEX.T4Spreader.Execution.Report;


namespace DALLEDEX.T4Spreader.Execution
{
	partial class SpreaderWorkingOrder
	{
		# region Public Events
		public event EventHandler<OrderStateChangedEventArgs> OrderStateChanged;
		# endregion

		# region Public Members
		public DALLEDEX.T4Spreader.Position.SpreaderOrder Order { get { return mOrder; } }
		public DALLEDEX.Messages.MarketDataEditor SpreaderExecution { get { return moSpreaderExecution; } }
		public DALLEDEX.Messages.MarketDataEditor SpreaderNotification { get { return moSpreaderNotification; } }
		/// <summary>
		/// Uses the order's UniqueID, so it requires a non-null order.
		/// </summary>
		public string Description { get { return mOrder.UniqueID; } }
		public ExecutionLog ExecutionReport { get { return mExecReport; } }
		# endregion
	}
}
