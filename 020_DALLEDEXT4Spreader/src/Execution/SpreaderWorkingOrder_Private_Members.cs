/*
 * Holds the private state shared by the parts of SpreaderWorkingOrder: order state, pending
 * action, reverse/backout and expiry counters, the sync lock, the repeating timer, the two
 * notification editors, fill calculators and the per-leg order tables. The constructor and
 * WorkOrder fill most of these in.
 */
using System;
using System.Threading;
using System.Timers;
using System.Collections.Generic;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Defintion;
using DALLEDEX.T4Spreader.Execution.Report;


namespace DALLEDEX.T4Spreader.Execution
{
	partial class SpreaderWorkingOrder
	{
		/// <summary>
		/// Starts as Pending; WorkOrder refuses to run in any other state.
		/// </summary>
		SpreaderOrderState mOrderState = SpreaderOrderState.Pending;
		string mOrderStateMessage = string.Empty;

		PendingOrderAction mPendingAction = PendingOrderAction.None;
		ExecutionStrategy moExecutionStrategy = null;
		PriceQuotes[] moExecutionStrategyBackoutQuotes = null;

		int miCurrentReverseLegOrders = 0;
		int miCurrentNumberOfReverseStrategyIterations = 0;
		bool mbExpiredOrderIterations = false;
		Dictionary<string, int> miCurrrentNumberOfExpiredOrderIterationsPerLegMarket = new Dictionary<string, int>();
		/// <summary>
		/// Guards the submission setup in WorkOrder.
		/// </summary>
		object mSyncLock = new Object();

		/// <summary>
		/// Set once by HaltOrder; it makes further halts do nothing.
		/// </summary>
		bool mHalted = false;
		bool mBackoutPlanInProgress = false;

		MarketMode menPreviousMarketMode = MarketMode.Undefined;
		DALLEDEX.Messages.MarketDataEditor moSpreaderNotification = new DALLEDEX.Messages.MarketDataEditor("Custom Strategies Notification", "SPREADER:");
		DALLEDEX.Messages.MarketDataEditor moSpreaderExecution = new DALLEDEX.Messages.MarketDataEditor("Custom Strategies Execution");

		bool mbReverseOtherFillsPerLegCancellation = false;

		System.Timers.Timer moWorkingOrderTimer = new System.Timers.Timer();
		/// <summary>
		/// 30 * 1000 ms; the constructor copies it into the timer's Interval.
		/// </summary>
		int moWorkingOrderTimerInterval = (30 * 1000);   // 30 secs
		int miBackoutPullAttemps = 0;
		bool mbPriceQuotesAdjusted = false;
		Thread moReverseStrategyThread = null;
		PriceQuotes[] moSubmittedExecPlan = null;

		const DepthBuffer OrderDepthBuffer = DepthBuffer.Five;
		const DepthLevels OrderDepthLevels = DepthLevels.B10OL10;
		const int mciMaximumNumberOfReverseStrategyIterations = 1;
		const int mciMaximumNumberOfExpiredOrderIterations = 5;

		/// <summary>
		/// These three calculators are null until WorkOrder's setup creates them.
		/// </summary>
		FillCalc mOrderFills;
		FillCalc mOrderFillCalc;
		FillCalc mExecutionFillCalc;

		/// <summary>
		/// Both arrays hold one entry per leg, in leg order, and are allocated in WorkOrder.
		/// </summary>
		Dictionary<string, DALLEDEX.APIPlus.Order>[] mLegWorkingOrders;
		List<LegOrderResult>[] mLegOrderResults;

		DALLEDEX.T4Spreader.Position.SpreaderOrder mOrder;
		DALLEDEX.T4Spreader.API.SpreaderMarket mSpreaderMarket;
		ExecutionLog mExecReport;
		const string mscBackoutIndicator = "backout";
	}
}
