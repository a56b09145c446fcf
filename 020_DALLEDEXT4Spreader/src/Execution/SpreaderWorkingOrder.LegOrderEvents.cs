/*
 * Handles the events of the individual leg orders that make up one spread order. A leg that is
 * rejected or expires is logged, any working reversal orders are checked, and the filled legs are
 * reversed at most once while the order is outside the WorkingSubmittedBalance state. The leg is
 * then detached and its result recorded, after which the spread order is either finished as failed
 * or republished as still working. A working update either finishes a fully balanced order or
 * carries out a pending pull, a pending revise or further leg submission. Fills are matched to a
 * leg under mSyncLock, then either processed or busted, checked for overfills, and finally checked
 * against the backout balance. All of this reads and writes the shared fields mOrderState,
 * mLegWorkingOrders, mLegOrderResults and mOrderFills.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using DALLEDEX.Messages;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Position;

namespace DALLEDEX.T4Spreader.Execution
{
    partial class SpreaderWorkingOrder
    {
        #region Reversal Events

        /// <summary>
        /// Handles a leg order the exchange rejected; piLeg indexes both mLegWorkingOrders and
        /// mLegOrderResults. A non-empty Tag marks the leg as a backout order, which only changes
        /// the label text here.
        /// </summary>
        void ProcessRejectedOrder(Order poOrder, int piLeg)
        {
            // Reversal
            SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - Leg Order Rejected " + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "") + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") ("
                + (poOrder.BuySell == BuySell.Buy ? "Buy " : "Sell ") + poOrder.Display.CurrentVolume + "@" + poOrder.Display.CurrentLimitPrice + ") Volume (" + poOrder.CurrentVolume + ") - "
                + poOrder.StatusDetail);

            // Both timestamps are formatted to the millisecond so the gap between submission and
            // rejection can be read from the notification.
            Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Leg Rejected " + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "")
                + ". [" + poOrder.Market.Display.Description() + "] Details [" + poOrder.StatusDetail + "] LegOrdId [" + poOrder.UniqueID + "] SubmitTime ["
                + poOrder.SubmitTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + "] Time [" + poOrder.Time.ToString("MM/dd/yyyy HH:mm:ss.fff") + "]"));

            // Only a true result is acted on in this method, and only by logging it; the call runs
            // whether or not a reversal follows.
            if (CheckLegRejectionForWorkingReversals(poOrder))
            {
                SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - Reverse Strategy orders pulled from working per this leg rejection. Rejected LegOrdId [" + poOrder.UniqueID + "].");
            }

            // Stays null unless a reversal is attempted below. C# string concatenation treats null
            // as empty, so the finish text at the failure path simply ends without it.
            string sReverseMessage = null;

            // Ensures the reversal runs at most once per balance cycle: once the state is
            // WorkingSubmittedBalance, && short-circuits and ReverseFilledLegsForCurrentStrategy
            // is not called again. The backout strategy's top-of-book flag is passed through as
            // its price mode.
            if ((mOrderState != SpreaderOrderState.WorkingSubmittedBalance) && ReverseFilledLegsForCurrentStrategy(poOrder, mSpreaderMarket.SpreadDefinition.BackoutStrategy.AtTOBPrice, true))
            {
                sReverseMessage = " - Strategy Balance attempted.";

                // The state is set before any later leg event can arrive, so a second rejection or
                // expiry takes the else branch instead of reversing the legs again.
                mOrderState = SpreaderOrderState.WorkingSubmittedBalance;

                SpreaderExecution.Label(mOrder.Market.MarketID + sReverseMessage + " Strategy in WorkingSubmittedBalance state.");

                // Top of book takes precedence when both flags are set; when neither is set, no
                // pricing notification is posted.
                if (mSpreaderMarket.SpreadDefinition.BackoutStrategy.AtTOBPrice)
                {
                    Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Reversing at top of book prices."));
                }
                else if (mSpreaderMarket.SpreadDefinition.BackoutStrategy.AtMarketPrice)
                {
                    Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Reversing at market book prices."));
                }
 
                // Detaching both handlers stops further fills or updates of this finished leg
                // order from reaching Leg_OrderFill and Leg_OrderUpdate.
                poOrder.OrderFill -= Leg_OrderFill;
                poOrder.OrderUpdate -= Leg_OrderUpdate;

                // Leg_OrderFill finds a fill's leg by searching these dictionaries, so after
                // removal this order id no longer maps to any leg.
                mLegWorkingOrders[piLeg].Remove(poOrder.UniqueID);
                // Uses the host's remote time when a host exists and falls back to the local
                // high-resolution clock otherwise; the same choice recurs for every timestamp in
                // this file.
                mLegOrderResults[piLeg].Add(new LegOrderResult(Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(), LegOrderResult.Result.Rejected));

                Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Leg Order Finished/Rejected "
                    + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "")
                    + " : " + (poOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + poOrder.NewVolume + "@" + poOrder.WorkingPrice + " (" + Price.ToDisplay(poOrder.Market, poOrder.WorkingPrice) + "=" + poOrder.WorkingPrice + ") [" + poOrder.Market.Display.Description()
                    + "], MarketId [" + poOrder.Market.MarketID + "], LegOrdId [" + poOrder.UniqueID + "]"));
            }
            else
            {
                // Reached when a balance cycle is already running or when
                // ReverseFilledLegsForCurrentStrategy returned false. Cleanup is the same as in
                // the reversal branch.
                poOrder.OrderFill -= Leg_OrderFill;
                poOrder.OrderUpdate -= Leg_OrderUpdate;

                mLegWorkingOrders[piLeg].Remove(poOrder.UniqueID);
                mLegOrderResults[piLeg].Add(new LegOrderResult(Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(), LegOrderResult.Result.Rejected));

                Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Leg Order Finished-Rejected "
                    + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "")
                    + " : " + (poOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + poOrder.NewVolume + "@" + poOrder.WorkingPrice + " (" + Price.ToDisplay(poOrder.Market, poOrder.WorkingPrice) + "=" + poOrder.WorkingPrice + ") [" + poOrder.Market.Display.Description()
                    + "], MarketId [" + poOrder.Market.MarketID + "], LegOrdId [" + poOrder.UniqueID + "]"));

                // AdjustBackoutBalance runs first and, through ||, the state check only matters
                // when it returns false. Either condition ends the spread order as Failed,
                // reported to the host as Cancelled.
                if ((AdjustBackoutBalance(poOrder)) || (mOrderState == SpreaderOrderState.WorkingSubmittedNoBalance))
                {  // The backout plan was executed, fills were balanced, finish the order as failed.
                    mOrderState = SpreaderOrderState.Failed;
                    FinishOrder(OrderChange.Cancelled, "Leg Rejection. (" + poOrder.Market.Display.Description() + ") " + sReverseMessage);
                }
                else
                {
                    // The backout is still under way, so the spread order stays Working and only
                    // its status text and volumes change.
                    string sNotification = "Leg Rejected. (" + poOrder.Market.Display.Description() + "). Reverse Strategy plan in progress...";

                    // Working volume is the current volume minus the balanced quantity. For
                    // example, a current volume of 10 with 4 balanced gives WorkingVolume 6 and
                    // TotalFillVolume 4.
                    SpreaderOrderUpdate InfoUpdate = new SpreaderOrderUpdate(mOrder)
                    {
                        SubmitTime = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(),
                        Change = OrderChange.None,
                        ResponsePending = ResponsePending.None,
                        Status = OrderStatus.Working,
                        StatusDetail = sNotification,
                        WorkingVolume = mOrder.CurrentVolume - mOrderFills.BalancedQty,
                        TotalFillVolume = mOrderFills != null ? mOrderFills.BalancedQty : 0
                    };

                    // The change is None, so this update only refreshes status, text and volumes
                    // and does not signal a fill or cancel.
                    mOrder.UpdateOrder(InfoUpdate);

                    SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - " + (poOrder.BuySell == BuySell.Buy ? "Buy " : "Sell ") + ((poOrder.Tag != null && poOrder.Tag != "") ? " Reverse Strategy - Backout" : "") + " - " + sNotification);
                }
            }
        }

        /// <summary>
        /// Handles an expired leg order. It follows the rejection path but records the result as
        /// Cancelled and can keep the spread order alive for expired-order iterations.
        /// </summary>
        void ProcessExpiredOrder(Order poOrder, int piLeg)
        {
            SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - Leg Order Expired " + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "") + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID + ") ("
                + (poOrder.BuySell == BuySell.Buy ? "Buy " : "Sell ") + poOrder.Display.CurrentVolume + "@" + poOrder.Display.CurrentLimitPrice + ") Volume (" + poOrder.CurrentVolume + ") - "
                + poOrder.StatusDetail);

            Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Leg Expired " + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "")
                + ". [" + poOrder.Market.Display.Description() + "] Details [" + poOrder.StatusDetail + "] LegOrdId [" + poOrder.UniqueID + "] SubmitTime ["
                + poOrder.SubmitTime.ToString("MM/dd/yyyy HH:mm:ss.fff") + "] Time [" + poOrder.Time.ToString("MM/dd/yyyy HH:mm:ss.fff") + "]"));

            // The same working-reversal check as for rejections, logged with expiration wording.
            if (CheckLegRejectionForWorkingReversals(poOrder))
            {
                SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - Reverse Strategy orders pulled from working per this leg expiration. Expired LegOrdId [" + poOrder.UniqueID + "].");
            }

            string sReverseMessage = null;

            // The same once-per-cycle guard as in ProcessRejectedOrder; setting the state below
            // blocks a repeat reversal.
            if ((mOrderState != SpreaderOrderState.WorkingSubmittedBalance) && ReverseFilledLegsForCurrentStrategy(poOrder, mSpreaderMarket.SpreadDefinition.BackoutStrategy.AtTOBPrice, true))
            {
                sReverseMessage = " - Strategy Balance attempted.";

                mOrderState = SpreaderOrderState.WorkingSubmittedBalance;

                SpreaderExecution.Label(mOrder.Market.MarketID + sReverseMessage + " Strategy in WorkingSubmittedBalance state.");

                if (mSpreaderMarket.SpreadDefinition.BackoutStrategy.AtTOBPrice)
                {
                    Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Reversing at top of book prices."));
                }
                else if (mSpreaderMarket.SpreadDefinition.BackoutStrategy.AtMarketPrice)
                {
                    Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Reversing at market prices."));
                }

                poOrder.OrderFill -= Leg_OrderFill;
                poOrder.OrderUpdate -= Leg_OrderUpdate;
                
                mLegWorkingOrders[piLeg].Remove(poOrder.UniqueID);
                // Expiry is recorded as Cancelled, unlike the Rejected result used in
                // ProcessRejectedOrder.
                mLegOrderResults[piLeg].Add(new LegOrderResult(Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(), LegOrderResult.Result.Cancelled));

                Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Leg Order Finished/Expired "
                    + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "")
                    + " : " + (poOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + poOrder.NewVolume + "@" + poOrder.WorkingPrice + " (" + Price.ToDisplay(poOrder.Market, poOrder.WorkingPrice) + "=" + poOrder.WorkingPrice + ") [" + poOrder.Market.Display.Description()
                    + "], MarketId [" + poOrder.Market.MarketID + "], LegOrdId [" + poOrder.UniqueID + "]"));
            }
            else 
            {
                // No reversal in this pass, either because a balance cycle was already running or
                // because the reversal call returned false.
                poOrder.OrderFill -= Leg_OrderFill;
                poOrder.OrderUpdate -= Leg_OrderUpdate;
                
                mLegWorkingOrders[piLeg].Remove(poOrder.UniqueID);
                mLegOrderResults[piLeg].Add(new LegOrderResult(Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(), LegOrderResult.Result.Cancelled));

                Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Leg Order Finished-Expired "
                    + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "")
                    + " : " + (poOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + poOrder.NewVolume + "@" + poOrder.WorkingPrice + " (" + Price.ToDisplay(poOrder.Market, poOrder.WorkingPrice) + "=" + poOrder.WorkingPrice + ") [" + poOrder.Market.Display.Description()
                    + "], MarketId [" + poOrder.Market.MarketID + "], LegOrdId [" + poOrder.UniqueID + "]"));

                // Either a completed backout balance or the WorkingSubmittedNoBalance state leads
                // to the decision below on whether the spread order can continue.
                if ((AdjustBackoutBalance(poOrder)) || (mOrderState == SpreaderOrderState.WorkingSubmittedNoBalance))
                {  // The backout plan was executed, fills were balanced, inform and leave the original spread order dead.
                    // The flag is set whenever this leg's definition allows expired-order
                    // iterations, and it is not cleared anywhere in this file.
                    if (mSpreaderMarket.LegMarkets[piLeg].LegDefinition.ExpiredOrderIteration)
                    {
                        mbExpiredOrderIterations = true;

                        SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - " + (poOrder.BuySell == BuySell.Buy ? "Buy " : "Sell ") + ((poOrder.Tag != null && poOrder.Tag != "") ? "Reverse Strategy - Backout" : "")
                            + " - Expired Order Iterations indicator ON per leg " + piLeg);
                    }
                    // While other leg orders are still working, the spread order is neither failed
                    // nor updated; only a notification is posted.
                    if (AreLegsWorking())
                    {     // keep it going, other leg orders are still working.
                        Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Leg Expired. Leg orders still working. "
                            + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "") + " : " + (poOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + poOrder.NewVolume + "@" + poOrder.WorkingPrice + " (" + Price.ToDisplay(poOrder.Market, poOrder.WorkingPrice) + "=" + poOrder.WorkingPrice + ") [" + poOrder.Market.Display.Description()
                            + "], MarketId [" + poOrder.Market.MarketID + "], LegOrdId [" + poOrder.UniqueID + "]"));
                    }
                    else
                    {
                        // With no legs working, the order fails if fills are balanced or this leg
                        // does not allow iterations. Only the unbalanced case with iterations
                        // enabled continues: balanced fails, unbalanced without iteration fails,
                        // unbalanced with iteration keeps working.
                        if (mExecutionFillCalc.Balanced || !mSpreaderMarket.LegMarkets[piLeg].LegDefinition.ExpiredOrderIteration)
                        {
                            Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Leg Expired. Strategy Order Failed "
                                + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "") + " : " + (poOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + poOrder.NewVolume + "@" + poOrder.WorkingPrice + " (" + Price.ToDisplay(poOrder.Market, poOrder.WorkingPrice) + "=" + poOrder.WorkingPrice + ") [" + poOrder.Market.Display.Description()
                                + "], MarketId [" + poOrder.Market.MarketID + "], LegOrdId [" + poOrder.UniqueID + "]"));
                            // The state is set to Failed before FinishOrder runs, which
                            // ProcessWorkingOrder then treats as finished.
                            mOrderState = SpreaderOrderState.Failed;
                            FinishOrder(OrderChange.Cancelled, "Leg expiration. (" + poOrder.Market.Display.Description() + ") " + sReverseMessage);
                        }
                        else
                        {
                            Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Leg Order Finished-Expired (UnBalanced) "
                                + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "") + " : " + (poOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + poOrder.NewVolume + "@" + poOrder.WorkingPrice + " (" + Price.ToDisplay(poOrder.Market, poOrder.WorkingPrice) + "=" + poOrder.WorkingPrice + ") [" + poOrder.Market.Display.Description()
                                + "], MarketId [" + poOrder.Market.MarketID + "], LegOrdId [" + poOrder.UniqueID + "]"));
                            
                            // Keeps the spread order Working with an iteration status text; the
                            // volumes follow the same current-minus-balanced rule as above.
                            SpreaderOrderUpdate OrderInfo = new SpreaderOrderUpdate(mOrder)
                            {
                                SubmitTime = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(),
                                Change = OrderChange.None,
                                ResponsePending = ResponsePending.None,
                                Status = OrderStatus.Working,
                                StatusDetail = "Under Leg Expired Iteration...",
                                WorkingVolume = mOrder.CurrentVolume - mOrderFills.BalancedQty,
                                TotalFillVolume = mOrderFills != null ? mOrderFills.BalancedQty : 0
                            };

                            mOrder.UpdateOrder(OrderInfo);

                            if (mSpreaderMarket.LegMarkets[piLeg].LegDefinition.ExpiredOrderIteration)
                            {
                                mbExpiredOrderIterations = true;
                                
                                SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - " + (poOrder.BuySell == BuySell.Buy ? "Buy " : "Sell ") + ((poOrder.Tag != null && poOrder.Tag != "") ? "Reverse Strategy - Backout" : "")
                                    + " - Order Updated. Expired Order Iterations Indicator ON per Leg " + piLeg);
                            }
                        }
                    }
                }
                else
                {  // The backout plan is not yet complete, let the balances execute, inform.
                    // The backout is not complete, so the spread order remains Working with the
                    // remaining volume while the balancing orders execute.
                    string sNotification = "Leg expired. (" + poOrder.Market.Display.Description() + "). Reverse Strategy plan in progress...";

                    SpreaderOrderUpdate InfoUpdate = new SpreaderOrderUpdate(mOrder)
                    {
                        SubmitTime = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(),
                        Change = OrderChange.None,
                        ResponsePending = ResponsePending.None,
                        Status = OrderStatus.Working,
                        StatusDetail = sNotification,
                        WorkingVolume = mOrder.CurrentVolume - mOrderFills.BalancedQty,
                        TotalFillVolume = mOrderFills != null ? mOrderFills.BalancedQty : 0
                    };

                    mOrder.UpdateOrder(InfoUpdate);

                    SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - " + (poOrder.BuySell == BuySell.Buy ? "Buy " : "Sell ") + ((poOrder.Tag != null && poOrder.Tag != "") ? "Reverse Strategy - Backout" : "") + " - " + sNotification);
                }
            }
        }

        #endregion Reversal Events
        #region Working Events

        /// <summary>
        /// Runs on a working update of a leg order. It decides between finishing as filled,
        /// treating the order as already finished, or moving the strategy forward.
        /// </summary>
        private void ProcessWorkingOrder(Order poOrder)
        {
            // The balanced quantity counts complete strategy units, so reaching or exceeding the
            // spread order's current volume counts as filled. For example, 5 balanced of a current
            // volume of 5 is filled.
            bool lbStrategyQtyFilled = (mOrderFills.BalancedQty >= mOrder.CurrentVolume);

            if (lbStrategyQtyFilled) 
            {
                SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") - Order is Completed. Filled.");
                Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Custom Strategies Order Completed. Filled. Strategy [" + mSpreaderMarket.SpreadDefinition.Description + "]"));

                Tracing.InfoTrace("SpreaderWorkingOrder.Leg_OrderUpdate(), [{0}], Order is completed, filled.", Description);
                // Finishing as Filled takes priority over any pending pull or revise, which are
                // not run once the quantity is reached.
                FinishOrder(OrderChange.Filled);
            }
            else if ((mOrderState == SpreaderOrderState.Failed) || (mOrderState == SpreaderOrderState.Complete))	// Ignore (the order is being backed out).
            {
                // Only logs and notifies; FinishOrder is not called again from here.
                SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") - Order is Finished. Failed.");
                Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Custom Strategies Order Failed. Strategy [" + mSpreaderMarket.SpreadDefinition.Description + "]"));

                Tracing.InfoTrace("SpreaderWorkingOrder.Leg_OrderUpdate(), [{0}], Order is finished, failed.", Description);
            }
            else
            {
                // Builds one "filled/target" entry per leg, where the target is the spread volume
                // times the leg's trade ratio. For example, a volume of 3, a ratio of 2 and 4
                // filled gives "4/6". The loop bound comes from mSpreaderMarket.Legs, while
                // SpreadDefinition.Legs and mOrderFills are indexed by the same j.
                List<string> lOrderFillDescription = new List<string>();
                for (int j = 0; j < mSpreaderMarket.Legs.Count; j++)
                {
                    int lLegRatio = mSpreaderMarket.SpreadDefinition.Legs[j].TradeRatio;
                    int lLegOrderSize = mOrder.CurrentVolume * lLegRatio;
                    int lLegFill = mOrderFills[j].TotalVolume;

                    lOrderFillDescription.Add(string.Format("{0}/{1}", lLegFill, lLegOrderSize));
                }

                Tracing.InfoTrace("SpreaderWorkingOrder.Leg_OrderUpdate(), [{0}], Status [{1}] Change [{2}] Trades: [{3}]",
                    Description, poOrder.Status.ToString(), poOrder.Change.ToString(), string.Join(", ", lOrderFillDescription.ToArray()));

                // Moves the strategy into the Working state before any pending action runs, so a
                // pull or revise starts from Working.
                OnOrderStateChanged(SpreaderOrderState.Working, "Working");

                // A pending pull wins over a pending revise. While either is pending, no new leg
                // orders are submitted on this update.
                if (mPendingAction == PendingOrderAction.Pull)
                {
                    SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") - Executing Pending Order Pull.");

                    PullOrderEx();
                }
                else if (mPendingAction == PendingOrderAction.Revise)
                {
                    SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") - Executing Pending Order Revision.");

                    ReviseOrderEx();
                }
                else
                {
                    // New leg orders are attempted only for non-Market price types whose numeric
                    // value is not 0.
                    if ((mOrder.PriceType != PriceType.Market) && ((int)mOrder.PriceType != 0))
                    {
                        SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") - Check if more legs can be submitted. Strategy fills (" + mOrderFills.BalancedQty + ") of (" + mOrder.CurrentVolume + ")");

                        TrySubmitLegOrders();
                    }
                }
            }
        }

        #endregion Working Events
        #region Order Fill

        /// <summary>
        /// Fill and bust handler for every subscribed leg order. When halted, the event is dropped
        /// before the lock is taken, so nothing is recorded.
        /// </summary>
        private void Leg_OrderFill(Order poOrder, Trade poTrade)
        {
            if (mHalted)
            {
                return;
            }

            // Serializes fill handling with every other code path that holds mSyncLock, so the leg
            // lookup and the fill bookkeeping see a consistent state.
            lock (mSyncLock)
            {
                #region Leg Identification
                // Linear search over the per-leg dictionaries of working orders. If no dictionary
                // holds the id, the loop ends with lLeg equal to the array length; with two legs
                // that gives 2, which fails the range test below.
                int lLeg = 0;
                for (; lLeg < mLegWorkingOrders.Length; lLeg++)
                {
                    if (mLegWorkingOrders[lLeg].ContainsKey(poOrder.UniqueID))
                    {
                        break;
                    }
                }

                if (lLeg < 0 || lLeg >= mLegWorkingOrders.Length)
                {
                    // An unknown order id, such as a leg removed after rejection or expiry, is
                    // only reported, and its fill is not booked to any leg.
                    Tracing.WarnTrace("SpreaderWorkingOrder.Leg_OrderFill(), Order is not expected. Possible disconnect. [{0}] LegOrderID [{1}]", Description, poOrder.UniqueID);

                    Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Disconnection Leg Fill " + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Backout)" : "")
                        + ": [" + (poTrade.Display.BuySell == "Buy" ? "Bought " : "Sold ") + poTrade.Volume + " of " + poTrade.Order.NewVolume + " @ " + poTrade.Display.Price + "] ResidualVol ("
                        + poTrade.ResidualVolume + ") Ticks (" + poTrade.Price + ")] [" + poOrder.Market.Display.Description() + "], LegOrdId [" + poOrder.UniqueID + "]"));
                    return;
                }
                #endregion Leg Identification

                // A bust goes to ProcessBustedFill and skips side validation; the backout balance
                // check below runs for both busts and fills.
                if (poOrder.Change == OrderChange.BustReceived)
                {
                    ProcessBustedFill(poOrder, poTrade, lLeg);
                }
                else
                {
                    ProcessOrderFill(poOrder, poTrade, lLeg);

                    #region Side Validation
                    // Side and overfill validation runs only when the order's change is Filled or
                    // PartialFilling.
                    if (poOrder.Change == OrderChange.Filled || poOrder.Change == OrderChange.PartialFilling)
                    {
                        int expectedFill = 0;
                        int actualFill = 0;
                        // Legs with a null or empty Tag are checked as Normal quotes; tagged
                        // backout legs are checked as InTemporaryBackout. The actual and expected
                        // fill counts come back through the ref arguments.
                        bool invalidState = CheckForOverFills(poOrder, ref actualFill, ref expectedFill,
                            string.IsNullOrEmpty(poOrder.Tag) ? QuoteType.Normal : QuoteType.InTemporaryBackout);

                        // Zero actual and zero expected fills together are read as a fill on the
                        // opposite side; any other invalid result is reported as an overfill with
                        // both counts. Both cases are only logged as warnings and notified, with
                        // no corrective action taken here.
                        if (invalidState)
                        {
                            // In this case the fill side is opposite 
                            if (actualFill == 0 && expectedFill == 0)
                            {
                                SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - Inconsistent Leg Fill Side " + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "") + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID
                                    + ") ExecId [" + poTrade.Display.ExchangeTradeID + "] (" + (poTrade.Display.BuySell == "Buy" ? "Bought " : "Sold ") + poTrade.Display.Volume + " of " + poTrade.Order.NewVolume + " @ " + poTrade.Display.Price + ") Volume (" + poTrade.Volume + ") Ticks ("
                                    + poTrade.Price + ")", "Warning");

                                Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Inconsistent Fill Side " + ((poOrder.Tag != null && poOrder.Tag != "") ? " (Reverse Strategy - Backout)" : "") + ". (" + (poTrade.Display.BuySell == "Buy" ? "Bought " : "Sold ") + poTrade.Display.Volume + " of " + poTrade.Order.NewVolume + " @ " + poTrade.Display.Price + ") Ticks ("
                                    + poTrade.Price + ")"));
                            }
                            else
                            {
                                SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - Leg OverFill " + ((poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "") + " - OrdId (" + mOrder.UniqueID + ") LegOrdId (" + poOrder.UniqueID
                                    + ") ExecId [" + poTrade.Display.ExchangeTradeID + "] (" + (poTrade.Display.BuySell == "Buy" ? "Bought " : "Sold ") + poTrade.Display.Volume + " of " + poTrade.Order.NewVolume + " @ " + poTrade.Display.Price + ") Volume (" + poTrade.Volume + ") Ticks ("
                                    + poTrade.Price + ") ExpectedFills (" + expectedFill + ") ActualFills (" + actualFill + ")", "Warning");

                                Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - OverFill" + ((poOrder.Tag != null && poOrder.Tag != "") ? " (Reverse Strategy - Backout)" : "") + ". (" + (poTrade.Display.BuySell == "Buy" ? "Bought " : "Sold ") + poTrade.Display.Volume + " of " + poTrade.Order.NewVolume + " @ " + poTrade.Display.Price + ") Ticks ("
                                    + poTrade.Price + ") ExpectedFills (" + expectedFill + ") ActualFills (" + actualFill + ")"));
                            }
                        }
                    }
                    #endregion Side Validation
                }

                #region BackOut Balance
                // Runs after each fill or bust that matched a leg, whether or not validation
                // passed; a true result is only logged here.
                if (AdjustBackoutBalance(poOrder, poTrade))
                {
                    SpreaderExecution.Label(mOrder.Market.MarketID + ":" + poOrder.Market.MarketID + " - Backout Plan is completed. Checked on fill of LegOrdID (" + poOrder.UniqueID + ")");
                }
                #endregion BackOut Balance
            }
        }
        
        #endregion Order Fill
    }
}
