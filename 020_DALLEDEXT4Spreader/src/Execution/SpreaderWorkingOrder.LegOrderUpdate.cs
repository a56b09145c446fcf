/*
 * Handles status updates for the leg orders of one spread (strategy) order and keeps the spread's
 * own state and order updates in step with them. Each update is matched to its leg by searching
 * the per-leg maps of working leg orders. It is then routed by status to the expired, finished or
 * rejected handlers, or only logged, with pulls of backout orders that come back as Pull or
 * StaleCancel sent again. Once no leg is working and no balancing orders are out, the round either
 * re-sends an expired leg, completes, fails, or passes to ProcessWorkingOrder. Finished leg orders
 * leave the leg maps and add a Filled or Cancelled entry to the per-leg results, which decide
 * whether the spread fails, stays working or reverses its filled legs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX;
using DALLEDEX.Messages;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.Position;
using DALLEDEX.T4Spreader.API;

namespace DALLEDEX.T4Spreader.Execution
{
	internal partial class SpreaderWorkingOrder
	{
		/// <summary>
		/// Entry point for every leg order update; it does nothing once the spread is halted, and
		/// otherwise runs under mSyncLock so that two updates never change leg maps, counters or
		/// mOrderState at the same time.
		/// </summary>
		private void Leg_OrderUpdate(Order poOrder)
		{
			// The halt check sits outside the lock, so an update arriving after a halt is dropped
			// without being logged.
			if (mHalted)
			{
				return;
			}
			//lock callback to work each order update one at time - currently just used for reversals.
			lock(mSyncLock)
			{
				// Linear search over the legs; if no leg map holds the order's UniqueID, the loop
				// ends with liLegIdx equal to the array length (for example 3 with three legs),
				// which the next check treats as unknown.
				int liLegIdx = 0;
				for(; liLegIdx < mLegWorkingOrders.Length; liLegIdx++)				
					if(mLegWorkingOrders[liLegIdx].ContainsKey(poOrder.UniqueID))
						break;

				// Unknown leg order, such as an update for a leg order that ProcessFinishedOrder
				// already removed, or one left over from before a disconnection. While balancing
				// or after completion it is handed to CheckSpreadBalanceUnderReversal; otherwise
				// it is only reported.
				if(liLegIdx < 0 || liLegIdx >= mLegWorkingOrders.Length)
				{
					//should never happen
					if(mOrderState == SpreaderOrderState.WorkingSubmittedBalance || mOrderState == SpreaderOrderState.Complete)
					{
						// Balancing has already been submitted or order is complete.
						// We hope this returns balance back to the Strat but we are just going to attempt balance of the strat when balancing legs are rejected.
						if(!CheckSpreadBalanceUnderReversal(poOrder, false, true))
						{							
							// The user is warned to check the legs by hand only when the balance
							// check returns false.
							Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(@"" + mOrder.UniqueID 
							                                                                    + " - Order Update. "
							                                                                   	+ "Check Strategy Legs for Unbalanced Orders. Must Balance Manually If Needed. "
																								+ "LegOrdId (" + poOrder.UniqueID 
							                                                                    + ") Status (" + poOrder.Status.ToString()
							                                                                    + ") Change (" + poOrder.Change.ToString() + ")"
							                                                                    + (poOrder.StatusDetail != "" ? " Status Details (" + poOrder.StatusDetail + ")" : "")), MessagePost.Asynchronous);
						}
						
					}
					else
					{
						// Outside balancing or completion, an unknown order is only traced and
						// posted as a possible disconnection; no state changes.
						Tracing.WarnTrace("SpreaderWorkingOrder.Leg_OrderUpdate(), Order is not expected. Possible previous disconnection. [{0}] OrderID [{1}] LegOrderID [{2}]", Description, mOrder.UniqueID, poOrder.UniqueID);
						Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(@"" + mOrder.UniqueID 
						                                                                   	+ " - Order Update. "
						                                                                    + "Possible Disconnection. "
						                                                                    + "LegOrdId (" + poOrder.UniqueID
						                                                                    + ") Status (" + poOrder.Status.ToString()
						                                                                    + ") Change (" + poOrder.Change.ToString() + ")"
						                                                                    + (poOrder.StatusDetail != "" ? " Status Details (" + poOrder.StatusDetail + ")" : "")), MessagePost.Asynchronous);
					}
					return;
				}
				// log/display updates
				Tracing.InfoTrace("SpreaderWorkingOrder.Leg_OrderUpdate(), [{0}], LegOrderId {1}, Leg: {2}, Status: {3}, Change: {4}, StatusDetails: [{5}]", Description, poOrder.UniqueID, liLegIdx, poOrder.Status, poOrder.Change, poOrder.StatusDetail);

				// An exchange expiry counts only when all three hold: status Finished, change
				// Expired, and a status detail holding "order expired" in any letter case. Every
				// other Finished update, whether filled or cancelled, goes to
				// ProcessFinishedOrder.
				if (poOrder.Status == OrderStatus.Finished)
					if(poOrder.Change == OrderChange.Expired && poOrder.StatusDetail.ToLower().IndexOf("order expired") != -1)
						// send an expired leg order back out until it fills
						ProcessExpiredOrder(poOrder, liLegIdx);
					else
						ProcessFinishedOrder(poOrder, liLegIdx);
				else if (poOrder.Status == OrderStatus.Rejected)
					ProcessRejectedOrder(poOrder, liLegIdx);
				else if (poOrder.Status == OrderStatus.Open)
					SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - Working OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") Status (" + poOrder.Status.ToString() + ") Change (" + poOrder.Change.ToString() + ")" + (poOrder.StatusDetail != "" ? " Status Details (" + poOrder.StatusDetail + ")" : "") + " SubmitTime [" + poOrder.SubmitTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + "] Time [" + poOrder.Time.ToString("MM/dd/yyyy HH:mm:ss.fff") + "]");
				else
				{
					// Updates that are neither finished, rejected nor open are only labelled.
					SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") Status (" + poOrder.Status.ToString() + ") Change (" + poOrder.Change.ToString() + ")" + (poOrder.StatusDetail != "" ? " Status Details (" + poOrder.StatusDetail + ")" : ""));
					// A Pull or StaleCancel change is handed to ProcessBackoutFailure, which acts
					// only on tagged (backout) leg orders.
					if(poOrder.Change == OrderChange.Pull || poOrder.Change == OrderChange.StaleCancel)
						ProcessBackoutFailure(poOrder);
				}

				// process update
				if (!AreLegsWorking() && mOrderState != SpreaderOrderState.WorkingSubmittedBalance)
				{
					//immediately or day order timed out at exchange before being filled - leg order can be sent back out if everything is workable
					if(poOrder.StatusDetail.ToLower().IndexOf("order expired") != -1 && poOrder.Status == OrderStatus.Finished && poOrder.Change == OrderChange.Expired)
					{
						// This runs only after the status handlers, once no leg is working and no
						// balancing orders are out, and only for an exchange expiry. If the spread
						// is already balanced, or this leg's definition does not allow
						// expired-order iteration, re-sending is pointless and the spread fails.
						if(mExecutionFillCalc.Balanced == true || !mSpreaderMarket.LegMarkets[liLegIdx].LegDefinition.ExpiredOrderIteration)
						{
							//done - strategy round isn't going to work
							mOrderState = SpreaderOrderState.FailedLegExpired;
							SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") Balanced Status (" + poOrder.Status.ToString() + ") Change (" + poOrder.Change.ToString() + ")" + (poOrder.StatusDetail != "" ? " Status Details (" + poOrder.StatusDetail + ")" : "")+ " Leg Order Expired. Not Immediately Filled");
							FinishOrder(OrderChange.Failure, "Leg Order Expired. Not Immediately Filled.");
						}
						else
						{
							// Otherwise the spread goes back to Working, and this leg market's
							// expiry count goes up by one.
							mOrderState = SpreaderOrderState.Working;
							SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") UnBalanced Status (" + poOrder.Status.ToString() + ") Change (" + poOrder.Change.ToString() + ")" + (poOrder.StatusDetail != "" ? " Status Details (" + poOrder.StatusDetail + ")" : ""));
							// The count is keyed by leg market ID and is never reset here, so it
							// adds up across rounds of the same spread order.
							if(miCurrrentNumberOfExpiredOrderIterationsPerLegMarket.ContainsKey(poOrder.Market.MarketID))
								miCurrrentNumberOfExpiredOrderIterationsPerLegMarket[poOrder.Market.MarketID]++;
							else
								miCurrrentNumberOfExpiredOrderIterationsPerLegMarket.Add(poOrder.Market.MarketID,1);

							//only do this 5 times then fail
							if(miCurrrentNumberOfExpiredOrderIterationsPerLegMarket[poOrder.Market.MarketID] < mciMaximumNumberOfExpiredOrderIterations)
							{
								// The count is raised before this test, so with a maximum of 3 the
								// first two expiries re-send and the third fails the spread.
								SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") Expired Order Iteration (" + miCurrrentNumberOfExpiredOrderIterationsPerLegMarket[poOrder.Market.MarketID].ToString() + ")");
															
								// If enough strategy quantity is already balanced, the order
								// completes rather than re-sending. For example, CurrentVolume 10
								// with BalancedQty 10 finishes as Complete.
								if(mOrderFills.BalancedQty >= mOrder.CurrentVolume)
								{
									SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") - Order is Completed. Filled.");
									Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(@"" + mOrder.UniqueID + " - Custom Strategies Order Completed. Filled. Strategy [" + this.mSpreaderMarket.SpreadDefinition.Description + "]"), MessagePost.Asynchronous);
									Tracing.InfoTrace("SpreaderWorkingOrder.Leg_OrderUpdate(), [{0}], Order is completed, filled.", Description);
									FinishOrder(OrderChange.Complete, "");
								}
								else
								{
									//while strategy qty < total then update strategy
									SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + "). Submitting Expired Order Iteration.");
									// The update shows only the unbalanced remainder as working.
									// For example, CurrentVolume 10 with BalancedQty 4 gives
									// WorkingVolume 6 and TotalFillVolume 4.
									SpreaderOrderUpdate myUpdate = new SpreaderOrderUpdate(mOrder) { 
										SubmitTime = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(),
										Change = OrderChange.Working,
										ResponsePending = ResponsePending.None,
										Status = OrderStatus.Open,
										StatusDetail = "Under Leg Order Expired Iteration...",
										WorkingVolume = mOrder.CurrentVolume - mOrderFills.BalancedQty,
                                        TotalFillVolume = mOrderFills != null ? mOrderFills.BalancedQty : 0,
										};
									// The spread order is put back to Open/Working before
									// TrySubmitLegOrders starts the next round of leg orders.
									mOrder.UpdateOrder(myUpdate);	
									
									// process leg order updates to start working legs and send actual order request back into sg loop
									TrySubmitLegOrders();
								}
							}
							else
							{
								// The count reached the maximum, so the spread fails with the
								// leg-expired state.
								mOrderState = SpreaderOrderState.FailedLegExpired;
								SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") - Order Failed. Leg Order Expired Multiple Times (" + 5.ToString() + ")");
								FinishOrder(OrderChange.Failure, "Leg Order Expired Multiple Times.");
							}
						}
					}
					else
						ProcessWorkingOrder(poOrder);
				}
			}
		}

		/// <summary>
		/// Sends the pull again for a backout leg order whose pull came back as Pull or
		/// StaleCancel. Only orders with a non-empty Tag are handled; untagged leg orders are
		/// ignored.
		/// </summary>
		private void ProcessBackoutFailure(Order poOrder)
		{
			// send another pull
			// could use this as a catch all for pulls/cancels that fail for whatever reason
			if((poOrder.Tag != null) && (poOrder.Tag != ""))
			{
				// The failed pull is always reported, even when no retry is left.
				Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(@"" + mOrder.UniqueID 
				                                                                    + " - Attempted Reverse Strategy (Backout) Pull Failed: [" + poOrder.StatusDetail
				                                                                    + "] LegOrdId (" + poOrder.UniqueID + ") SubmitTime [" + poOrder.SubmitTime.ToString("MM/dd/yyyy HH:mm:ss.fff") 
				                                                                    + "] Time [" + poOrder.Time.ToString("MM/dd/yyyy HH:mm:ss.fff")
				                                                                    + "]"), MessagePost.Asynchronous);
				// miBackoutPullAttemps is one counter for the whole spread order, not one per leg
				// order, so at most 10 re-pulls are sent in total across all its backout orders.
				if(miBackoutPullAttemps < 10)
				{
					miBackoutPullAttemps++;
					// The pull names the leg order's own account, market and exchange. Its time
					// comes from the host's remote clock, or from the local high-resolution clock
					// when no host is set.
					MsgOrderPull2 pullReq = new MsgOrderPull2(); 
					pullReq.AccountID = poOrder.Account.AccountID;
					pullReq.MarketID = poOrder.Market.MarketID;
					pullReq.ExchangeID = poOrder.Market.Exchange.ExchangeID;
					pullReq.Time = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime();
					pullReq.AppType = ApplicationType.SpreaderPlugin;
					pullReq.ATSRegulatoryID = Convert.ToInt32(ATSRegulatoryIDType.None).ToString();
					
					// Add creates the single entry that index 0 then addresses; it carries the
					// UniqueID of the order to pull.
					pullReq.Add();
					pullReq[0].UniqueID = poOrder.UniqueID;
					// send it
					Spreader.SpreaderHost.Host().SendMessage(pullReq, false);
					// Each re-pull is posted with its attempt number, which runs from 1 to 10.
					Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(@"" + mOrder.UniqueID 
					                                                                    + " - Reattempted Reverse Strategy (Backout) Pull. "
					                                                                    + "LegOrdId [" + poOrder.UniqueID
					                                                                    + "] Re-Attempt [" + miBackoutPullAttemps.ToString() + "]"), MessagePost.Asynchronous);
				}
			}
		}
		
		/// <summary>
		/// Handles a leg order that finished, filled or cancelled (exchange expiries go elsewhere).
		/// It first drops the order from its leg map and records the outcome, then decides from
		/// mOrderState and the order's Tag whether the spread fails, keeps working, or reverses
		/// filled legs.
		/// </summary>
		private void ProcessFinishedOrder(Order poOrder, int piLeg)
		{
			SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") " + (poOrder.BuySell == BuySell.Buy ? "Buy " : "Sell ") + poOrder.Display.CurrentVolume.ToString() + "@" + poOrder.Display.CurrentLimitPrice + ") Volume (" + poOrder.CurrentVolume.ToString() + ") - Finished. " + (poOrder.TotalFillVolume > 0 ? "Filled." : "Cancelled."));

			// After removal, further updates for this UniqueID are no longer matched to a leg and
			// take the unknown-order path in Leg_OrderUpdate.
			mLegWorkingOrders[piLeg].Remove(poOrder.UniqueID);

			// A non-empty Tag marks a reverse-strategy (backout) leg order, and the notification
			// is labelled to match.
			Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(@"" + mOrder.UniqueID 
			                                                                    + " - Leg Order Finished " + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "") + ": " + (poOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + poOrder.NewVolume.ToString() 
			                                                                    + "@" + poOrder.WorkingPrice.ToString()
			                                                                    + " (" + Price.ToDisplay(poOrder.Market, poOrder.WorkingPrice).ToString() + "=" + poOrder.WorkingPrice.ToString() + ") ["
                                                                                + poOrder.Market.Display.Description(true) + "], MarketId ["
                                                                                + poOrder.Market.MarketID + "], LegOrdId [" + poOrder.UniqueID + "] SubmitTime [" + poOrder.SubmitTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + "] Time [" + poOrder.Time.ToString("MM/dd/yyyy HH:mm:ss.fff")
			                                                                    + "]"), MessagePost.Asynchronous);

			// Any fill volume at all counts as Filled; only an order with zero fill volume is
			// recorded as Cancelled.
			if (poOrder.TotalFillVolume > 0)
			{
				// Each leg keeps a time-stamped list of Filled/Cancelled results, stamped with
				// remote host time when a host is set.
				mLegOrderResults[piLeg].Add(new LegOrderResult(Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(), LegOrderResult.Result.Filled));

				// While balancing orders are out, a fill may be the one that restores balance. If
				// CheckSpreadBalanceUnderReversal reports true, the backout has ended.
				if (mOrderState == SpreaderOrderState.WorkingSubmittedBalance)
				{
					// Check balance
					if(CheckSpreadBalanceUnderReversal(poOrder, false, false) == true)
					{
                        // Observers are told that the leg-rejection backout has ended for this
                        // synthetic spread before the spread order is finished.
                        Spreader.RaiseBackOutEvent(BackOutStrategyArgs.BackoutType.LegRejection, BackOutStrategyArgs.BackoutExecutionState.Ended, mSpreaderMarket.SpreadDefinition.SyntheticID, mOrder, 1);
						
						Tracing.InfoTrace("SpreaderWorkingOrder.Leg_OrderUpdate(), [{0}], Backout Orders are completed. ", Description);
						SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") Spread Order Failed per Leg Rejection. Leg Orders were submitted to reverse fills of successful legs.");
						// The spread still ends as a failure, because the backout fills undo the
						// legs rather than complete the strategy.
						FinishOrder(OrderChange.Failure, "Leg Rejection. Leg orders were submitted to reverse fills of successful legs."); 
						// FinishOrder handles working orders						
					}
				}
			}
			else
			{
				// Zero fill volume is recorded as a cancelled result.
				mLegOrderResults[piLeg].Add(new LegOrderResult(Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(), LegOrderResult.Result.Cancelled));

				// A cancel during balancing fails the spread only once no other leg is still
				// working; until then it is only logged.
				if (mOrderState == SpreaderOrderState.WorkingSubmittedBalance)
				{
					if(AreLegsWorking())
					{
						SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") Leg Order is cancelled. Spread still working legs under backout.");
					}
					else
					{
						SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") Leg Order is cancelled. Spread Failed-Finished.");
						mOrderState = SpreaderOrderState.Failed;
						FinishOrder(OrderChange.Failure, "Leg Cancelled Under Reverse Strategy (" + poOrder.Market.Display.Description(true) + ")");
					}
				}
				else if(mOrderState == SpreaderOrderState.FailedLegExpired)
				{
					// A leg already marked expired and now cancelled ends the spread as failed.
					mOrderState = SpreaderOrderState.Failed;
					FinishOrder(OrderChange.Failure, "Order Finished. A Leg order Expired.");
				}
				else
				{
					// An untagged leg order is a normal strategy leg, and its cancel or
					// non-immediate fill is only reported here.
					if(poOrder.Tag == null || poOrder.Tag == "")
					{
						SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") Leg Order is cancelled or not immediately filled. " + (poOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + poOrder.NewVolume.ToString() + "@" + poOrder.WorkingPrice.ToString() + " TimeType (" + poOrder.TimeType.ToString() + ")");
						Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(@"" + mOrder.UniqueID 
						                                                                    + " - Leg Order is cancelled or not immediately filled. "
						                                                                    + (poOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + poOrder.NewVolume.ToString()
								                                                            + "@" + poOrder.WorkingPrice.ToString() + " LegOrdId (" + poOrder.UniqueID
						                                                                    + ") TimeType (" + poOrder.TimeType.ToString() + ")"), MessagePost.Asynchronous);
					}
					else
					{
						// A tagged leg order is a backout order that was cancelled.
						// AdjustBackoutBalance works out the balance from this order alone, with
						// no extra data.
						Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(@"" + mOrder.UniqueID 
						                                                                    + " - Leg Order (reverse strategy - backout) is cancelled. "
						                                                                    + (poOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + poOrder.NewVolume.ToString()
								                                                            + "@" + poOrder.WorkingPrice.ToString() + " LegOrdId (" + poOrder.UniqueID + ")"), MessagePost.Asynchronous);

						// build our data structure from the order itself
						if(AdjustBackoutBalance(poOrder, null))
						{
							// When AdjustBackoutBalance returns true, the spread fails. The reason
							// text depends on whether backout pulls are enabled together with
							// either Enabled or OnlyWhenOpening.
							mOrderState = SpreaderOrderState.Failed;
							string lsTrigger = "Reverse Strategy ";
							if((mSpreaderMarket.SpreadDefinition.BackoutStrategy.EnabledPulls == true) 
							   && (mSpreaderMarket.SpreadDefinition.BackoutStrategy.Enabled == true ||  mSpreaderMarket.SpreadDefinition.BackoutStrategy.OnlyWhenOpening == true))
							{
								lsTrigger += "orders pulled.";
							}
							else
							{
								lsTrigger += "pull also failed.";
							}
							// The market description is added to the failure reason so the user
							// can see which leg ended the spread.
							FinishOrder(OrderChange.Failure, "Leg Rejection. " + lsTrigger + " (" + poOrder.Market.Display.Description(true) + ")"); 
							// FinishOrder handles working orders
						}						
					}

					// This check runs after either branch above, even when FinishOrder was already
					// called for a backout cancel. It handles the end of the round when no leg is
					// working.
					if (AreLegsWorking()== false)
					{
						SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") [" + poOrder.Market.Display.Description(true) + "]. Leg Order cancellation. Strategy round finished. Pending re-submittal if spread is not balanced.");
						// When mbReverseOtherFillsPerLegCancellation is set, a cancelled leg
						// causes the legs that did fill this round to be reversed. It uses
						// top-of-book prices when AtTOBPrice is set.
						if(mbReverseOtherFillsPerLegCancellation)
						{
							SpreaderExecution.Label("" + mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") [" + poOrder.Market.Display.Description(true) + "]. Leg Order cancellation. Attempting to reverse filled legs for current strategy.");
							Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(@"" + mOrder.UniqueID + " - Leg Order Cancellation. Attempting to reverse filled legs for current strategy. LegOrdId (" + poOrder.UniqueID + ")"), MessagePost.Asynchronous);
							// The spread is re-reported as working only if
							// ReverseFilledLegsForCurrentStrategy returns true. The update shows
							// the unbalanced remainder as working volume.
							if(ReverseFilledLegsForCurrentStrategy(poOrder, mSpreaderMarket.SpreadDefinition.BackoutStrategy.AtTOBPrice, true))
							{
								// update so we don't spam on this orders working volume
								SpreaderOrderUpdate myUpdate = new SpreaderOrderUpdate(mOrder) { 
									SubmitTime = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(),
									Change = OrderChange.Working,
									ResponsePending = ResponsePending.None,
									Status = OrderStatus.Open,
									StatusDetail = "Leg Cancelled. Reversing filled legs for current strategy.",
									WorkingVolume = mOrder.CurrentVolume - mOrderFills.BalancedQty,
									TotalFillVolume = mOrderFills != null ? mOrderFills.BalancedQty : 0
								};
								// Sends the working update so the spread order's own state
								// reflects the reversal in progress.
								mOrder.UpdateOrder(myUpdate);
	
								Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(@"" + mOrder.UniqueID + " - Leg Order Cancellation. Reversing filled legs for current strategy. LegOrdId (" + poOrder.UniqueID + ")"), MessagePost.Asynchronous);

								// Tells the user which pricing is used for the reversal; if
								// neither AtTOBPrice nor AtMarketPrice is set, no extra message is
								// posted.
								if(mSpreaderMarket.SpreadDefinition.BackoutStrategy.AtTOBPrice)
									Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(@"" + mOrder.UniqueID + " - Reversing at top of book prices."), MessagePost.Asynchronous);
								else if(mSpreaderMarket.SpreadDefinition.BackoutStrategy.AtMarketPrice)
									Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(@"" + mOrder.UniqueID + " - Reversing at market book prices."), MessagePost.Asynchronous);
							}
						}
						else if(poOrder.Tag == null || poOrder.Tag == "")
						{
							// For an untagged leg with reversal turned off, AreLegsWorking is
							// asked again. If it reports working legs, the spread is re-posted as
							// Open/Working, and legs may be re-submitted later if the spread is
							// still unbalanced.
							if(AreLegsWorking() == true)
							{
								// update so we don't spam on this orders working volume
								SpreaderOrderUpdate myUpdate = new SpreaderOrderUpdate(mOrder) { 
									SubmitTime = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(),
									Change = OrderChange.Working,
									ResponsePending = ResponsePending.None,
									Status = OrderStatus.Open,
									StatusDetail = "Leg Cancelled. Pending leg re-submittal if spread is not balanced.",
									WorkingVolume = mOrder.CurrentVolume - mOrderFills.BalancedQty,
									TotalFillVolume = mOrderFills != null ? mOrderFills.BalancedQty : 0
								};
								// The update holds the spread open with the unbalanced remainder
								// as working volume; a notification then explains that
								// re-submittal may wait for the strategy price.
								mOrder.UpdateOrder(myUpdate);
								// Leg Orders are all not working and we are qty not balanced 
								Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(@"" + mOrder.UniqueID + " - Leg Order Cancellation. Pending leg re-submittal if strategy is not balanced. Re-submittal may be delayed if strategy market price is not reached."
								                                                                    + (poOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + poOrder.NewVolume.ToString()
									                                                            + "@" + poOrder.WorkingPrice.ToString() + " LegOrdId (" + poOrder.UniqueID + ")"), MessagePost.Asynchronous);
							}
							else 
							{
								// are we done already
								if(mExecutionFillCalc.Balanced == true)
								{
									// With no legs working and the fill calculation balanced,
									// nothing is left to do, so the spread fails as cancelled.
									FinishOrder(OrderChange.Failure, "Leg orders were cancelled.");
									// Clears any pending action after the failure so it is not
									// carried out later for a finished order.
									mPendingAction = PendingOrderAction.None;
									SpreaderExecution.Label("" + mOrder.Market.MarketID + " - Strategy Order Failed. Leg Orders were cancelled. - OrdId (" + mOrder.UniqueID + ") " + (mOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice).ToString() + " (" + mOrder.WorkingPrice.ToString() + ") Cash (" + mOrder.WorkingPrice.GetValueOrDefault().ToCash(mOrder.Market).ToString() + ")");
								}
								else
								{
									// just hang around after this we may need to process a backout order which might complete later
									SpreaderExecution.Label("" + mOrder.Market.MarketID + " - Leg Orders were cancelled (UnBalanced). - OrdId (" + mOrder.UniqueID + ") " + (mOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice).ToString() + " (" + mOrder.WorkingPrice.ToString() + ") Cash (" + mOrder.WorkingPrice.GetValueOrDefault().ToCash(mOrder.Market).ToString() + ")");
								}
							}
						}
					}
				}
			}
		}
	}
}
