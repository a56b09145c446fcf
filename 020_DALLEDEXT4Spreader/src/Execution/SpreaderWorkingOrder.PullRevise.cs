/*
 * Handles pull (cancel) and revise requests for a spread order that is worked through separate leg
 * orders, and re-prices a leg execution plan from current market depth. PullOrder and ReviseOrder
 * are the entry points: each refuses a request while another action is pending, holds it in
 * mPendingAction while immediate-type legs are still working, and otherwise calls PullOrderEx or
 * ReviseOrderEx. PullLegOrdersEx sends one pull message per selected leg order in
 * mLegWorkingOrders, choosing normal or backout leg orders by their Tag. The state these methods
 * share is mOrderState, mPendingAction, mLegWorkingOrders and mOrder, whose updates are raised
 * through UpdateOrder or FinishOrder.
 */
namespace DALLEDEX.T4Spreader.Execution
{
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using System.Windows.Forms;

  using DALLEDEX;
  using DALLEDEX.T4Spreader.API;
  using DALLEDEX.T4Spreader.Defintion;
  using DALLEDEX.Messages;
  using DALLEDEX.T4Spreader.Position;



  internal partial class SpreaderWorkingOrder
  {
    /// <summary>
    /// Rebuilds the per-leg plan poExecPlan (index i is leg i) at prices taken from live depth, so
    /// that every leg can fill against resting volume. The new plan replaces the caller's array
    /// through the ref parameter only after every leg has produced a depth price; any other
    /// outcome, including an exception, leaves the caller's plan untouched.
    /// </summary>
    private void AdjustPriceQuotesForHitorMarketOrders(BuySell penBuySell, Report.ExecutionPlanLog poLog, ref PriceQuotes[] poExecPlan, FillCalc poExecutionFillCalc, bool pbForceAdjust = false)
    {
      if ((poExecPlan != null) && (poLog != null))
      {
        try
        {
          string strMessage = null;
          // Re-pricing happens only when the current plan fails the order price limit check or the
          // caller forces it; otherwise this method returns without touching the plan.
          SubmitOrderResult result = ValidateOrderPriceLimits(poLog, poExecPlan, ref strMessage, false);
          if (pbForceAdjust || result != SubmitOrderResult.Success)
          {
            // Query Leg depths from the API
            List<DALLEDEX.APIPlus.MarketDepth> oDepthList = new List<DALLEDEX.APIPlus.MarketDepth>();
            // One depth snapshot is taken per leg market, in LegMarkets order, so oDepthList[i]
            // lines up with Legs[i] and poExecPlan[i] below.
            for (int i = 0; i < mSpreaderMarket.LegMarkets.Count; i++)
            {
              DALLEDEX.APIPlus.MarketDepth oDepth = mSpreaderMarket.LegMarkets[i].Market.GetDepth();
              oDepthList.Add(oDepth);
            }
            List<PriceQuote> oPriceQuoteList = new List<PriceQuote>();
            /* do not attempt to rework quotes if we do not have 100% depth */
            if (oDepthList.Count == mSpreaderMarket.LegMarkets.Count)
            {
              for (int i = 0; i < mSpreaderMarket.LegMarkets.Count; i++)
              {
                // The leg side follows the spread side: buying the spread keeps each leg's defined
                // side, selling the spread flips it. For example, a leg defined as Sell is sold
                // when the spread is bought and bought when the spread is sold.
                BuySell enBuySell = BuySell.Buy;
                if (penBuySell == BuySell.Buy)
                {
                  if (mSpreaderMarket.SpreadDefinition.Legs[i].LegSide == BuySell.Buy)
                  {
                    enBuySell = BuySell.Buy;
                  }
                  else
                  {
                    enBuySell = BuySell.Sell;
                  }
                }
                else
                {
                  // sort of reversed, BUY spread - SELL leg
                  if (mSpreaderMarket.SpreadDefinition.Legs[i].LegSide == BuySell.Buy)
                  {
                    enBuySell = BuySell.Sell;
                  }
                  else
                  {
                    enBuySell = BuySell.Buy;
                  }
                }

                // The volume needed on this leg is the spread's working volume times the leg
                // ratio, e.g. working volume 3 with trade ratio 2 needs 6.
                int intVolume = mOrder.WorkingVolume * mSpreaderMarket.SpreadDefinition.Legs[i].TradeRatio;
                DALLEDEX.APIPlus.PriceVolume oLevel = null;
                DALLEDEX.APIPlus.MarketDepth oDepth = oDepthList[i];
                if (enBuySell == BuySell.Buy)
                {
                  // A buy leg takes liquidity from offers. If the best offer, implied volume
                  // included, covers the whole amount, its price is used directly.
                  if (oDepth.BestOfferWithImplied.Volume >= intVolume)
                  {
                    oLevel = oDepth.BestOfferWithImplied;
                  }
                  else
                  {
                    int intLevelVolume = 0;
                    // Otherwise volume is summed level by level until it covers the need, and that
                    // level's price is used. Needing 10 against offers of 4, 3 and 5 gives running
                    // totals 4, 7 and 12, so the third level is chosen.
                    for (int j = 0; j < oDepth.Offers.Count; j++)
                    {
                      intLevelVolume += oDepth.Offers.GetByIndex(j).Volume;
                      if (intLevelVolume >= intVolume)
                      {
                        oLevel = oDepth.Offers.GetByIndex(j);
                        break;
                      }
                    }
                    // When even the full book does not cover the volume, the deepest offer level
                    // is used, which is the worst price visible.
                    if (oLevel == null)
                    {
                      oLevel = oDepth.Offers.GetByIndex(oDepth.Offers.Count - 1);
                    }
                  }
                }
                else
                {
                  // A sell leg mirrors the buy case against the bid side: best bid with implied
                  // volume first, then running bid totals, then the deepest bid.
                  if (oDepth.BestBidWithImplied.Volume >= intVolume)
                  {
                    oLevel = oDepth.BestBidWithImplied;
                  }
                  else
                  {
                    int intLevelVolume = 0;
                    for (int j = 0; j < oDepth.Bids.Count; j++)
                    {
                      intLevelVolume += oDepth.Bids.GetByIndex(j).Volume;
                      if (intLevelVolume >= intVolume)
                      {
                        oLevel = oDepth.Bids.GetByIndex(j);
                        break;
                      }
                    }
                    if (oLevel == null)
                    {
                      oLevel = oDepth.Bids.GetByIndex(oDepth.Bids.Count - 1);
                    }
                  }
                }
                // A quote carries the chosen level's price and the full leg volume for that side;
                // a leg without a level adds nothing, which stops the rebuild below.
                if (oLevel != null)
                {
                  PriceQuote oPriceQuote = new PriceQuote(mSpreaderMarket, oLevel.Price, intVolume, enBuySell);
                  oPriceQuoteList.Add(oPriceQuote);
                }
              }
              // The new plan is built only when every leg produced a depth quote; with any leg
              // missing, the existing plan stays as it was.
              if (oPriceQuoteList.Count == mSpreaderMarket.LegMarkets.Count)
              {
                PriceQuotes[] oList = new PriceQuotes[mSpreaderMarket.LegMarkets.Count];
                
                bool bAdjusted = false;
                /*
                * Come up with a new plan where the max volume is limited by the existing plan.
                */
                for (int i = 0; i < mSpreaderMarket.LegMarkets.Count; i++)
                {
                  PriceQuote oQb = oPriceQuoteList[i];
                  oList[i] = new PriceQuotes(mSpreaderMarket, oQb.Side);
                  // A leg whose plan is empty gets a fresh quote only when fills across legs are
                  // balanced and the previous rebuild did not already add one; in every other case
                  // the leg keeps its existing volumes.
                  if (poExecPlan[i].Count == 0 && mExecutionFillCalc.Balanced && !mbPriceQuotesAdjusted)
                  {
                    // miss the leg open
                    // try to hit on at snipevolumemultiplier higher
                    int intLegRatio = mSpreaderMarket.SpreadDefinition.Legs[i].TradeRatio;
                    double dblLegMultiplier = mSpreaderMarket.SpreadDefinition.Legs[i].SnipeVolumeMultiplier;
                    // Multipliers below 1 are raised to 1 so the target is never smaller than the
                    // plain trade ratio.
                    if (dblLegMultiplier < 1)
                    {
                      dblLegMultiplier = 1;
                    }
                    // Target leg quantity is floor(ratio × multiplier) × the order's current
                    // volume, less what this leg has already filled. With ratio 2, multiplier 1.5,
                    // current volume 4 and 5 already filled: floor(3.0) = 3, 3 × 4 = 12, 12 − 5 =
                    // 7.
                    int intSmallest = (int)Math.Floor(intLegRatio * dblLegMultiplier);
                    int intQty = intSmallest * mOrder.CurrentVolume - mExecutionFillCalc[i].TotalVolume;
                    // The side is derived again with the same spread-to-leg rule used for the
                    // depth lookup above.
                    BuySell enBuySell = BuySell.Buy;
                    if (penBuySell == BuySell.Buy)
                    {
                      if (mSpreaderMarket.SpreadDefinition.Legs[i].LegSide == BuySell.Buy)
                      {
                        enBuySell = BuySell.Buy;
                      }
                      else
                      {
                        enBuySell = BuySell.Sell;
                      }
                    }
                    else
                    {
                      // sort of reversed, BUY spread - SELL leg
                      if (mSpreaderMarket.SpreadDefinition.Legs[i].LegSide == BuySell.Buy)
                      {
                        enBuySell = BuySell.Sell;
                      }
                      else
                      {
                        enBuySell = BuySell.Buy;
                      }
                    }

                    // The added quote uses the depth price found for this leg; bAdjusted records
                    // that at least one leg received a new quote.
                    oList[i].Add(new PriceQuote(mSpreaderMarket, oQb.Price, intQty, enBuySell));
                    SpreaderExecution.Label(mOrder.UniqueID + " - Leg Price Quote Built for Market [" + mSpreaderMarket.Legs[i].Market.MarketID + "] Price [" + oQb.Price.ToString() + "] Volume [" + intQty.ToString() + "] Side [" + enBuySell.ToString() + "]");
                    bAdjusted = true;
                  }
                  else
                  {
                    // For legs that already had quotes, each quote keeps its volume and side, and
                    // only its price is replaced by this leg's depth price. An empty leg plan that
                    // does not meet the condition above stays empty.
                    for (int j = 0; j < poExecPlan[i].Count; j++)
                    {
                      PriceQuote oPq = poExecPlan[i][j];
                      oList[i].Add(new PriceQuote(mSpreaderMarket, oQb.Price, oPq.Volume, oPq.Side));
                    }
                  }
                  // The old and the new quotes are both logged per leg so the re-pricing can be
                  // compared in the execution log.
                  foreach (PriceQuote oPriceQuoteT in poExecPlan[i])
                  {
                    SpreaderExecution.Label(mOrder.UniqueID + " - Leg Price Quote for " + mOrder.PriceType.ToString() + " Order: " + (oPriceQuoteT.Side == BuySell.Buy ? "Buy" : "Sell") + " " + oPriceQuoteT.Volume.ToString() + "@" + oPriceQuoteT.Price.ToString() + " [" + mSpreaderMarket.LegMarkets[i].Market.Display.Description() + "]");
                  }
                  foreach (PriceQuote oPriceQuoteT in oList[i])
                  {
                    SpreaderExecution.Label(mOrder.UniqueID + " - Adjusted Leg Price Quote for " + mOrder.PriceType.ToString() + " Order: " + (oPriceQuoteT.Side == BuySell.Buy ? "Buy" : "Sell") + " " + oPriceQuoteT.Volume.ToString() + "@" + oPriceQuoteT.Price.ToString() + " [" + mSpreaderMarket.LegMarkets[i].Market.Display.Description() + "] Forced(" + pbForceAdjust.ToString() + ")");
                  }
                }

                // The rebuilt plan goes back to the caller only at this point. The flag is set
                // true only when a leg received a new quote and false otherwise, so two rebuilds
                // in a row never both add quotes to empty legs.
                poExecPlan = oList;
                mbPriceQuotesAdjusted = bAdjusted;
              }
            }
          }
        }
        catch(Exception ex)
        {
          // Exceptions are logged and swallowed; because the plan is replaced only on the lines
          // above, a failure leaves the caller's plan and the flag unchanged.
          Tracing.ErrorTrace("SpreaderWorkingOrder.AdjustPriceQuotesForHitorMarketOrders(), Exception while adjusting quote prices. [{0}]", ex.Message);
        }
      }
    }

    /// <summary>
    /// Entry point for cancelling the spread order. It either pulls now through PullOrderEx or
    /// records a pending Pull while immediate-type leg orders are still working.
    /// </summary>
    public void PullOrder()
    {
      Tracing.InfoTrace("SpreaderWorkingOrder.PullOrder(), [{0}]",Description);
      // Only one pending action is allowed; a pull that arrives while a pull or revise is pending
      // is logged and ignored.
      if(mPendingAction != PendingOrderAction.None)
      {
        Tracing.ErrorTrace("SpreaderWorkingOrder.PullOrder(), [{0}], Invalid Action. The order currently has an action pending ({1}).", Description, mPendingAction);
      }
      // if we are actively submitting legs we need to wait to pull
      else if ((mOrderState == SpreaderOrderState.WorkingSubmitted) && AreLegsWorking())
      {
        // unless there are non-immediate legs working
        if(AreLegsWorkingNotImmediate())
        {
          Tracing.InfoTrace("SpreaderWorkingOrder.PullOrder(), [{0}], Pull execution invoked. There are working leg orders with non-immediate time type. Pending action ({1})", Description, mPendingAction);
          PullOrderEx();
        }
        else
        {
          // With only immediate-type legs working, the pull is stored as a pending action and
          // carried out once those legs are final.
          mPendingAction = PendingOrderAction.Pull;
          Tracing.InfoTrace("SpreaderWorkingOrder.PullOrder(), [{0}], Invalid Action. Pull attempt with working legs of immediate time type. Pending action ({1})", Description, mPendingAction);
        }
      }
      else
      {
        Tracing.InfoTrace("SpreaderWorkingOrder.PullOrder(), [{0}], Pull execution invoked. Pending action ({1}). ", Description, mPendingAction);
        // No legs are being worked in the WorkingSubmitted state, so the pull can run now;
        // PullOrderEx still handles any other state that has legs working.
        PullOrderEx();
      }
    }
    
    /// <summary>
    /// Entry point for changing the spread order's price or volume; the pending-action and leg
    /// checks match PullOrder, but the non-immediate case is rejected here rather than carried out.
    /// </summary>
    public void ReviseOrder()
    {
      Tracing.InfoTrace("SpreaderWorkingOrder.ReviseOrder(), [{0}], Current Price: {1}, New Price: {2}, Current Volume: {3}, New Volume: {4}", Description, Order.CurrentLimitPrice, Order.NewLimitPrice, Order.CurrentVolume, Order.NewVolume);

      if (mPendingAction != PendingOrderAction.None)
      {
        Tracing.ErrorTrace("SpreaderWorkingOrder.ReviseOrder(), [{0}], Invalid Action. The order currently has an action pending ({1}).", Description, mPendingAction);
      }
      // if we are actively submitting legs we need to wait to revise
      else if ((mOrderState == SpreaderOrderState.WorkingSubmitted) && AreLegsWorking())
      {
        // unless there are non-immediate legs working
        if (AreLegsWorkingNotImmediate())
        {
          // The revision is refused at once with a ChangedRejected update that keeps the order
          // Working at its current volume; fill volume is the balanced fill quantity, or 0 when no
          // fills are tracked.
          SpreaderOrderUpdate orderUpdate = new SpreaderOrderUpdate(mOrder)
          {
            SubmitTime = (Spreader.SpreaderHost == null) ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(),
            Change = OrderChange.ChangedRejected,
            ResponsePending = ResponsePending.None,
            Status = OrderStatus.Working,
            StatusDetail = "Revision Attempt Rejected. The order currently has leg working orders with non-immediate time type.",
            WorkingVolume = Order.CurrentVolume,
            TotalFillVolume = (mOrderFills != null) ? mOrderFills.BalancedQty : 0
          };
          mOrder.UpdateOrder(orderUpdate);
          Tracing.InfoTrace("SpreaderWorkingOrder.ReviseOrder(), [{0}], Invalid Action. The order currently has leg working orders with non-immediate time type. Pending action ({1}).", Description, mPendingAction);
        }
        else
        {
          // As with pulls, a revision during immediate-type leg activity is deferred as a pending
          // action rather than rejected.
          mPendingAction = PendingOrderAction.Revise;
          Tracing.InfoTrace("SpreaderWorkingOrder.ReviseOrder(), [{0}], Invalid Action. Revision attempt with working legs of immediate time type. Pending action ({1})", Description, mPendingAction);
        }
      }
      else
      {
        Tracing.InfoTrace("SpreaderWorkingOrder.ReviseOrder(), [{0}], Revision execution invoked. Pending action ({1}). ", Description, mPendingAction);
        // No legs are being worked in the WorkingSubmitted state, so the revision is validated and
        // applied now.
        ReviseOrderEx();
      }
    }

    /// <summary>
    /// Sends a pull message for leg orders across all legs. A non-empty Tag marks a backout order:
    /// normal mode pulls only untagged orders and backout mode only tagged ones, so each call
    /// touches one group and leaves the other working.
    /// </summary>
    private void PullLegOrdersEx(bool pbBackout = false)
    {
      // pull the leg orders
      for (int i = 0; i < mLegWorkingOrders.Length; i++)
      {
        foreach (KeyValuePair<string, DALLEDEX.APIPlus.Order> kvp in mLegWorkingOrders[i])
        {
          // If backing out, then only send off shot backout orders(where Tag is set) loose the rest
          if(pbBackout)
          {
            // Backout mode: only orders placed by the backout (reverse) strategy are pulled.
            if (kvp.Value.Tag != null && kvp.Value.Tag != "")
            {
              // Each message carries a single line holding the leg order's UniqueID, so every leg
              // order is pulled with its own message.
              MsgOrderPull2 oMsg = new MsgOrderPull2();
              oMsg.AccountID = kvp.Value.Account.AccountID;
              oMsg.MarketID = kvp.Value.Market.MarketID;
              oMsg.ExchangeID = kvp.Value.Market.Exchange.ExchangeID;
              // The message time uses the host's remote time when a host exists, falling back to
              // the local high-resolution clock.
              oMsg.Time = (Spreader.SpreaderHost == null) ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime();
              oMsg.AppType = ApplicationType.Spreader;
              oMsg.ATSRegulatoryID = Convert.ToInt32(ATSRegulatoryIDType.SA078).ToString();
              // Add new line.
              oMsg.Add();
              // Set pull information.
              oMsg[0].UniqueID = kvp.Value.UniqueID;
              // send pull message
              Spreader.SpreaderHost.Host().SendMessage(oMsg, false);
              Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Backout (Reverse Strategy) Pull Attempt. LegOrdId [" + kvp.Value.UniqueID + "] MarketID [" + kvp.Value.Market.MarketID + "]"));
            }
          }
          else
          {
            // Normal mode: only regular leg orders without a backout Tag are pulled.
            if (kvp.Value.Tag == null || kvp.Value.Tag == "")
            {
              MsgOrderPull2 oMsg = new MsgOrderPull2();
              oMsg.AccountID = kvp.Value.Account.AccountID;
              oMsg.MarketID = kvp.Value.Market.MarketID;
              oMsg.ExchangeID = kvp.Value.Market.Exchange.ExchangeID;
              oMsg.Time = (Spreader.SpreaderHost == null) ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime();
              oMsg.AppType = ApplicationType.Spreader;
              oMsg.ATSRegulatoryID = Convert.ToInt32(ATSRegulatoryIDType.SA078).ToString();
              // Add new line.
              oMsg.Add();
              // Set pull information.
              oMsg[0].UniqueID = kvp.Value.UniqueID;
              // send pull message
              Spreader.SpreaderHost.Host().SendMessage(oMsg, false);
              Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Pull Attempt. LegOrdId [" + kvp.Value.UniqueID + "] MarketID [" + kvp.Value.Market.MarketID + "]"));
            }
          }
        }
      }
    }

    /// <summary>
    /// Carries out a pull, choosing by leg activity and order state: cancel immediately, pull legs
    /// and cancel, pull backout legs and cancel, reject, or leave the pull pending for later.
    /// </summary>
    private void PullOrderEx()
    {
      // if we are active with legs, cancel out OrderUpdate created
      if (AreLegsWorking())
      {
        // OK there is a pull attempt and we have leg orders working already.
        // There is a special case where one or more of the orders may have non-immediate time type and if that's the case,
        // we pull it and the cancellation callback will be handled by the regular order processing routines.
        // To determine that, if we received time type on the leg ack/confirm we ended up saving that in the LegOrders at the SpreaderHost.
        if (AreLegsWorkingNotImmediate())
        {
          // pull the leg orders
          PullLegOrdersEx();

          // The goal here is to remove non-immediate orders so that we could progress through the state machine.
          // We created a local list of orders  for the callback handling in-case the legs end up being removed asynchronously during our iteration.

          List<string> legWorkingOrdersToRemove = new List<string>();

          // Check for non-immediate legs
          for (int i = 0; i < mLegWorkingOrders.Length; i++)
          {
            foreach (KeyValuePair<string, DALLEDEX.APIPlus.Order> kvp in mLegWorkingOrders[i])
            {
              // Leg orders with any time type other than fill-and-kill are collected for removal,
              // since they may keep resting after this pull.
              if (kvp.Value.TimeType != TimeType.FillImmediately_FillCancel)
              {
                // Add to the local list (using the order KeyValue) so that we could remove those immediately after.
                legWorkingOrdersToRemove.Add(kvp.Key);
              }
            }
          }

          // Go ahead and remove the leg pair from the mLegWorkingOrders dictionary so that the work loop wouldnt handle it anymore.
          foreach(string orderKey in legWorkingOrdersToRemove)
          {
            // Removal runs after the scan because changing a dictionary while enumerating it
            // throws. Each key is looked up in every leg's dictionary, so it is removed wherever
            // it appears.
            for (int i = 0; i < mLegWorkingOrders.Length; i++)
            {
              if(mLegWorkingOrders[i].ContainsKey(orderKey))
              {
                mLegWorkingOrders[i].Remove(orderKey);
              }
            }
          }

          // The spread order is finished as Cancelled right away and the pending action is
          // cleared, without waiting for the leg pull confirmations.
          FinishOrder(OrderChange.Cancelled, "Cancelled. Included leg orders with non-immediate time type.");
          mPendingAction = PendingOrderAction.None;
          SpreaderExecution.Label(mOrder.Market.MarketID + " - Order Pulled. Included leg orders with non-immediate time type - OrdId (" + mOrder.UniqueID + ") " + ((mOrder.BuySell == BuySell.Buy) ? "Buy" : "Sell") + " " + mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" + mOrder.WorkingPrice.ToString() + ") Cash (" + mOrder.WorkingPrice.GetValueOrDefault().ToCash(mOrder.Market).ToString() + ")");
          Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Order Pulled. Included leg orders with non-immediate time type. Strategy [" + mSpreaderMarket.SpreadDefinition.Description + "]"));
        }
          
        else if ((mOrderState == SpreaderOrderState.WorkingSubmitted) || (mOrderState == SpreaderOrderState.WorkingSubmittedBalance))
        {
          // Legs are being worked without any non-immediate leg; the only pull accepted here is
          // during backout in WorkingSubmittedBalance, otherwise the request is left to the
          // pending-action handling.
          Tracing.WarnTrace("SpreaderWorkingOrder.PullOrderEx(), [{0}], Error PullOrderEx() should not be called if the order is actively working legs.", Description);
          /* now can pull legs after all */
          if (mOrderState == SpreaderOrderState.WorkingSubmittedBalance)
          {
            // During backout the pull is honoured only when the strategy's backout settings allow
            // pulls.
            if (mSpreaderMarket.SpreadDefinition.BackoutStrategy.EnabledPulls)
            {
              // Only the tagged backout orders are pulled, then the spread order is finished as
              // Cancelled.
              PullLegOrdersEx(true);
              FinishOrder(OrderChange.Cancelled, "Cancelled while backing out.");
              mPendingAction = PendingOrderAction.None;
              SpreaderExecution.Label(mOrder.Market.MarketID + " - Order Pulled while backout in progress - OrdId (" + mOrder.UniqueID + ") " + ((mOrder.BuySell == BuySell.Buy) ? "Buy" : "Sell") + " " + mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" + mOrder.WorkingPrice.ToString() + ") Cash (" + mOrder.WorkingPrice.GetValueOrDefault().ToCash(mOrder.Market).ToString() + ")");
              Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Order Pulled while backout (reverse strategy) in progress. Strategy [" + mSpreaderMarket.SpreadDefinition.Description + "]"));
            }
            else
            {
              // With backout pulls disabled the user is told to pull the leg markets directly, and
              // the order stays Working with a CancelledRejected change.
              Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Order Pull Attempt Rejected. Strategy is under Backout (Reverse Strategy) conditions per leg failure. Strategy [" + mSpreaderMarket.SpreadDefinition.Description + "] "));
              Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Order Pull Attempt Rejected. Must pull contituent markets if still desired. Strategy [" + mSpreaderMarket.SpreadDefinition.Description + "] "));
              SpreaderOrderUpdate orderUpdate = new SpreaderOrderUpdate(mOrder)
              {
                SubmitTime = (Spreader.SpreaderHost == null) ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(),
                Change = OrderChange.CancelledRejected,
                ResponsePending = ResponsePending.None,
                Status = OrderStatus.Working,
                StatusDetail = "Cancel Attempt Rejected. Reverse strategy in progress per previous leg failure. If individual reverse strategy working leg orders are pulled, Custom Strategies order may result unbalanced.",
                WorkingVolume = Order.CurrentVolume,
                TotalFillVolume = (mOrderFills != null) ? mOrderFills.BalancedQty : 0
              };
              mOrder.UpdateOrder(orderUpdate);
            }
          }
          // else do nothing, when the leg finals come in we'll see the pending action and do what we gotta in the standard loop method
        }
        else
        {
          // Legs are working but the order is in neither submitted state, so the spread order is
          // cancelled at once and an order update is raised.
          FinishOrder(OrderChange.Cancelled);
          mOrder.RaiseOrderUpdate();
          mPendingAction = PendingOrderAction.None;
          SpreaderExecution.Label(mOrder.Market.MarketID + " - Order Pulled - OrdId (" + mOrder.UniqueID + ") " + ((mOrder.BuySell == BuySell.Buy) ? "Buy" : "Sell") + " " + mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" + mOrder.WorkingPrice.ToString() + ") Cash (" + mOrder.WorkingPrice.GetValueOrDefault().ToCash(mOrder.Market).ToString() + ")");
          Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Order Pulled. Strategy [" + mSpreaderMarket.SpreadDefinition.Description + "]"));
        }
      }
      // else t4 order is working and so we can just cancel the original order
      else
      {
        // No leg orders are working, so only the spread order itself needs cancelling; no leg pull
        // messages are sent.
        FinishOrder(OrderChange.Cancelled);
        mOrder.RaiseOrderUpdate();
        mPendingAction = PendingOrderAction.None;
        SpreaderExecution.Label(mOrder.Market.MarketID + " - Order Pulled - OrdId (" + mOrder.UniqueID + ") " + ((mOrder.BuySell == BuySell.Buy) ? "Buy" : "Sell") + " " + mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" + mOrder.WorkingPrice.ToString() + ") Cash (" + mOrder.WorkingPrice.GetValueOrDefault().ToCash(mOrder.Market).ToString() + ")");
        Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Order Pulled. Strategy [" + mSpreaderMarket.SpreadDefinition.Description + "]"));
      }
    }

    /// <summary>
    /// Applies a requested revision: it rejects it while legs are being worked in backout,
    /// validates the new price and leg sizes, then either finishes a fully filled order or stores
    /// the new values and tries to submit legs again.
    /// </summary>
    public void ReviseOrderEx()
    {
      Tracing.InfoTrace("SpreaderWorkingOrder.ReviseOrder(), [{0}], Current Price: {1}, New Price: {2}, Current Volume: {3}, New Volume: {4}", Description, Order.CurrentLimitPrice, Order.NewLimitPrice, Order.CurrentVolume, Order.NewVolume);

      // if we are actively submitting legs we need to wait to revise
      if (AreLegsWorking() && ((mOrderState == SpreaderOrderState.WorkingSubmitted) || (mOrderState == SpreaderOrderState.WorkingSubmittedBalance)))
      {
        Tracing.WarnTrace("SpreaderWorkingOrder.ReviseOrderEx(), [{0}], Error ReviseOrderEx() should not be called if the order is actively working legs.", Description);
        // Only the backout state produces a rejection here; in WorkingSubmitted nothing is changed
        // and any pending action is left in place.
        if (mOrderState == SpreaderOrderState.WorkingSubmittedBalance)
        {
          Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Order Revision Attempt Rejected. Strategy is under Backout (Reverse Strategy) conditions per leg failure. Strategy [" + mSpreaderMarket.SpreadDefinition.Description + "] "));
          SpreaderOrderUpdate orderUpdate = new SpreaderOrderUpdate(mOrder)
          {
            SubmitTime = (Spreader.SpreaderHost == null) ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(),
            Change = OrderChange.ChangedRejected,
            ResponsePending = ResponsePending.None,
            Status = OrderStatus.Working,
            StatusDetail = "Revision Attempt Rejected. Reverse strategy in progress per previous leg failure.",
            WorkingVolume = Order.CurrentVolume,
            TotalFillVolume = (mOrderFills != null) ? mOrderFills.BalancedQty : 0
          };
          mOrder.UpdateOrder(orderUpdate);
        }
        // else do nothing, when the leg finals come in we'll see the pending action and do what we gotta in the standard loop method
      }
      else
      {
        // -----------------------------------------------------------
        // LimitPrice validation
        SubmitOrderResult validationResult = ValidateSpreadPriceLimits(false);
        // -----------------------------------------------------------

        // first check to make sure we have the rights to to this
        if ((validationResult != SubmitOrderResult.Success) || ((validationResult = ValidateOrderForMaxLegSizes(false)) != SubmitOrderResult.Success))
        {
          // yeah, thats it
          string statusDetails = "Revision Attempt Failed. " + validationResult.ToString() + " for the requested size of [" + mOrder.NewVolume.ToString() + "].";
          // validationResult holds the price-limit failure, or, if prices passed, the max-leg-size
          // result, so the logged reason names whichever check failed first.
          SpreaderExecution.Label(mOrder.Market.MarketID + " - Order Revision Attempt - OrdId (" + mOrder.UniqueID + ") " + ((mOrder.BuySell == BuySell.Buy) ? "Buying" : "Selling") + " " + mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" + mOrder.WorkingPrice.ToString() + ") Cash (" + mOrder.WorkingPrice.GetValueOrDefault().ToCash(mOrder.Market).ToString() + ") NewVol (" + Order.Update.NewVolume.ToString() + ") NewLimit (" + Order.Update.NewLimitPrice.ToString() + ")");
          SpreaderExecution.Label(mOrder.Market.MarketID + " - OrderId (" + mOrder.UniqueID + ") " + statusDetails);
          SpreaderOrderUpdate orderUpdate = new SpreaderOrderUpdate(mOrder)
          {
            SubmitTime = (Spreader.SpreaderHost == null) ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(),
            Change = OrderChange.ChangeRejected,
            ResponsePending = ResponsePending.None,
            Status = OrderStatus.Working,
            StatusDetail = "Revision Rejected. " + validationResult.ToString() + ".",
            WorkingVolume = Order.CurrentVolume,
            TotalFillVolume = (mOrderFills != null) ? mOrderFills.BalancedQty : 0
          };
          // The rejection keeps the order Working at its current volume and clears the pending
          // action; no leg submission is attempted on this path.
          mOrder.UpdateOrder(orderUpdate);
          mPendingAction = PendingOrderAction.None;
          Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - " + statusDetails + " " + ((mOrder.BuySell == BuySell.Buy) ? "Buying" : " Selling") + " " + mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" + mOrder.WorkingPrice.ToString() + "), NewVol (" + Order.Update.NewVolume.ToString() + ") NewLimit (" + Order.Update.NewLimitPrice.ToString() + ") Strategy [" + mSpreaderMarket.SpreadDefinition.Description + "]"));
        }
        else
        {
          // do a quick see if we are totally filled
          if (Order.TotalFillVolume >= Order.Update.NewVolume)
          {
            // When fills already meet the new volume, e.g. 5 filled and a new volume of 5, the
            // order is finished instead of revised.
            FinishOrder(OrderChange.CancelReject);
            mPendingAction = PendingOrderAction.None;
          }
          else
          {
            // attempt to be smarter about meaningless revision log entires (for legwaiting spreads)
            string strStatusDetails = "";
            // When any leg waits for full volume, the revision is tagged "Waiting for full
            // volume"; otherwise the status detail stays empty.
            foreach (SpreadLegDefinition oSpreadLegDef in mSpreaderMarket.SpreadDefinition.Legs)
            {
              if (oSpreadLegDef.WaitForFullVolume)
              {
                strStatusDetails = "Waiting for full volume";
                break;
              }
            }

            // Working volume becomes the new total less what has filled, e.g. a new volume of 10
            // with 3 filled leaves 7 working; price, stop, volume and max show all take the
            // requested new values.
            SpreaderOrderUpdate orderUpdate = new SpreaderOrderUpdate(mOrder)
            {
              SubmitTime = (Spreader.SpreaderHost == null) ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(),
              Change = OrderChange.Changed,
              StatusDetail = strStatusDetails,
              ResponsePending = ResponsePending.None,

              // now store updated info
              WorkingVolume = Order.Update.NewVolume - Order.TotalFillVolume,
              TotalFillVolume = (mOrderFills != null) ? mOrderFills.BalancedQty : 0,
              CurrentLimitPrice = Order.Update.NewLimitPrice,
              CurrentStopPrice = Order.Update.NewStopPrice,
              CurrentVolume = Order.Update.NewVolume,
              CurrentMaxShow = Order.Update.NewMaxShow
            };
            mOrder.UpdateOrder(orderUpdate);
            SpreaderExecution.Label(mOrder.Market.MarketID + " - Order Revision Attempt - OrdId (" + mOrder.UniqueID + ") " + ((mOrder.BuySell == BuySell.Buy) ? "Buy" : "Sell") + " " + mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" + mOrder.WorkingPrice.ToString() + ") Cash (" + mOrder.WorkingPrice.GetValueOrDefault().ToCash(mOrder.Market).ToString() + ") NewVol (" + Order.Update.NewVolume.ToString() + ") NewLimit (" + Order.Update.NewLimitPrice.ToString() + ") Details (" + strStatusDetails + ")");
            Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(mOrder.UniqueID + " - Order Revision. " + ((mOrder.BuySell == BuySell.Buy) ? "Buy" : " Sell") + " " + mOrder.WorkingVolume.ToString() + "@" + Price.ToDisplay(mOrder.Market, mOrder.WorkingPrice) + " (" + mOrder.WorkingPrice.ToString() + "),  Strategy [" + mSpreaderMarket.SpreadDefinition.Description + "]"));
          }
          mPendingAction = PendingOrderAction.None;
          // Reached after both the finished and the changed paths, so leg submission is retried
          // with the pending action already cleared.
          TrySubmitLegOrders();
        }
      }
    }
  }
}
