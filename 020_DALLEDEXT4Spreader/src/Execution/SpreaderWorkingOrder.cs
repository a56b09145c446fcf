/*
 * Takes one spreader order through submission. The constructor stores the order, starts an
 * execution log, sets up a disabled repeating timer and subscribes to portfolio changes. WorkOrder
 * may only run while the state is Pending; it checks the market, the price type and the market
 * mode, and each failed check posts a notification and calls FinishOrder with SubmitReject. On
 * success, under mSyncLock, it builds per-leg order tables and fill calculators, subscribes to
 * markets and marks the order Working. For Hit or Undefined orders it also prices the spread from
 * leg depth and logs the leg quotes of the resulting execution plan.
 */
using System;
using System.Linq;
using System.Timers;
using System.ComponentModel;
using System.Collections.Generic;
using DALLEDEX.T4Spreader;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Defintion;
using DALLEDEX.T4Spreader.Position;
using DALLEDEX.T4Spreader.Execution.Report;
using DALLEDEX.Messages;

namespace DALLEDEX.T4Spreader.Execution {
    internal partial class SpreaderWorkingOrder {
        /// <summary>
        /// Leaves the order Pending; nothing is sent until WorkOrder is called.
        /// </summary>
        public SpreaderWorkingOrder(DALLEDEX.T4Spreader.Position.SpreaderOrder order) {
            this.mOrder = order;
            this.mOrderState = SpreaderOrderState.Pending;
            Tracing.InfoTrace("SpreaderWorkingOrder(), [{0}], New working order.", new object[1] {
                this.Description
            });
            // Only a spreader market has a strategy to label; WorkOrder rejects any other market.
            if (this.SpreaderExecution != null && this.mOrder != null && this.mOrder.Market is SpreaderMarket)
                this.SpreaderExecution.Label(this.mOrder.UniqueID + " - New SpreaderWorkingOrder for strategy [" + (this.mOrder.Market as SpreaderMarket).SpreadDefinition.Description + "], MarketID: [" + this.mOrder.Market.MarketID + "]");
            // The log starts with the spread definition, then the order, then a separator line, so
            // every report opens with the same header.
            this.mExecReport = new ExecutionLog();
            // The as-cast yields null for a market that is not a SpreaderMarket, and the entry is
            // still appended with that null.
            this.mExecReport.Append(new SpreadDefReportEntry(this.mOrder.Market as SpreaderMarket));
            this.mExecReport.Append(new SpreadOrderReportEntry(this.mOrder));
            this.mExecReport.Append(new TextReportEntry("~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~"));
            // With AutoReset true, OnLegWorkingOrder will run every 30,000 ms
            // (moWorkingOrderTimerInterval) once the timer is enabled; it starts disabled here.
            this.moWorkingOrderTimer.Elapsed += new ElapsedEventHandler(this.OnLegWorkingOrder);
            this.moWorkingOrderTimer.Interval = (double) this.moWorkingOrderTimerInterval;
            this.moWorkingOrderTimer.AutoReset = true;
            this.moWorkingOrderTimer.Enabled = false;
            // Spreader.PortfolioChanged is static, so while this handler stays attached the
            // Spreader type holds a reference to this instance.
            Spreader.PortfolioChanged += new EventHandler<PortfolioChangedEventArgs>(this.host_Reconnection);
        }

        /// <summary>
        /// Can be called more than once: mHalted makes every call after the first return without
        /// unsubscribing again.
        /// </summary>
        public void HaltOrder() {
            if (this.mHalted)
                return;
            this.mHalted = true;
            this.UnSubscribeMarkets();
        }

        /// <summary>
        /// Each check below is a separate exit. A failed check does three things: it reports the
        /// failure, calls FinishOrder and, on some paths, pushes a SubmitReject update. Only when
        /// every check passes does the order reach the locked setup block.
        /// </summary>
        public void WorkOrder() {
            // A second call after the state has left Pending throws instead of submitting again.
            if (this.mOrderState != SpreaderOrderState.Pending)
                throw new ApplicationException(string.Format("SpreaderWorkingOrder.WorkOrder() called but order is not in the pending state. Order: [{0}], Current state: {1}", this.Description, this.mOrderState));
            // Cached in mSpreaderMarket for the rest of the order's life, for example for
            // GetBestPriceForStrategyHitorMarketOrder.
            this.mSpreaderMarket = this.mOrder.Market as SpreaderMarket;
            if (this.mSpreaderMarket == null) {
                Tracing.ErrorTrace("SpreaderWorkingOrder.WorkOrder(), [{0}], Order does not have a valid market. Order market is: {1}", new object[2] {
                    this.Description,
                    this.mOrder.Market == null ? "<null>" : string.Format("{0} [{1}]", this.mOrder.Market.Display.Description(true), this.mOrder.Market.MarketID)
                });
                // Uses an empty market text when the market is null, so the message is still
                // built.
                Spreader.SpreaderHost.PostMessage(this.SpreaderNotification.LabelWithNotification(this.mOrder.UniqueID + " - Submission Failed. Invalid Market. Order Market: " + (this.mOrder.Market == null ? "" : this.mOrder.Market.Display.Description(true) + " : " + this.mOrder.Market.MarketID), "", false, "", "", ""), MessagePost.Asynchronous);
                // An empty DateTime? is passed, so no finish time is supplied on this path.
                this.FinishOrder(OrderChange.SubmitReject, "Invalid market.", new DateTime?());
            } else {
                // Only Limit, Hit and Undefined pass; any other price type is rejected here.
                if (this.mOrder.PriceType != PriceType.Limit && this.mOrder.PriceType != PriceType.Hit && this.mOrder.PriceType != PriceType.Undefined) {
                    string imsg = "Order";
                    OrderChange chg = OrderChange.None;
                    // Every case yields SubmitReject; Market only changes the wording, e.g. a
                    // Market order gives "Add Market Trade Rejected. Market Trades Not allowed: …"
                    // while Stop gives "…Stop Order Rejected…".
                    switch (this.mOrder.PriceType) {
                    default:
                        chg = OrderChange.SubmitReject;
                        break;
                    case PriceType.Market:
                        chg = OrderChange.SubmitReject;
                        imsg = "Trade";
                        break;
                    }
                    Spreader.SpreaderHost.PostMessage(this.SpreaderNotification.LabelWithNotification(this.mOrder.UniqueID + " - Add " + this.mOrder.PriceType + " " + imsg + " Rejected. " + this.mOrder.PriceType + " " + imsg + "s Not allowed: " + (this.mOrder.Market == null ? "" : this.mOrder.Market.Display.Description(true) + " : " + this.mOrder.Market.MarketID), "", false, "", "", ""), MessagePost.Asynchronous);
                    this.FinishOrder(chg, this.mOrder.PriceType.ToString() + " " + imsg + " Not Allowed in Custom Strategies.", new DateTime?());
                    // After FinishOrder, the order also gets an update carrying the SubmitReject
                    // change, its current limit price and volume, and a submit time. That time is
                    // the host's remote time, or local high-resolution time when there is no host.
                    SpreaderOrderUpdate spreaderOrderUpdate = new SpreaderOrderUpdate(this.mOrder) {
                        CurrentLimitPrice = this.mOrder.CurrentLimitPrice,
                        CurrentVolume = new int?(this.mOrder.CurrentVolume),
                        SubmitTime = new DateTime?(Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime()),
                        Change = chg
                    };
                    this.mOrder.UpdateOrder(spreaderOrderUpdate);
                    this.mPendingAction = PendingOrderAction.None;
                } else {
                    // The depth snapshot's mode is used first; only when it is Undefined is the
                    // market asked for its spreader mode.
                    MarketMode marketMode = this.mSpreaderMarket.GetDepth().Mode;
                    if (marketMode == MarketMode.Undefined) {
                        MarketMode marketModeStatus = this.mSpreaderMarket.GetSpreaderMarketMode("SpreaderWorkingOrder::WorkOrder", false, false);
                        // When the two modes are equal this assignment changes nothing, so the
                        // effect is to take the queried mode.
                        if (marketModeStatus != marketMode)
                            marketMode = marketModeStatus;
                    }
                    Spreader.SpreaderHost.PostMessage(this.SpreaderNotification.LabelWithNotification(this.mOrder.UniqueID + " - Market Mode at Order Submit [" + marketMode.ToString() + "] - " + (this.mOrder.Market == null ? "" : this.mOrder.Market.Display.Description(true) + " : " + this.mOrder.Market.MarketID), "", false, "", "", ""), MessagePost.Asynchronous);
                    // Hit and Undefined orders cross the market straight away, so they need mode
                    // Open exactly; PreOpen or Quoted is not enough for them.
                    if ((this.mOrder.PriceType == PriceType.Hit || this.mOrder.PriceType == PriceType.Undefined) && marketMode != MarketMode.Open) {
                        Spreader.SpreaderHost.PostMessage(this.SpreaderNotification.LabelWithNotification(this.mOrder.UniqueID + " - Rejected on Mode [" + marketMode.ToString() + "]. " + this.mOrder.PriceType.ToString() + " Orders are only allowed while the market is open: " + (this.mOrder.Market == null ? "" : this.mOrder.Market.Display.Description(true) + " : " + this.mOrder.Market.MarketID), "", false, "", "", ""), MessagePost.Asynchronous);
                        this.FinishOrder(OrderChange.SubmitReject, this.mOrder.PriceType.ToString() + " Orders are only allowed while the market is open.", new DateTime?());
                        SpreaderOrderUpdate spreaderOrderUpdate = new SpreaderOrderUpdate(this.mOrder) {
                            SubmitTime = new DateTime?(Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime()),
                            Change = OrderChange.SubmitReject
                        };
                        this.mOrder.UpdateOrder(spreaderOrderUpdate);
                        this.mPendingAction = PendingOrderAction.None;
                    } else {
                        // Modes are checked only when IsMarketModeToValidate allows it; then any
                        // mode except Open, Quoted, PreOpen or OpenClearing rejects the order.
                        if (this.IsMarketModeToValidate(marketMode) && (marketMode != MarketMode.Open && marketMode != MarketMode.Quoted && (marketMode != MarketMode.PreOpen && marketMode != MarketMode.OpenClearing))) {
                            Tracing.WarnTrace("SpreaderWorkingOrder.WorkOrder(), [{0}], Market is not open. Market: {1}, Mode: {2}", new object[3] {
                                this.Description,
                                this.mOrder.Market == null ? "<null>" : string.Format("{0} [{1}]", this.mOrder.Market.Display.Description(true), this.mOrder.Market.MarketID),
                                marketMode
                            });
                            Spreader.SpreaderHost.PostMessage(this.SpreaderNotification.LabelWithNotification(this.mOrder.UniqueID + " - Market Not Open. Market [" + (this.mOrder.Market == null ? "" : this.mOrder.Market.Display.Description(true) + " : " + this.mOrder.Market.MarketID) + "] Mode [" + marketMode.ToString() + "]", "", false, "", "", ""), MessagePost.Asynchronous);
                            // Unlike the other reject paths, this one passes the current host time
                            // (or local time without a host) as the finish time.
                            this.FinishOrder(OrderChange.SubmitReject, "Market not open.", new DateTime?(Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime()));
                        } else {
                            this.ValidateSpreadPriceLimits(false, false);
                            // A non-Success result returns at once; this method itself posts
                            // nothing and changes no state on that path.
                            if (this.ValidateOrderForMaxLegSizes(true, true) != SubmitOrderResult.Success)
                                return;
                            // Tags containing ": Act" mark account-group orders. For a tag like
                            // "Group1: Act…", splitting on ':' and trimming the first part names
                            // the group "Group1".
                            if (this.mOrder != null && this.mOrder.Tag != null && this.mOrder.Tag.IndexOf(": Act") != -1) {
                                char[] separators = new char[1] {
                                    ':'
                                };
                                string[] tagParts = this.mOrder.Tag.Split(separators);
                                if (tagParts.Length != 0)
                                    Spreader.SpreaderHost.PostMessage(this.SpreaderNotification.LabelWithNotification(this.mOrder.UniqueID + " - Custom Strategies Order for Account Group (" + tagParts[0].Trim() + ") " + (this.mOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + this.mOrder.WorkingVolume + "@" + Price.ToDisplay((Price.IMarketConversion) this.mOrder.Market, this.mOrder.WorkingPrice) + " (" + this.mOrder.WorkingPrice + "), Strategy [" + this.mSpreaderMarket.SpreadDefinition.Description + "] Market Mode [" + marketMode.ToString() + "] Group Account [" + this.mOrder.Account.AccountNumber + "]", "", false, "", "", ""), MessagePost.Asynchronous);
                            }
                            // The whole setup runs under mSyncLock, including the depth update at
                            // the end, so it cannot overlap other work that takes the same lock.
                            lock (this.mSyncLock) {
                                // OrderSubmitting stays true for the whole setup and is cleared on
                                // both the success path and the exception path.
                                this.mSpreaderMarket.OrderSubmitting = true;
                                this.OnOrderStateChanged(SpreaderOrderState.WorkingSubmitting, "Submitting");
                                try {
                                    // Both arrays are indexed by leg position. With a three-leg
                                    // spread, each gets three entries: an empty order dictionary
                                    // and an empty result list.
                                    this.mLegWorkingOrders = new Dictionary<string, DALLEDEX.APIPlus.Order>[this.mSpreaderMarket.Legs.Count];
                                    this.mLegOrderResults = new List<LegOrderResult>[this.mSpreaderMarket.Legs.Count];
                                    for (int index = 0; index < this.mSpreaderMarket.Legs.Count; ++index) {
                                        this.mLegWorkingOrders[index] = new Dictionary<string, DALLEDEX.APIPlus.Order>();
                                        this.mLegOrderResults[index] = new List<LegOrderResult>();
                                    }
                                    // The legs are taken in LegMarkets order, so fill calculations
                                    // line up with the per-leg arrays above.
                                    SpreadLegDefinition[] legDefinitions = this.mSpreaderMarket.LegMarkets.Select(m => m.LegDefinition).ToArray();
                                    // Three separate calculators are built from the same legs;
                                    // only the third gets true as its last argument. Its Balanced
                                    // flag later picks the execution strategy.
                                    this.mOrderFills = new FillCalc((DALLEDEX.APIPlus.Market) this.mSpreaderMarket, legDefinitions, false);
                                    this.mOrderFillCalc = new FillCalc((DALLEDEX.APIPlus.Market) this.mSpreaderMarket, legDefinitions, false);
                                    this.mExecutionFillCalc = new FillCalc((DALLEDEX.APIPlus.Market) this.mSpreaderMarket, legDefinitions, true);
                                    this.SubscribeMarkets();
                                    string submittingStateDetail = "";
                                    // The status detail becomes "Waiting for full volume" if at
                                    // least one leg has WaitForFullVolume; otherwise it stays
                                    // empty.
                                    foreach (SpreadLegDefinition leg in this.mSpreaderMarket.SpreadDefinition.Legs) {
                                        if (leg.WaitForFullVolume) {
                                            submittingStateDetail = "Waiting for full volume";
                                            break;
                                        }
                                    }
                                    // The working volume, prices and max show come from the
                                    // order's pending Update request, and TotalFillVolume is read
                                    // from mOrderFills just after it was created.
                                    SpreaderOrderUpdate spreaderOrderUpdate = new SpreaderOrderUpdate(this.mOrder) {
                                        SubmitTime = new DateTime?(Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime()),
                                        Change = OrderChange.SubmitSuccess,
                                        ResponsePending = ResponsePending.None,
                                        Status = OrderStatus.Working,
                                        StatusDetail = submittingStateDetail,
                                        WorkingVolume = this.Order.Update.NewVolume,
                                        TotalFillVolume = this.mOrderFills != null ? this.mOrderFills.BalancedQty : 0,
                                        CurrentLimitPrice = this.Order.Update.NewLimitPrice,
                                        CurrentStopPrice = this.Order.Update.NewStopPrice,
                                        CurrentVolume = new int?(this.Order.Update.NewVolume),
                                        CurrentMaxShow = new int?(this.Order.Update.NewMaxShow),
                                        UserName = this.Order.Update.UserName
                                    };
                                    this.mOrder.UpdateOrder(spreaderOrderUpdate);
                                    // The "(Trigger)" text is inserted twice in the label, once
                                    // after "ORDER" and once before "OrdId".
                                    string trigger = "";
                                    if (this.mSpreaderMarket.SpreadDefinition.PricingTrigger)
                                        trigger = "(Trigger)";
                                    this.SpreaderExecution.Label(this.mOrder.Market.MarketID + " - Custom Strategies ORDER " + trigger + " - " + trigger + "OrdId (" + this.mOrder.UniqueID + ") Strategy (" + this.mSpreaderMarket.SpreadDefinition.Description + ") Account (" + this.mOrder.Account.AccountNumber + ") User (" + this.mOrder.Username + ")");
                                    this.TraceMarket((SpreaderMarket) this.mOrder.Market, this.mOrder.Market.MarketID + " - Custom Strategies Order Submitted - OrdId (" + this.mOrder.UniqueID + ") Strategy (" + this.mSpreaderMarket.SpreadDefinition.Description + ") " + submittingStateDetail + " " + (this.mOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + this.mOrder.WorkingVolume + "@" + Price.ToDisplay((Price.IMarketConversion) this.mOrder.Market, this.mOrder.WorkingPrice) + " (" + this.mOrder.WorkingPrice + ") Cash (" + this.mOrder.WorkingPrice.GetValueOrDefault().ToCash((Price.IMarketConversion) this.mOrder.Market) + ") Definition: " + this.mSpreaderMarket.SpreadDefinition.ToString() + ") Quotation Method (" + this.mSpreaderMarket.SpreadDefinition.QuotationMethod.ToString() + ") Account: " + this.mOrder.Account.AccountNumber);
                                    Spreader.SpreaderHost.PostMessage(this.SpreaderNotification.LabelWithNotification(this.mOrder.UniqueID + " - Custom Strategies Order Submitted: " + (this.mOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + this.mOrder.WorkingVolume + "@" + Price.ToDisplay((Price.IMarketConversion) this.mOrder.Market, this.mOrder.WorkingPrice) + " (" + this.mOrder.WorkingPrice + "), Strategy [" + this.mSpreaderMarket.SpreadDefinition.Description + "] Market Mode [" + marketMode.ToString() + "] Quotation Method [" + this.mSpreaderMarket.SpreadDefinition.QuotationMethod.ToString() + "] Account [" + this.mOrder.Account.AccountNumber + "]", "", false, "", "", ""), MessagePost.Asynchronous);
                                    // For Hit and Undefined orders the leg plan is worked out here
                                    // and reported, so the intended leg prices show up in
                                    // notifications at submission.
                                    if (this.mOrder.PriceType == PriceType.Hit || this.mOrder.PriceType == PriceType.Undefined) {
                                        Spreader.SpreaderHost.PostMessage(this.SpreaderNotification.LabelWithNotification(this.mOrder.UniqueID + " - Strategy Order At " + this.mOrder.PriceType.ToString() + ": " + (this.mOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + this.mOrder.WorkingVolume.ToString() + "@" + this.mOrder.PriceType.ToString() + ". Strategy [" + this.mSpreaderMarket.SpreadDefinition.Description + "]", "", false, "", "", ""), MessagePost.Asynchronous);
                                        ExecutionStrategy executionStrategy = (ExecutionStrategy) null;
                                        // The Balanced flag of mExecutionFillCalc chooses between
                                        // BalancedExecutionStrategy and
                                        // UnbalancedExecutionStrategy. Both are built with the
                                        // same price, volume and calculator.
                                        if (this.mExecutionFillCalc.Balanced) {
                                            if (this.mOrder.PriceType == PriceType.Hit || this.mOrder.PriceType == PriceType.Undefined) {
                                                Price? hitorMarketOrder = this.GetBestPriceForStrategyHitorMarketOrder(this.mOrder.BuySell, false);
                                                // If no best price can be computed, the limit is
                                                // pushed to the extreme: Price.MaxValue for a buy
                                                // and Price.MinValue for a sell. This keeps the plan
                                                // from being limited by price.
                                                executionStrategy = hitorMarketOrder.HasValue ? (ExecutionStrategy) new BalancedExecutionStrategy(this.mSpreaderMarket, this.mOrder.BuySell, hitorMarketOrder, this.mOrder.WorkingVolume, this.mExecutionFillCalc) : (ExecutionStrategy) new BalancedExecutionStrategy(this.mSpreaderMarket, this.mOrder.BuySell, new Price?(this.mOrder.BuySell == BuySell.Buy ? Price.MaxValue : Price.MinValue), this.mOrder.WorkingVolume, this.mExecutionFillCalc);
                                            } else
                                                executionStrategy = (ExecutionStrategy) new BalancedExecutionStrategy(this.mSpreaderMarket, this.mOrder, this.mExecutionFillCalc);
                                        } else if (this.mOrder.PriceType == PriceType.Hit || this.mOrder.PriceType == PriceType.Undefined) {
                                            Price? hitorMarketOrder = this.GetBestPriceForStrategyHitorMarketOrder(this.mOrder.BuySell, false);
                                            executionStrategy = hitorMarketOrder.HasValue ? (ExecutionStrategy) new UnbalancedExecutionStrategy(this.mSpreaderMarket, this.mOrder.BuySell, hitorMarketOrder, this.mOrder.WorkingVolume, this.mExecutionFillCalc) : (ExecutionStrategy) new UnbalancedExecutionStrategy(this.mSpreaderMarket, this.mOrder.BuySell, new Price?(this.mOrder.BuySell == BuySell.Buy ? Price.MaxValue : Price.MinValue), this.mOrder.WorkingVolume, this.mExecutionFillCalc);
                                        } else
                                            executionStrategy = (ExecutionStrategy) new UnbalancedExecutionStrategy(this.mSpreaderMarket, this.mOrder, this.mExecutionFillCalc);
                                        if (executionStrategy != null) {
                                            // The strategy is a local variable. In this method its
                                            // plan is only read to build messages, one per planned
                                            // leg quote.
                                            PriceQuotes[] executionPlan = executionStrategy.GetExecutionPlan((ExecutionPlanLog) null);
                                            for (int legIndex = 0; legIndex < executionPlan.Length; ++legIndex) {
                                                // Assumes the plan has one entry per leg in
                                                // LegMarkets order, since the same index selects the
                                                // leg market.
                                                DALLEDEX.APIPlus.MarketDepth depth = this.mSpreaderMarket.LegMarkets[legIndex].Market.GetDepth();
                                                string bids = "Bids [";
                                                string offers = "Offers [";
                                                // Lists every depth level as "(price,volume)". For
                                                // example, two bid levels give "Bids
                                                // [(100,5)(99,3)]".
                                                for (int level = 0; level < depth.Bids.Count; ++level)
                                                    bids = bids + "(" + depth.Bids.GetByIndex(level).Price + "," + depth.Bids.GetByIndex(level).Volume + ")";
                                                for (int level = 0; level < depth.Offers.Count; ++level)
                                                    offers = offers + "(" + depth.Offers.GetByIndex(level).Price + "," + depth.Offers.GetByIndex(level).Volume + ")";
                                                bids += "]";
                                                offers += "]";
                                                foreach (PriceQuote priceQuote in executionPlan[legIndex])
                                                    Spreader.SpreaderHost.PostMessage(this.SpreaderNotification.LabelWithNotification(this.mOrder.UniqueID + " - Custom Strategies " + this.mOrder.PriceType + " Order. Leg: " + (priceQuote.Side == BuySell.Buy ? "Buy" : "Sell") + " " + priceQuote.Volume + "@" + priceQuote.Price.Value + " [" + this.mSpreaderMarket.LegMarkets[legIndex].Market.Display.Description(true) + "] " + bids + " " + offers, "", false, "", "", ""), MessagePost.Asynchronous);
                                            }
                                        }
                                    }
                                    this.SpreaderExecution.Label(this.mOrder.UniqueID + " - Strategy Definition: [" + this.mSpreaderMarket.SpreadDefinition.ToString() + "], MarketID: [" + this.mOrder.Market.MarketID + "]");
                                    // Posts the full definition as XML between <xml> tags, so the
                                    // exact strategy used for this order is recorded.
                                    Spreader.SpreaderHost.PostMessage(this.SpreaderNotification.LabelWithNotification(this.mOrder.UniqueID + " - MarketID: [" + this.mOrder.Market.MarketID + "] - Order Strategy Definition: <xml>" + this.mSpreaderMarket.SpreadDefinition.ToXML() + "</xml>", "", false, "", "", ""), MessagePost.Asynchronous);
                                    // The state moves to Working before OrderSubmitting is
                                    // cleared, so the submitting flag covers the whole state
                                    // change.
                                    this.OnOrderStateChanged(SpreaderOrderState.Working, "Submitted");
                                    this.mSpreaderMarket.OrderSubmitting = false;
                                }
                                catch (Exception ex) {
                                    // The flag is cleared before FinishOrder runs, so a failed
                                    // setup does not leave the market marked as submitting.
                                    this.mSpreaderMarket.OrderSubmitting = false;
                                    Tracing.ErrorTrace("SpreaderWorkingOrder.WorkOrder(), [{0}], Order setup failed: {1}", new object[2] {
                                        this.Description,
                                        ex
                                    });
                                    // Any exception during setup, including one from
                                    // SubscribeMarkets or from building the plan, ends the order
                                    // with SubmitReject.
                                    this.FinishOrder(OrderChange.SubmitReject, "Order setup failed.", new DateTime?());
                                }
                                // Runs on both the success and failure paths. It passes the
                                // current spread depth into the depth handler straight away
                                // instead of waiting for the next market update.
                                this.mkt_MarketDepthUpdate(this.mSpreaderMarket, this.mSpreaderMarket.GetDepth());
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns the spread price that would fill the whole working volume by crossing each leg's
        /// best implied-inclusive price, or null if nothing was computed.
        /// </summary>
        private Price? GetBestPriceForStrategyHitorMarketOrder(BuySell penBuySell, bool pbEdit = false) {
            Price? bestPrice = new Price?();
            try {
                List<DALLEDEX.APIPlus.MarketDepth> marketDepthList = new List<DALLEDEX.APIPlus.MarketDepth>();
                for (int index = 0; index < this.mSpreaderMarket.LegMarkets.Count; ++index) {
                    DALLEDEX.APIPlus.MarketDepth depth = this.mSpreaderMarket.LegMarkets[index].Market.GetDepth();
                    marketDepthList.Add(depth);
                }
                List<PriceQuote> priceQuoteList = new List<PriceQuote>();
                // Only proceeds if a depth snapshot was collected for every leg.
                if (marketDepthList.Count == this.mSpreaderMarket.LegMarkets.Count) {
                    for (int index = 0; index < this.mSpreaderMarket.LegMarkets.Count; ++index) {
                        BuySell buySell;
                        // A buy of the spread trades each leg on its defined side, and a sell
                        // flips every leg. For example, selling a spread with legs Buy A / Sell B
                        // sells A and buys B.
                        if (penBuySell == BuySell.Buy)
                            buySell = this.mSpreaderMarket.SpreadDefinition.Legs[index].LegSide == BuySell.Buy ? BuySell.Buy : BuySell.Sell;
                        else
                            buySell = this.mSpreaderMarket.SpreadDefinition.Legs[index].LegSide == BuySell.Buy ? BuySell.Sell : BuySell.Buy;
                        // A buying leg takes the best offer and a selling leg the best bid, which
                        // are the prices that trade at once.
                        DALLEDEX.APIPlus.PriceVolume priceVolume = buySell == BuySell.Buy ? marketDepthList[index].BestOfferWithImplied : marketDepthList[index].BestBidWithImplied;
                        // Leg volume is the spread working volume times the leg's trade ratio. For
                        // example, 2 spreads with a ratio of 3 need 6 on that leg.
                        PriceQuote PriceQuote = new PriceQuote((DALLEDEX.APIPlus.Market) this.mSpreaderMarket, priceVolume.Price, this.mOrder.WorkingVolume * this.mSpreaderMarket.SpreadDefinition.Legs[index].TradeRatio, buySell, QuoteType.None);
                        priceQuoteList.Add(PriceQuote);
                    }
                    // The implied price is always computed with BuySell.Buy, whatever the order
                    // side; the per-leg sides above already carry the direction.
                    bestPrice = this.mSpreaderMarket.PriceCalc.ComputeImpliedPrice(BuySell.Buy, priceQuoteList.ToArray(), true);
                    // When pbEdit is set, the leg quotes are logged as "Buy|price|marketID"
                    // entries joined by commas.
                    if (pbEdit) {
                        string legTicks = null;
                        int legIndex = 0;
                        foreach (PriceQuote priceQuote in priceQuoteList)
                            legTicks = legTicks + (priceQuote.Side == BuySell.Buy ? "Buy" : "Sell") + "|" + priceQuote.Price.Value.ToString() + "|" + this.mOrder.Market.Legs[legIndex++].Market.MarketID + ",";
                        // Removes the comma left after the last leg.
                        legTicks = legTicks.TrimEnd(',');
                        this.SpreaderExecution.Label(this.mOrder.UniqueID + " - Best Ticks for Strategy " + this.mOrder.PriceType + " Order : Strategy Ticks [" + bestPrice.Value + "] Leg Ticks [" + legTicks + "] " + (this.mOrder.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + this.mOrder.WorkingVolume + " @ Market. Strategy [" + this.mSpreaderMarket.SpreadDefinition.Description + "]");
                    }
                }
            }
            catch (Exception) {
                // Any exception returns whatever bestPrice held so far. That is null if the
                // failure came before the price calculation, or the computed price if the failure
                // came during logging.
                return bestPrice;
            }
            return bestPrice;
        }
    }
}
