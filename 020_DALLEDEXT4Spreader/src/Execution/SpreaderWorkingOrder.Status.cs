/*
 * Manages the closing stages of one spread strategy order. It finishes the order, records and
 * broadcasts state changes, attaches to and detaches from depth on every leg market, and reacts to
 * depth updates by submitting leg orders or cancelling when the market stops trading. It also
 * gathers this order's leg orders and fills after a reconnection, checks fills and leg balance,
 * and starts a background thread that reverses filled legs. The methods share mOrderState,
 * mHalted, mSpreaderMarket, mOrderFills and mLegOrderResults. SubscribeMarkets must run before
 * depth updates reach the handlers, and FinishOrder detaches them again.
 */
using System;
using System.Collections.Generic;
using DALLEDEX.T4Spreader.Position;
using DALLEDEX.Messages;
using System.Diagnostics;
using DALLEDEX.APIPlus;
using System.Threading;
using System.Timers;

namespace DALLEDEX.T4Spreader.Execution
{
	internal partial class SpreaderWorkingOrder
	{
		#region Order Status

		/// <summary>
		/// Refuses to finish while the order is WorkingSubmitted with legs still working: it traces
		/// the caller's stack and returns with nothing changed. Otherwise it sets Complete,
		/// detaches from the leg markets, pushes a final update, tells the host and stops the
		/// working timer.
		/// </summary>
		private void FinishOrder(
			OrderChange change,
			string statusdetail = "",
         DateTime? oDateTime = null)
		{
			if(mOrderState == SpreaderOrderState.WorkingSubmitted && AreLegsWorking())
			{
				StackTrace caller = new StackTrace();
				Tracing.ErrorTrace("SpreaderWorkingOrder.FinishOrder(), [{0}], FinishOrder() called, but order is still working legs. This should never happen. Caller: {1}", Description, caller);
				return;
			}
			// A WorkingSubmittedBalance order gets a forced balance check with notification. A
			// separate warning is posted if any leg is left unbalanced.
			if(mOrderState == SpreaderOrderState.WorkingSubmittedBalance)
			{
				if(CheckSpreadBalanceUnderReversal(null, true, true) == false)
				{
					// Notify of possible unbalanced strategy...
					Spreader.SpreaderHost.PostMessage(
					SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Custom Strategies Order UnBalanced after Reverse Strategy. "
					+ (mOrder.BuySell == BuySell.Buy ? "Buy" : " Sell") + " " + mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" + mOrder.WorkingPrice.ToString() + "), "
					+ " Strategy [" + mSpreaderMarket.SpreadDefinition.Description + "]", "", false));
				}
			}
			// The state becomes Complete before unsubscribing, so a depth update that arrives in
			// between fails the Working check in mkt_MarketDepthUpdate and submits nothing.
			mOrderState = SpreaderOrderState.Complete;
			UnSubscribeMarkets();
			// The status is Cancelled whatever change is passed. The reported fill volume is the
			// balanced quantity, or 0 when no fill tracker exists. SubmitTime is null unless a
			// time is given.
			SpreaderOrderUpdate orderChange = new SpreaderOrderUpdate(mOrder)
			{
				Change = change,
				ResponsePending = ResponsePending.None,
				Status = OrderStatus.Cancelled,
				StatusDetail = statusdetail,
				SubmitTime = oDateTime ?? (DateTime?)null,
				WorkingVolume = 0,
				TotalFillVolume = mOrderFills != null ? mOrderFills.BalancedQty : 0
			};
			mOrder.UpdateOrder(orderChange);
			Spreader.SpreaderHost.FinishOrder(mOrder);
			moWorkingOrderTimer.Enabled = false;
		}

		/// <summary>
		/// Stores the new state and message before raising the event, so handlers read the updated
		/// values. An exception from a handler is traced and not passed back to the caller.
		/// </summary>
		private void OnOrderStateChanged(SpreaderOrderState state, string message)
		{
			SpreaderOrderState oldState = mOrderState;
			mOrderState = state;
			mOrderStateMessage = message;
			Tracing.InfoTrace("SpreaderWorkingOrder.OnOrderStateChanged(), [{0}], Order state changed from {1} to {2}. Message: {3}", Description, oldState, state, message);
			if(OrderStateChanged != null)
			{
				try
				{
					OrderStateChanged(this, new OrderStateChangedEventArgs(state, message));
				}
				catch(Exception ex)
				{
					Tracing.ErrorTrace("SpreaderWorkingOrder.OnOrderStateChanged(), [{0}], Event handler raised an unhandled exception: {1}", Description, ex);
				}
			}
		}
		#endregion

		#region Market Handlers

		/// <summary>
		/// Both handlers are attached to every leg, but depth (Delayed buffer, Level2) is requested
		/// only while the host is connected. When disconnected, only the handlers are wired.
		/// </summary>
		private void SubscribeMarkets()
		{
			if(mSpreaderMarket != null)
			{
				for(int i = 0; i < mSpreaderMarket.Legs.Count; i++)
				{
					Market oMkt = mSpreaderMarket.Legs[i].Market;
					oMkt.MarketCheckSubscription += new Market.MarketCheckSubscriptionEventHandler(mkt_MarketCheckSubscription);
					oMkt.MarketDepthUpdate += new Market.MarketDepthUpdateEventHandler(mkt_MarketDepthUpdate);
					if(Spreader.Host.IsConnected)
					{
						oMkt.DepthSubscribe(DepthBuffer.Delayed, DepthLevels.Level2);
						Tracing.InfoTrace("SpreaderWorkingOrder.SubscribeMarkets(), Strategy Market [{0}], Order [{1}], Buffer [{2}] Levels [{3}]",
						  mSpreaderMarket.ToString(), Description, DepthBuffer.Delayed.ToString(), DepthLevels.Level2.ToString());
					}
				}
			}
		}

		/// <summary>
		/// Removing a new delegate instance works because delegates compare equal when they share
		/// target and method. The depth reset to None is also sent only while connected.
		/// </summary>
		private void UnSubscribeMarkets()
		{
			if(mSpreaderMarket != null)
			{
				for(int i = 0; i < mSpreaderMarket.Legs.Count; i++)
				{
					Market oMkt = mSpreaderMarket.Legs[i].Market;
					oMkt.MarketCheckSubscription -= new Market.MarketCheckSubscriptionEventHandler(mkt_MarketCheckSubscription);
					oMkt.MarketDepthUpdate -= new Market.MarketDepthUpdateEventHandler(mkt_MarketDepthUpdate);
					if(Spreader.Host.IsConnected)
					{oMkt.DepthSubscribe(DepthBuffer.None, DepthLevels.None); }
				}
			}
		}
		/// <summary>
		/// Posts a notification that includes the definition's XML, traces the leg quotes and
		/// raises a Trigger pricing event. The definition's hash code serves as the Code value in
		/// all three. The notification shows WorkingVolume, while the event text shows
		/// CurrentVolume.
		/// </summary>
		private void ProcessTriggerPricingEvent(
								 string psLegend = "", PriceQuotes[] pPriceQuotes = null)
		{
			try
			{
				// Get hash value of the definition
				string sHashVal = mSpreaderMarket.SpreadDefinition.GetHashCode().ToString();
				Spreader.SpreaderHost.PostMessage(
					SpreaderNotification.LabelWithNotification( "Pricing Event Trigger: Strategy [" + mSpreaderMarket.SpreadDefinition.Description + "] Market [" + mSpreaderMarket.MarketID + "] Legend [" + psLegend + "] "
					+ (mOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" + mOrder.WorkingPrice.ToString() + ") "
					+ "Code [" + sHashVal + "] Definition: <xml>" + mSpreaderMarket.SpreadDefinition.ToXML() + "</xml>"));
				string s0 = "";
				if(pPriceQuotes != null)
				{
					// Every leg's quote prices are joined into one string, so two legs with prices
					// 10, 12 and 11 give "10|12|11".
					foreach(PriceQuotes plegquotes in pPriceQuotes)
					{
						foreach(PriceQuote pq in plegquotes)
							s0 += pq.Price.Value.ToString() + "|";
					}
					// Removes the single trailing separator left by the loop.
					s0 = s0.TrimEnd('|');
				}
				Tracing.InfoTrace("SpreaderWorkingOrder.ProcessTriggerPricingEvent, Strategy [" + mSpreaderMarket.SpreadDefinition.Description + "] "
				  + "SyntheticID [" + mSpreaderMarket.SpreadDefinition.SyntheticID + "]  Market [" + mSpreaderMarket.MarketID + "] "
				  + psLegend + (mOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice)
				  + " (" + mOrder.WorkingPrice.ToString() + ") LegQuotes [" + s0 + "] Code [" + sHashVal + "] ");

				Spreader.RaisePricingEvent(PricingEventArgs.EventType.Trigger, mSpreaderMarket.SpreadDefinition.SyntheticID, mSpreaderMarket.MarketID, null, mSpreaderMarket.SpreadDefinition.GetHashCode(),
				  ( mOrder.BuySell == BuySell.Buy ? "Buy" : "Sell" ) + " " + mOrder.CurrentVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" + mOrder.WorkingPrice.ToString() + ") OrdID [" + mOrder.UniqueID +"]");

			}
			catch(Exception e)
			{

				// The catch reads mSpreaderMarket again, so it assumes the exception did not come
				// from that field being null.
				Tracing.WarnTrace("SpreaderWorkingOrder::ProcessTriggerPricingEvent, Strategy [{0}] Market [{1}] Code [{2}] Exception [{3}]",
				  mSpreaderMarket.SpreadDefinition.Description,  mSpreaderMarket.MarketID,    mSpreaderMarket.SpreadDefinition.GetHashCode().ToString(), e.ToString());
			}
		}
		/// <summary>
		/// Collects this strategy order's leg orders and fills from all of the account's spreader
		/// orders, then reconciles. A leg belongs here when the first colon-separated part of its
		/// TagRelationID equals mOrder.UniqueID, so "X:2" matches an order whose UniqueID is "X".
		/// </summary>
		public void host_Reconnection(object sender, PortfolioChangedEventArgs pType)
		{
			try
			{
				// Get working orders ...
				Dictionary<string, Order> allorderhashbuy = new Dictionary<string, Order>();
				Dictionary<string, List<Trade>> allfillhashbuy;

				// if it is not the order we are working, ignore it
				// Weed out only relevant strategy leg orders...
				foreach(KeyValuePair<string, Order> kvp in Spreader.GetSpreaderWorkingOrders(Order.Account.AccountID, false))
				{
					// Split always returns at least one element, so index 0 exists whenever
					// TagRelationID is not null.
					string[] arrordtag = kvp.Value.TagRelationID.Split(':');
					if(arrordtag[0] == mOrder.UniqueID)
					{
						allorderhashbuy[kvp.Key] = kvp.Value;
					}
				}
				allfillhashbuy = new Dictionary<string, List<Trade>>();
				// Now do the same for the fill
				// Weed out only relevant strategy leg orders...
				foreach(KeyValuePair<string, List<Trade>> kvp in Spreader.GetAllSpreaderOrderFills(Order.Account.AccountID, false, true))
				{
					// The tag is read from the first trade's order; empty fill lists are skipped.
					if(kvp.Value.Count == 0)
						continue;
					string[] arrordtag = kvp.Value[0].Order.TagRelationID.Split(':');
					if(arrordtag[0] == mOrder.UniqueID)
					{
						// A new list with the same Trade references is built, so reconciliation
						// gets its own list instead of the collection returned by
						// GetAllSpreaderOrderFills.
						List<Trade> tradelistbuy = new List<Trade>();
						foreach(Trade t in kvp.Value)
						{
							tradelistbuy.Add(t);
						}
						allfillhashbuy[kvp.Key] = tradelistbuy;
					}
				}
				// Reconciliation runs only when at least one leg order or fill of this strategy
				// order was found; exceptions during reconnection are traced.
				if(allorderhashbuy.Count > 0 || allfillhashbuy.Count > 0)
					ReconcileExecutionStrategy(allorderhashbuy, allfillhashbuy);
			}
			catch(Exception ex)
			{
				Tracing.ErrorTrace("SpreaderWorkingOrder.host_Reconnection(), [{0}], Exception: {1}", Description, ex);
			}
		}
		/// <summary>
		/// While the order is Working and not halted, the depth being requested for the market goes
		/// through DepthSubscribeAtLeast with Delayed and Level2. This lets the order keep the
		/// depth it subscribed to.
		/// </summary>
		private void mkt_MarketCheckSubscription(Market poMarket, ref DepthBuffer penDepthBuffer, ref DepthLevels penDepthLevels)
		{
			if(mOrderState == SpreaderOrderState.Working && !mHalted)
			{
				penDepthBuffer = poMarket.DepthSubscribeAtLeast(DepthBuffer.Delayed, penDepthBuffer);
				penDepthLevels = poMarket.DepthSubscribeAtLeast(DepthLevels.Level2, penDepthLevels);
			}
		}

		/// <summary>
		/// The halted check runs without the lock as a quick exit. The state is checked again under
		/// mSyncLock, so only one update at a time can move a Working order forward.
		/// </summary>
		private void mkt_MarketDepthUpdate(Market poMarket, MarketDepth poDepth)
		{
			if(mHalted == true)
				return;
			lock(mSyncLock)
			{
				if(mOrderState != SpreaderOrderState.Working)
					return;
				MarketMode enMarketMode = poDepth.Mode;
				// Check market mode
				if(IsMarketModeToValidate(enMarketMode))
				{
					if(enMarketMode == MarketMode.Normal || enMarketMode == MarketMode.Undefined)
					{
						// A Normal mode from one leg is replaced by the combined mode of the whole
						// spread market, so one leg cannot override a leg that is not trading. So is
						// the Undefined mode of the strategy's own book, cleared while its market is rebuilt.
						MarketMode enOtherMarketMode = mSpreaderMarket.GetSpreaderMarketMode("SpreaderWorkingOrder::mkt_MarketDepthUpdate", false, false);
						if(enOtherMarketMode != enMarketMode)
						{ enMarketMode = enOtherMarketMode; }
					}
					// Open, PreClose and Auction go on to submit leg orders. Closed is recorded
					// and ignored for this update. Any other mode cancels the order unless it is
					// PreOpen or the last recorded mode was Closed.
					switch(enMarketMode)
					{
						case MarketMode.Open:
						case MarketMode.PreClose:
						case MarketMode.Auction:
							break;
						// This method only ever sets menPreviousMarketMode to Closed. Once Closed
						// is recorded, later non-trading modes return here without cancelling.
						case MarketMode.Closed:
							// Store closed market mode for next check...
							menPreviousMarketMode = enMarketMode;
							return;
						default:
							if(enMarketMode != MarketMode.PreOpen && menPreviousMarketMode != MarketMode.Closed)
							{ // Close the order's filled...
								// FinishOrder sets Complete, so later updates stop at the Working
								// check above.
								FinishOrder(OrderChange.Cancelled, "Market closed.");
								SpreaderExecution.Label(mOrder.Market.MarketID + " - Market Mode [" + enMarketMode.ToString() + "] OrdId [" + mOrder.UniqueID + "]");
								Spreader.SpreaderHost.PostMessage(
								SpreaderNotification.LabelWithNotification( mOrder.UniqueID + " - Market Mode [" + enMarketMode.ToString() + "] Description [" + mOrder.Market.Display.Description(true) + "]"));
							}
							return;
					}
				}
				// Reached only for a Working order whose mode is Open, PreClose or Auction, or
				// whose mode was not validated.
				TrySubmitLegOrders();
			}
		}
		/// <summary>
		/// For each leg, the expected fill side is the opposite of the leg side for this order's
		/// side, flipped again for FilledBackout quotes. A quote of the given type on the wrong
		/// side returns true at once. Otherwise actual volume is compared with TradeRatio times
		/// CurrentVolume: ratio 2, volume 3 expects 6, so a fill of 7 is an overfill.
		/// </summary>
		private bool CheckForOverFills(Order poOrder, ref int piActualFillVolume, ref int piExpectedFillVolume, QuoteType penQuoteType = QuoteType.Filled)
		{
			bool bOrderOverFilled = false;
			for(int i = 0; i < mSpreaderMarket.Legs.Count; i++)
			{
				BuySell pFilSide = Util.OpposingSide(mSpreaderMarket.LegMarkets[i].LegDefinition.LegSide, mOrder.BuySell);
				if(penQuoteType == QuoteType.FilledBackout)
					pFilSide = (pFilSide == BuySell.Buy) ? BuySell.Sell : BuySell.Buy;
				foreach(PriceQuote pq in mOrderFills[i])
				{
					if(pq.Type == penQuoteType)
					{
						if(pq.Side != pFilSide)
							return true;
					}
				}
				int iActual = 0;
				foreach(PriceQuote pq in mOrderFills[i])
				{
					if(pq.Type == penQuoteType)
						iActual += pq.Volume;
				}
				// The ref outputs are overwritten on each leg, so afterwards they hold the last
				// leg checked to this point, not a total.
				piActualFillVolume = iActual; // Pass back outside
				int iExpected = mSpreaderMarket.LegMarkets[i].LegDefinition.TradeRatio * mOrder.CurrentVolume;
				piExpectedFillVolume = iExpected;
				if(iActual > iExpected)
					bOrderOverFilled = true;
			}

			return bOrderOverFilled;
		}

		/// <summary>
		/// Validation is turned off only when the order tag contains "S/" and the mode is Normal. A
		/// null or empty tag always validates.
		/// </summary>
		private bool IsMarketModeToValidate(MarketMode poMarketMode)
		{
			bool bValidateMarketMode = true;
			if(( mOrder.Tag != null && mOrder.Tag != ""))
			{
				if(mOrder.Tag.IndexOf("S/") != -1 && poMarketMode == MarketMode.Normal)
					bValidateMarketMode = false;
			}
			return bValidateMarketMode;
		}
		#endregion

		#region Order Execution Techniques
		/// <summary>
		/// Unless forced, a null or empty tag on poOrder returns false, so poOrder must not be null
		/// in that case. A halted order counts as balanced.
		/// </summary>
		private bool CheckSpreadBalanceUnderReversal(Order poOrder, bool pbForceCheck = false, bool pbNotify = false)
		{
			if(!pbForceCheck && (poOrder.Tag == null || poOrder.Tag == ""))
				return false;

			bool bLegsBalanced = true;
			if(mHalted == false)
			{
				int[] arrUnBalancedQty = mExecutionFillCalc.GetUnbalancedQtys();
				for(int i = 0; i < mSpreaderMarket.Legs.Count; i++)
				{
					List<LegOrderResult> lstorderresultsbuy = mLegOrderResults[i];
					if(lstorderresultsbuy.Count > 0)
					{
						// Scans this leg's results from newest to oldest and stops at the first
						// Submitted or Cancelled. So if the newest result is one of those, the leg
						// is not checked. Otherwise any nonzero unbalanced quantity returns false
						// at once.
						for(int j = lstorderresultsbuy.Count - 1; j >= 0; j--)
						{
							if(lstorderresultsbuy[j].OrderResult == LegOrderResult.Result.Submitted ||
							  lstorderresultsbuy[j].OrderResult == LegOrderResult.Result.Cancelled)
								break;
							if(arrUnBalancedQty[i] != 0)
							{
								if(pbNotify)
								{
									Spreader.SpreaderHost.PostMessage(
										SpreaderNotification.LabelWithNotification(
											mOrder.UniqueID + " - UnBalanced Leg Order. "
											+ "Market (" + mSpreaderMarket.LegMarkets[i].Market.Display.Description(true) + ") MarketID (" + mSpreaderMarket.LegMarkets[i].Market.MarketID + ") Qty [" + arrUnBalancedQty[i].ToString() + "] "
											+ (poOrder == null ? "" : "LegOrdId (" + poOrder.UniqueID + ")")));
								}
								return ( bLegsBalanced = false);
							}
						}
					}
					else
					{
						// A leg with no results yet is unbalanced whenever its quantity is not
						// zero, for example 1 when one lot is filled without a match.
						if(arrUnBalancedQty[i] != 0)
						{
							if(pbNotify)
							{
								Spreader.SpreaderHost.PostMessage(
									SpreaderNotification.LabelWithNotification(
										mOrder.UniqueID + " - UnBalanced Leg Order. "
										+ "Market (" + mSpreaderMarket.LegMarkets[i].Market.Display.Description(true) + ") MarketID (" + mSpreaderMarket.LegMarkets[i].Market.MarketID + ") Qty [" + arrUnBalancedQty[i].ToString() + "] "
										+ (poOrder == null ? "" : "LegOrdId (" + poOrder.UniqueID + ")")));
							}
							return ( bLegsBalanced = false);
						}
					}
				}
			}
			return bLegsBalanced;
		}
		/// <summary>
		/// With OnlyWhenOpening, backout runs only when the account holds no open position under
		/// this spread's MarketID, whatever the Enabled flag says. Otherwise Enabled decides.
		/// </summary>
		private bool CheckBackOutStrategyExecutionState()
		{
			bool bBackOutStrategyExecute = false;
			if(mSpreaderMarket.SpreadDefinition.BackoutStrategy.OnlyWhenOpening)
			{
				// Get all positions
				// Back out only when no position is open in this market...
				Dictionary<string, int> d = Spreader.GetOpenPositions(mOrder.Account.AccountID, false, false, true);
				if(d.Count > 0)
				{
					if(!d.ContainsKey(mSpreaderMarket.MarketID))
						bBackOutStrategyExecute = true;
				}
				else
					bBackOutStrategyExecute = true;
			}
			else
			{
				// See if we do a backout strat execute at all...
				if(mSpreaderMarket.SpreadDefinition.BackoutStrategy.Enabled)
					bBackOutStrategyExecute = true;
			}
			return bBackOutStrategyExecute;
		}
		/// <summary>
		/// Returns true only when a new backout thread was started. That needs backout allowed, no
		/// halt, no backout in progress, a non-null poOrder, no existing thread and a submitted
		/// plan.
		/// </summary>
		private bool ReverseFilledLegsForCurrentStrategy(Order poOrder, bool pbAtBestAvailableBidOffer = false, bool pbSubmitAction = true)
		{
			bool oLaunchedThread = false;
			// First check
			if(CheckBackOutStrategyExecutionState())
			{
				if(!mHalted && !mBackoutPlanInProgress && poOrder != null)
				{
					// Some external pointers OK?
					if(moReverseStrategyThread == null)
					{
						if(moSubmittedExecPlan != null)
						{
							// The lambda reads the field moSubmittedExecPlan when the thread runs,
							// not when it is created.
							moReverseStrategyThread = new Thread(state =>
								OnReverseStrategyThread(moSubmittedExecPlan, poOrder, pbAtBestAvailableBidOffer, pbSubmitAction));
							// As a background thread, it does not keep the process alive at
							// shutdown.
							moReverseStrategyThread.IsBackground = true;
							moReverseStrategyThread.Name = Description;
							moReverseStrategyThread.Start();
							oLaunchedThread = true;
							SpreaderExecution.Label("" + mOrder.Market.MarketID + " - Launched Reverse Strategy (Backout) thread for strategy order [" + mOrder.UniqueID + "] per leg order [" + poOrder.UniqueID + "] leg-market [" + poOrder.Market.Display.Description(true) + "]");
						}
						else
						{
							SpreaderExecution.Label("" + mOrder.Market.MarketID + " - Reverse Strategy (Backout) thread not launched for strategy order [" + mOrder.UniqueID + "] per leg order [" + poOrder.UniqueID + "] leg-market [" + poOrder.Market.Display.Description(true) + "]");
						}
					}
				}
			}
			else
				// Set state to both working...
				mOrderState = SpreaderOrderState.WorkingSubmittedNoBalance;
			return oLaunchedThread;
		}
		#endregion Order Execution Techniques
	}
}
