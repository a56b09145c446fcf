/*
 * Turns leg-level fills and fill busts into strategy-level fills for one spreader working order. A
 * leg fill is applied to the strategy order, logged, and stored as a PriceQuote in three per-leg
 * collections: mOrderFills, mOrderFillCalc and mExecutionFillCalc. mOrderFillCalc is then asked
 * for a balanced quantity; when that is positive, the leg quotes are priced through the spreader
 * market's price calculator into a SpreadTrade, which is applied to mOrder and published as a
 * market-depth trade. Busts remove the matching quotes, rerun the same balance step with a
 * FillBusted update, and prune the Spreader._Trades and _FilledOrders portfolio maps.
 * Reconciliation compares trades and orders received after a disconnect with the per-leg state,
 * and the utility checks read mLegWorkingOrders under mSyncLock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.APIPlus;
using DALLEDEX.Messages;
using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Execution.Report;
using DALLEDEX.T4Spreader.Position;

namespace DALLEDEX.T4Spreader.Execution
{
    internal partial class SpreaderWorkingOrder
    {
        #region Fill Processing

        /// <summary>
        /// Handles one leg trade for leg piLegIndex, in a fixed order: apply it to mOrder, log and
        /// notify, store the quote, then try to form a balanced strategy fill. A strategy trade,
        /// market-depth message and position check happen only when TakeBalancedFills reports a
        /// positive quantity. The closing balance line in the exec report and the label is written
        /// for every fill, balanced or not.
        /// </summary>
        private void ProcessOrderFill( DALLEDEX.APIPlus.Order poOrder, Trade poTrade, int piLegIndex )
        {
            mOrder.ProcessOrderTradeLeg( poOrder, poTrade, piLegIndex );

            Tracing.InfoTrace( "SpreaderWorkingOrder.ProcessOrderFill(), [{0}], Fill, Leg: {1} ({2}), {3}@{4}",
                               Description, piLegIndex, poOrder.Market.MarketID, poTrade.Volume, poTrade.Price );

            mExecReport.Append( "Leg Fill , Leg: {0} ({1}), {2}@{3}", piLegIndex, poOrder.Market.MarketID, poTrade.Volume, poTrade.Price );

            // The placeholder indices do not follow argument order. For example, {6} is the
            // seventh argument (the backout marker) and {5} is the Bought/Sold word, so any change
            // to the argument list must keep the indices in step.
            SpreaderExecution.Label(
                String.Format( "{0}:{1} - Leg Fill {6} - OrdId ({2}) LegOrdId ({3}) ExecId [{4}] ({5} {7} of {8} @ {9}) Volume ({10}) Ticks ({11}) TradeTime [{12}]", 
                mOrder.Market.MarketID,
                poOrder.Market.MarketID,
                mOrder.UniqueID,
                poOrder.UniqueID,
                poTrade.Display.ExchangeTradeID,
                poTrade.Display.BuySell == "Buy" ? "Bought" : "Sold", 
                (poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "",
                poTrade.Display.Volume.ToString(),
                poTrade.Order.NewVolume.ToString(),
                poTrade.Display.Price,
                poTrade.Volume.ToString(),
                poTrade.Price.ToString(),
                poTrade.Time.ToString( "MM/dd/yyyy HH:mm:ss.fff" )
                )
            );

            // Here too the indices are out of argument order: {2} is the residual volume, {3} the
            // tick price and {10} the trade time. The notification is posted asynchronously, so it
            // does not wait on the host.
            Spreader.SpreaderHost.PostMessage( SpreaderNotification.LabelWithNotification(
                String.Format( "{0} - Leg Fill {6}: [{1} {7} of {8} @ {9}] ResidualVol ({2}) Ticks ({3})] [{4}], LegOrdId [{5}] TradeTime [{10}]",
                mOrder.UniqueID,
                poTrade.Display.BuySell == "Buy" ? "Bought" : "Sold",
                poTrade.ResidualVolume.ToString(),
                poTrade.Price.ToString(), poOrder.Market.Display.Description( true ),
                poOrder.UniqueID,
                (poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "",
                poTrade.Volume.ToString(),
                poTrade.Order.NewVolume.ToString(),
                poTrade.Display.Price,
                poTrade.Time.ToString("MM/dd/yyyy HH:mm:ss.fff")
                ), "", false ),
                MessagePost.Asynchronous );

            // A non-empty Tag on the leg order marks it as a reverse-strategy backout, which is
            // the same test the labels use. Each collection gets its own PriceQuote instance
            // carrying the Trade, so reconciliation can later match by trade fields and a bust can
            // rebuild an identical quote.
            if ( poOrder.Tag != null && poOrder.Tag != "" )
            {
                mOrderFills[ piLegIndex ].Add( new PriceQuote( poTrade.Order.Market, poTrade.Price, poTrade.Volume, poOrder.BuySell, poTrade, QuoteType.FilledBackout ) );
                mOrderFillCalc[ piLegIndex ].Add( new PriceQuote( poTrade.Order.Market, poTrade.Price, poTrade.Volume, poOrder.BuySell, poTrade, QuoteType.FilledBackout ) );
                mExecutionFillCalc[ piLegIndex ].Add( new PriceQuote( poTrade.Order.Market, poTrade.Price, poTrade.Volume, poOrder.BuySell, poTrade, QuoteType.FilledBackout ) );
            }
            else
            {
                mOrderFills[ piLegIndex ].Add( new PriceQuote( poTrade.Order.Market, poTrade.Price, poTrade.Volume, poOrder.BuySell, poTrade, QuoteType.Filled ) );
                mOrderFillCalc[ piLegIndex ].Add( new PriceQuote( poTrade.Order.Market, poTrade.Price, poTrade.Volume, poOrder.BuySell, poTrade, QuoteType.Filled ) );
                mExecutionFillCalc[ piLegIndex ].Add( new PriceQuote( poTrade.Order.Market, poTrade.Price, poTrade.Volume, poOrder.BuySell, poTrade, QuoteType.Filled ) );
            }
            
            // Item1 is the balanced strategy quantity and Item2 holds the per-leg quotes that make
            // it up. Only mOrderFillCalc is consulted here, while mOrderFills supplies BalancedQty
            // for the working and filled volumes below.
            Tuple<int, PriceQuotes[]> lBalancedFill = mOrderFillCalc.TakeBalancedFills( true );

            if ( lBalancedFill.Item1 > 0 )
            {
                Quoting.IPriceCalc lImpliedPriceCalc = mSpreaderMarket.PriceCalc;
                // Each leg's quotes are collapsed into one quote at that leg's AveragePrice and
                // TotalVolume before pricing. For example, a leg holding two fills is passed as a
                // single quote. This path always prices on the Buy side.
                Price? lImpliedPrice = lImpliedPriceCalc.ComputeImpliedPrice( BuySell.Buy, // positive quantity
                    lBalancedFill.Item2.Select( pq => new PriceQuote( pq.Market, pq.AveragePrice, pq.TotalVolume, pq.Side, QuoteType.None ) ).ToArray(), true );

                // pcount numbers the quotes across all legs without resetting per leg. With two
                // quotes on leg 0 and one on leg 1, the labels read 0, 1, 2.
                int pcount = 0;
                foreach (PriceQuotes pqs in lBalancedFill.Item2)
                {
                    foreach (PriceQuote pq in pqs)
                    {
                        SpreaderExecution.Label(mOrder.UniqueID + " - " + mOrder.Market.MarketID + ": (Balanced Execution) StrategyFillDisplayPrice [" + Price.ToDisplay( mOrder.Market, lImpliedPrice )
                        + "] StrategySide [" + mOrder.BuySell.ToString()
                        +"] Leg Fill PriceQuote (" + pcount.ToString() + "): DisplayPrice [" + Price.ToDisplay( pq.Market, pq.Price ) + "] TicksPrice [" + pq.Price.ToString() + "] Volume [" + pq.Volume.ToString()
            + "] Side [" + pq.Side.ToString()+"]"
                        );
                        pcount++;
                    }
                }


                // Uses the host's remote time when a host is set, otherwise the local
                // high-resolution clock.
                DateTime now = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime();
                // The price falls back to a default Price when ComputeImpliedPrice returns null.
                // The volume is the balanced quantity, and the last argument is the volume still
                // to fill: CurrentVolume 10 with BalancedQty 4 gives 6.
                SpreadTrade lSpreadTrade = new SpreadTrade( Spreader.Host, mOrder, now, poTrade.ExchangeTime, poTrade.TradeDate, lImpliedPrice.GetValueOrDefault(), lBalancedFill.Item1, mOrder.CurrentVolume - mOrderFills.BalancedQty );

                // In this path Change is always FullyFilled, whatever working volume remains.
                // Status is copied from mOrder as it stands before ProcessOrderTrade runs.
                SpreaderOrderUpdate lsou = new SpreaderOrderUpdate()
                {
                    Time = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(),
                    ExchangeTime = poTrade.ExchangeTime,
                    Change = OrderChange.FullyFilled,
                    ResponsePending = ResponsePending.None,
                    Status = mOrder.Status,
                    StatusDetail = "",
                    WorkingVolume = mOrder.CurrentVolume - mOrderFills.BalancedQty,
                    TotalFillVolume = mOrderFills.BalancedQty,
                    ExchangeSvr = "",
                    AccountSvr = "",
                    UserSvr = "",
                    UserName = mOrder.Username
                };

                // The update and trade are applied to the strategy order first, and the order is
                // then handed back to the host with AddOrder.
                mOrder.ProcessOrderTrade( lsou, lSpreadTrade );

                Spreader.SpreaderHost.AddOrder( mOrder );

                // ActualTotalTradedVolume grows by each strategy trade here. The bust path lowers
                // it and floors it at zero.
                mSpreaderMarket.ActualTotalTradedVolume += lSpreadTrade.Volume;

                MsgMarketDepthTradeD lTrade = new MsgMarketDepthTradeD();

                lTrade.MarketID = mSpreaderMarket.MarketID;
                lTrade.Time = lSpreadTrade.Time;
                lTrade.DueToSpread = false;
                // Side is reversed for the tape: a Sell strategy trades at the Bid, and a Buy
                // strategy at the Offer.
                lTrade.AtBidOrOffer = ( mOrder.BuySell == BuySell.Sell ? BidOffer.Bid : BidOffer.Offer );
                lTrade.LastTradeVolume = lSpreadTrade.Volume;
                lTrade.LastTradePrice = lSpreadTrade.Price;
                // TotalTradedVolume comes from the market's own counter, not from
                // ActualTotalTradedVolume. The notification below prints both as TTV
                // [total|actual].
                lTrade.TotalTradedVolume = mSpreaderMarket.TotalTradedVolume;

                Spreader.SpreaderHost.PostMessage( lTrade, MessagePost.Asynchronous );

                string lNotification =
                    mOrder.UniqueID + " - (Balanced Execution) Strategy Fill:  " +
                    "[" + (mOrder.BuySell == BuySell.Buy ? "Bought" : "Sold") + " " + lBalancedFill.Item1.ToString() + " of " + mOrder.CurrentVolume.ToString() + " @ " + Price.ToDisplay(mOrder.Market, lImpliedPrice) + "]" +
                    " [" + mOrder.Market.Display.Description(true) + "] Trade Time [ " + lTrade.Time.ToString("MM/dd/yyyy HH:mm:ss.fff") + "] TTV [" + lTrade.TotalTradedVolume.ToString() + "|" + mSpreaderMarket.ActualTotalTradedVolume.ToString() + "]";

                Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(lNotification, "", false), MessagePost.Asynchronous);

                SpreaderExecution.Label(lNotification);
            
                // The current execution plan is fetched with a null argument only so it can be
                // logged. Its quotes are numbered across legs the same way as pcount.
                if ( moExecutionStrategy != null )
                {
                    PriceQuotes[] loCurrentPlan = moExecutionStrategy.GetExecutionPlan( null );

                    int lPlanCount = 0;
                    foreach (PriceQuotes pqs in loCurrentPlan)
                    {
                        foreach (PriceQuote pq in pqs)
                        {
                            SpreaderExecution.Label(mOrder.UniqueID + " - " + mOrder.Market.MarketID + ": Current Execution Plan - " + "Leg PriceQuote (" + lPlanCount.ToString() + "): DisplayPrice [" + Price.ToDisplay(pq.Market, pq.Price) + "] TicksPrice [" + pq.Price.ToString() + "] Volume [" + pq.Volume.ToString()
                        + "] Side [" + pq.Side.ToString()+"]"
                            );
                            lPlanCount++;
                        }
                    }
                }
                // Runs only after a balanced strategy fill. The bust path calls it with the same
                // flags.
                AreStrategyPositionsShared( mOrder, true, true, false, false );
            }

            // Runs for every leg fill, including those that produced no strategy fill.
            mExecReport.Append( "Current: {0}  Working: {1}  Filled: {2}", mOrder.CurrentVolume, mOrder.WorkingVolume, mOrder.TotalFillVolume );

            // The cash figure uses WorkingPrice.GetValueOrDefault(), so an order with no working
            // price is shown at the default Price.
            SpreaderExecution.Label( 
                String.Format("{0} - Strategy Current Balance - OrdId ({1}) {2} {3}@{4} ({5}) Cash ({6}) - Working ({7}) Filled ({8})",
                mOrder.Market.MarketID,
                mOrder.UniqueID,
                mOrder.BuySell == BuySell.Buy ? "Buy" : "Sell", mOrder.CurrentVolume.ToString(), 
                Price.ToDisplay( mOrder.Market, mOrder.WorkingPrice ), 
                mOrder.WorkingPrice.ToString(),
                mOrder.WorkingPrice.GetValueOrDefault().ToCash( mOrder.Market ).ToString(),
                mOrder.WorkingVolume.ToString(),
                mOrder.TotalFillVolume.ToString()
                )
            );
        }


        /// <summary>
        /// Handles a bust, which arrives as a trade with negative volume; a null trade or a zero or
        /// positive volume does nothing. The matching quote is removed from all three per-leg
        /// collections, and the balance step is rerun with a FillBusted update. After that, the
        /// order is removed from the host if it reports itself busted, the portfolio maps are
        /// adjusted, and ProcessWorkingOrder runs again when no leg orders remain working.
        /// </summary>
        private void ProcessBustedFill( DALLEDEX.APIPlus.Order poOrder, Trade poTrade, int piLegIndex )
        {
            // For example, busting a 3-lot fill gives Volume -3, which enters this block.
            if ( poTrade != null && poTrade.Volume < 0 )
            {
                mOrder.ProcessOrderTradeLeg( poOrder, poTrade, piLegIndex );

                Tracing.InfoTrace( "SpreaderWorkingOrder.ProcessBustedFill(), [{0}], Fill Bust, Leg: {1} ({2}), {3}@{4} - ResVol: {5} ExchgID: {6}",
                                   Description, piLegIndex, poOrder.Market.MarketID, poTrade.Volume, poTrade.Price, poTrade.ResidualVolume, poTrade.ExchangeTradeID );

                mExecReport.Append( "Leg Fill Bust, Leg: {0} ({1}), {2}@{3}", piLegIndex, poOrder.Market.MarketID, poTrade.Volume, poTrade.Price );

                SpreaderExecution.Label(
                String.Format("{0}:{1} - Leg Fill Bust {6} - OrdId ({2}) LegOrdId ({3}) ExecId [{4}] (Busted {5} {7} of {8} @ {9}) Volume ({10}) Ticks ({11}) ResVol ({12})", 
                mOrder.Market.MarketID,
                poOrder.Market.MarketID,
                mOrder.UniqueID,
                poOrder.UniqueID,
                poTrade.ExchangeTradeID,
                poTrade.Display.BuySell == "Buy" ? "Buy" : "Sell", 
                (poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "",
                poTrade.Volume.ToString(),
                poTrade.Order.NewVolume.ToString(),
                poTrade.Display.Price,
                poTrade.Volume.ToString(),
                poTrade.Price.ToString(),
                poTrade.ResidualVolume.ToString()
                )
                );

                Spreader.SpreaderHost.PostMessage( SpreaderNotification.LabelWithNotification(
                String.Format("{0} - Leg Fill Bust {6}: Busted Trade [{1} {7} of {8} @ {9}) ResidualVol ({2}) Ticks ({3})] [{4}], LegOrdId [{5}]",
                mOrder.UniqueID,
                poTrade.Display.BuySell == "Buy" ? "Buy" : "Sell",
                poTrade.ResidualVolume.ToString(),
                poTrade.Price.ToString(),
                poOrder.Market.Display.Description( true ),
                poOrder.UniqueID,
                (poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "",
                poTrade.Volume.ToString(),
                poTrade.Order.NewVolume.ToString(),
                poTrade.Display.Price
                ),
                "", false ),
                MessagePost.Asynchronous );



                // The quote to remove is rebuilt with -poTrade.Volume, so a -3 bust looks for a
                // volume-3 quote. Market, price, side, trade and quote type must also match, with
                // the type chosen by the same Tag test used when the fill was stored.
                if ( poOrder.Tag != null && poOrder.Tag != "" )
                {
                    mOrderFills[ piLegIndex ].Remove( new PriceQuote( poTrade.Order.Market, poTrade.Price, -poTrade.Volume, poOrder.BuySell, poTrade, QuoteType.FilledBackout ) );
                    mOrderFillCalc[ piLegIndex ].Remove( new PriceQuote( poTrade.Order.Market, poTrade.Price, -poTrade.Volume, poOrder.BuySell, poTrade, QuoteType.FilledBackout ) );
                    mExecutionFillCalc[ piLegIndex ].Remove( new PriceQuote( poTrade.Order.Market, poTrade.Price, -poTrade.Volume, poOrder.BuySell, poTrade, QuoteType.FilledBackout ) );
                }
                else
                {
                    mOrderFills[ piLegIndex ].Remove( new PriceQuote( poTrade.Order.Market, poTrade.Price, -poTrade.Volume, poOrder.BuySell, poTrade, QuoteType.Filled ) );
                    mOrderFillCalc[ piLegIndex ].Remove( new PriceQuote( poTrade.Order.Market, poTrade.Price, -poTrade.Volume, poOrder.BuySell, poTrade, QuoteType.Filled ) );
                    mExecutionFillCalc[ piLegIndex ].Remove( new PriceQuote( poTrade.Order.Market, poTrade.Price, -poTrade.Volume, poOrder.BuySell, poTrade, QuoteType.Filled ) );
                }

                // Balancing is rerun on what remains after the removal. A positive quantity is
                // reported as a FillBusted strategy trade.
                Tuple<int, PriceQuotes[]> lBalancedFill = mOrderFillCalc.TakeBalancedFills( true );

                if ( lBalancedFill.Item1 > 0 )
                {
                    Quoting.IPriceCalc lImpliedPriceCalc = mSpreaderMarket.PriceCalc;
                    // Unlike the fill path, this prices on the strategy order's own side.
                    Price? lImpliedPrice = lImpliedPriceCalc.ComputeImpliedPrice( mOrder.BuySell, // positive quantity
                        lBalancedFill.Item2.Select( pq => new PriceQuote( pq.Market, pq.AveragePrice, pq.TotalVolume, pq.Side, QuoteType.None ) ).ToArray(), true );

                    DateTime now = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime();
                    // The remaining-volume argument here is the bust trade's ResidualVolume, not
                    // CurrentVolume minus BalancedQty.
                    SpreadTrade lSpreadTrade = new SpreadTrade( Spreader.Host, mOrder, now, poTrade.ExchangeTime, poTrade.TradeDate, lImpliedPrice.GetValueOrDefault(), lBalancedFill.Item1, poTrade.ResidualVolume );

                    // The update forces Status to Open with a fixed detail text, rather than
                    // copying mOrder.Status.
                    SpreaderOrderUpdate lsou = new SpreaderOrderUpdate()
                    {
                        Time = Spreader.SpreaderHost == null ? HighResolutionDateTime.Now : Spreader.SpreaderHost.Host().RemoteTime(),
                        ExchangeTime = poTrade.ExchangeTime,
                        Change = OrderChange.FillBusted,
                        ResponsePending = ResponsePending.None,
                        Status = OrderStatus.Open,
                        StatusDetail = "Fill busted.",
                        WorkingVolume = mOrder.CurrentVolume - mOrderFills.BalancedQty,
                        TotalFillVolume = mOrderFills.BalancedQty,
                        ExchangeSvr = "",
                        AccountSvr = "",
                        UserSvr = "",
                        UserName = mOrder.Username
                    };

                    mOrder.ProcessOrderTrade( lsou, lSpreadTrade );

                    // Math.Max keeps the counter from going negative: 2 minus a 5-lot trade gives
                    // 0.
                    mSpreaderMarket.ActualTotalTradedVolume = Math.Max(0, mSpreaderMarket.ActualTotalTradedVolume - lSpreadTrade.Volume );

                    MsgMarketDepthTradeD lTrade = new MsgMarketDepthTradeD();

                    lTrade.MarketID = mSpreaderMarket.MarketID;
                    lTrade.Time = lSpreadTrade.Time;
                    lTrade.DueToSpread = false;
                    // A bust is published with no bid/offer side and a negated volume, so a 5-lot
                    // reversal appears as -5.
                    lTrade.AtBidOrOffer = BidOffer.None; 
                    lTrade.LastTradeVolume = -lSpreadTrade.Volume;
                    lTrade.LastTradePrice = lSpreadTrade.Price;
                    lTrade.TotalTradedVolume = mSpreaderMarket.TotalTradedVolume;

                    Spreader.SpreaderHost.PostMessage( lTrade, MessagePost.Asynchronous );

                    AreStrategyPositionsShared( mOrder, true, true, false, false );
                }


                mExecReport.Append( "Current: {0}  Working: {1}  Filled: {2}", mOrder.CurrentVolume, mOrder.WorkingVolume, mOrder.TotalFillVolume );

                SpreaderExecution.Label(
                    String.Format("{0} - Strategy Current Balance (after fill bust) - OrdId ({1}) {2} {3}@{4} ({5}) Cash ({6}) - Working ({7}) Filled ({8})",
                    mOrder.Market.MarketID,
                    mOrder.UniqueID,
                    mOrder.BuySell == BuySell.Buy ? "Buy" : "Sell", mOrder.CurrentVolume.ToString(), 
                    Price.ToDisplay( mOrder.Market, mOrder.WorkingPrice ), 
                    mOrder.WorkingPrice.ToString(),
                    mOrder.WorkingPrice.GetValueOrDefault().ToCash( mOrder.Market ).ToString(),
                    mOrder.WorkingVolume.ToString(),
                    mOrder.TotalFillVolume.ToString()
                        )
                );

                // Removal from the host depends only on mOrder's own busted check, not on whether
                // a balanced quantity was found above.
                if ( mOrder.isOrderBusted() )
                {
                    Spreader.SpreaderHost.RemoveOrder(mOrder);
                }

                // The portfolio is adjusted for every bust that passed the negative-volume guard.
                AdjustSpreaderPortfolioPerBustedFill(poOrder, poTrade);  //in Spreader._Trades

                // ProcessWorkingOrder is re-entered with the leg order only when mLegWorkingOrders
                // holds no orders and the state is not WorkingSubmittedBalance.
                if ( !AreLegsWorking() && ( mOrderState != SpreaderOrderState.WorkingSubmittedBalance ) )
                {
                    ProcessWorkingOrder( poOrder );
                }
            }
        }

        /// <summary>
        /// Removes at most one trade from Spreader._Trades under the leg order's UniqueID. It acts
        /// only when the order's Change is FillBusted and the trade volume is negative. The first
        /// stored trade that matches on price, positive volume and side is taken. If that empties
        /// the list, the order is dropped from _FilledOrders and a second notification is posted.
        /// </summary>
        private void AdjustSpreaderPortfolioPerBustedFill( DALLEDEX.APIPlus.Order poOrder, Trade poTrade )
        {
            if (poOrder != null && poTrade != null)
            {
                if (poOrder.Change == OrderChange.FillBusted && poTrade.Volume < 0)
                {
                    if (Spreader._Trades.ContainsKey(poOrder.UniqueID))
                    {
                        Trade deletedTrade = null;
                        foreach (var trade in Spreader._Trades[poOrder.UniqueID])
                        {
                            // Volume is compared negated. Only a stored trade whose volume equals
                            // the bust volume negated back to positive matches here.
                            if (trade.Price.Equals(poTrade.Price) && trade.Volume == -poTrade.Volume && trade.Order.BuySell == poTrade.Order.BuySell)
                            {
                                 deletedTrade = trade;
                                 break;
                            }
                        }
                        // When nothing matches, the maps are left unchanged and no notification is
                        // sent.
                        if (deletedTrade != null)
                        {
                            Spreader._Trades[poOrder.UniqueID].Remove(deletedTrade);

                            Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(
                            String.Format("{0} - Porfolio trades adjusted per this fill bust {5}: Busted Trade [{1} {6} of {7} @ {8}) ResidualVol ({2}) Ticks ({3})] [{4}], LegOrdId [{9}]",
                            mOrder.UniqueID,
                            poTrade.Display.BuySell == "Buy" ? "Buy" : "Sell",
                            poTrade.ResidualVolume.ToString(),
                            poTrade.Price.ToString(),
                            poOrder.Market.Display.Description( true ),
                            (poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "",
                            poTrade.Volume.ToString(),
                            poTrade.Order.NewVolume.ToString(),
                            poTrade.Display.Price,
                            poOrder.UniqueID
                            ),
                            "", false ),
                            MessagePost.Asynchronous );

                            // The key stays in _Trades mapped to an empty list; only the
                            // _FilledOrders entry is removed.
                            if (Spreader._Trades[poOrder.UniqueID].Count == 0)
                            {
                                Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(
                                String.Format("{0} - No more trades for this order per this fill bust {5}: Busted Trade [{1} {6} of {7} @ {8}) ResidualVol ({2}) Ticks ({3})] [{4}], LegOrdId [{9}]",
                                mOrder.UniqueID,
                                poTrade.Display.BuySell == "Buy" ? "Buy" : "Sell",
                                poTrade.ResidualVolume.ToString(),
                                poTrade.Price.ToString(),
                                poOrder.Market.Display.Description( true ),
                                (poOrder.Tag != null && poOrder.Tag != "") ? "(Reverse Strategy - Backout)" : "",
                                poTrade.Volume.ToString(),
                                poTrade.Order.NewVolume.ToString(),
                                poTrade.Display.Price,
                                poOrder.UniqueID
                                ),
                                "", false ),
                                MessagePost.Asynchronous );

                                Spreader._FilledOrders.Remove( poOrder.UniqueID );

                                Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(
                                    String.Format("{0} - Portfolio order no longer filled {1}{2} {3}@{4} ({5}) [{6}] MarketID [{7}] LegOrderID [{8}]",
                                    mOrder.UniqueID,
                                    (poOrder.Tag != "" && poOrder.Tag != null) ? "(Reverse Strategy - Backout): " : ": ",
                                    poOrder.BuySell == BuySell.Buy ? "Buy" : "Sell", poOrder.WorkingVolume.ToString(), 
                                    Price.ToDisplay( poOrder.Market, poOrder.WorkingPrice ), 
                                    poOrder.WorkingPrice.ToString(),
                                    poOrder.Market.Display.Description( true ),
                                    poOrder.Market.MarketID,
                                    poOrder.UniqueID
                                        ),
                                "", false ),
                                MessagePost.Asynchronous );


                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Checks trades and orders received after a reconnect against the per-leg state. Trades
        /// are compared by count only: if the count of quotes in mExecutionFillCalc equals the
        /// number of received trades, no trade is examined. On a mismatch, every received trade is
        /// notified and matched against stored quotes by exchange ID, price, volume and time.
        /// Unmatched fills on known leg orders are then added to the three collections. Order
        /// differences are handled afterwards, whatever the trade counts.
        /// </summary>
        private void ReconcileExecutionStrategy( Dictionary<string, DALLEDEX.APIPlus.Order> pdOrders, Dictionary<string, List<Trade>> pdTrades )
        {
            // count the fills held by the execution strategy
            int iStrategyChoiceOr = 0;
            // This counts every stored quote on every leg, backout quotes included. With 4 stored
            // quotes and 5 received trades, the trades below are examined one by one.
            foreach ( var legQuotes in mExecutionFillCalc.LegQuotes )
            {
                foreach ( PriceQuote q in legQuotes )
                {
                    iStrategyChoiceOr++;
                }
            }

            // count the trades received
            int iRemoteTradeOr = 0;
            foreach ( KeyValuePair<string, List<Trade>> pr in pdTrades )
            {
                iRemoteTradeOr += pr.Value.Count;
            }

            // If no trades were received, trade reconciliation is skipped entirely. Only the
            // order-status part below runs.
            if (iRemoteTradeOr != 0)
            {
                if ( iRemoteTradeOr != iStrategyChoiceOr )  // equality means no additional new ones during the disconnect span, we keep the same strategy
                {
                    Spreader.SpreaderHost.PostMessage( SpreaderNotification.LabelWithNotification(
                    String.Format( "{0} - New Trades during disconnection. Please check your portfolio.", mOrder.UniqueID ),
                    "", false ),
                    MessagePost.Asynchronous );

                    //notification for any new trades
                    foreach ( KeyValuePair<string, List<Trade>> pr in pdTrades )
                    {
                        foreach ( Trade pt in pr.Value )
                        {
                            Spreader.SpreaderHost.PostMessage( SpreaderNotification.LabelWithNotification(
                            String.Format( "{0} - Trade {1}{2} {3} of {4} @ {5}) Ticks ({6}) [{7}] MarketID [{8}] LegOrderID [{9}] Trade Time [{10}]",
                            mOrder.UniqueID,
                            (pt.Order.Tag != "" && pt.Order.Tag != null) ? " (Reverse Strategy - Backout): " : ": ",
                            "(" + (pt.Display.BuySell == "Buy" ? "Bought" : "Sold"), pt.Display.Volume.ToString(), pt.Order.NewVolume.ToString(),
                            pt.Display.Price,
                            pt.Price.ToString(),
                            pt.Order.Market.Display.Description( true ),
                            pt.Order.Market.MarketID,
                            pt.Order.UniqueID,
                            pt.Time.ToString()
                            ),
                            "", false ),
                            MessagePost.Asynchronous );

                            // The search stops at the first stored quote whose Trade matches all
                            // four fields.
                            bool lbFilledIsInStrategy = false;
                        
                            foreach  ( var legQuotes in mExecutionFillCalc.LegQuotes )
                            {
                                foreach ( PriceQuote q in legQuotes )
                                {
                                    Trade lt = q.Trade;
                                    if ( pt.ExchangeTradeID == lt.ExchangeTradeID && pt.Price.Equals( lt.Price ) && pt.Volume == lt.Volume && pt.Time == lt.Time )
                                    {
                                        lbFilledIsInStrategy = true;
                                        break;
                                    }
                                }
                                if ( lbFilledIsInStrategy )
                                {
                                    break;
                                }
                            }

                            if ( lbFilledIsInStrategy == false )
                            {
                                Spreader.SpreaderHost.PostMessage( SpreaderNotification.LabelWithNotification(
                                String.Format("{0} - New fill during disconnection {1}({2} {3} of {4} @ {5}) Ticks ({6}) [{7}] MarketID [{8}] LegOrderID [{9}] Trade Time [{10}]",
                                mOrder.UniqueID,
                                (pt.Order.Tag != "" && pt.Order.Tag != null) ? " (Reverse Strategy - Backout): " : ": ",
                                pt.Display.BuySell == "Buy" ? "Bought" : "Sold", pt.Display.Volume.ToString(), pt.Order.NewVolume.ToString(),
                                pt.Display.Price,
                                pt.Price.ToString(),
                                pt.Order.Market.Display.Description( true ),
                                pt.Order.Market.MarketID,
                                pt.Order.UniqueID,
                                pt.Time.ToString()
                                ),
                                "", false ),
                                MessagePost.Asynchronous );

                                // The leg index is the first leg whose working orders contain the
                                // trade's leg order ID. If no leg has it, the trade is skipped
                                // after the notification. This lookup runs before the order-status
                                // pass below removes orders, so it still sees the pre-reconcile
                                // map.
                                int i = 0;
                                for ( ; i < mLegWorkingOrders.Length; i++ )
                                {
                                    if ( mLegWorkingOrders[i].ContainsKey( pt.Order.UniqueID ) )
                                    {
                                        break;
                                    }
                                }

                                if ( i >= mLegWorkingOrders.Length )
                                {
                                    continue;
                                }

                                // Only trades whose order Change is FullyFilled or PartiallyFilled
                                // are added. They are stored with the same Filled/FilledBackout
                                // rule as ProcessOrderFill.
                                if ( pt.Order.Change == OrderChange.FullyFilled || pt.Order.Change == OrderChange.PartiallyFilled)
                                { 
                                    if ( pt.Order.Tag != null && pt.Order.Tag != "" )
                                    {
                                        mOrderFills[ i ].Add( new PriceQuote( pt.Order.Market, pt.Price, pt.Volume, pt.Order.BuySell, pt, QuoteType.FilledBackout ) );
                                        mOrderFillCalc[ i ].Add( new PriceQuote( pt.Order.Market, pt.Price, pt.Volume, pt.Order.BuySell, pt, QuoteType.FilledBackout ) );
                                        mExecutionFillCalc[ i ].Add( new PriceQuote( pt.Order.Market, pt.Price, pt.Volume, pt.Order.BuySell, pt, QuoteType.FilledBackout ) );
                                    }
                                    else
                                    {
                                        mOrderFills[ i ].Add( new PriceQuote( pt.Order.Market, pt.Price, pt.Volume, pt.Order.BuySell, pt, QuoteType.Filled ) );
                                        mOrderFillCalc[ i ].Add( new PriceQuote( pt.Order.Market, pt.Price, pt.Volume, pt.Order.BuySell, pt, QuoteType.Filled ) );
                                        mExecutionFillCalc[ i ].Add( new PriceQuote( pt.Order.Market, pt.Price, pt.Volume, pt.Order.BuySell, pt, QuoteType.Filled ) );
                                    }

                                    SpreaderNotification.LabelWithNotification(
                                    String.Format("{0} - Trade added to Execution Strategy {1}({2} {3} of {4} @ {5}) Ticks ({6}) [{7}] MarketID [{8}] LegOrderID [{9}] Trade Time [{10}]",
                                    mOrder.UniqueID,
                                    (pt.Order.Tag != "" && pt.Order.Tag != null) ? " (Reverse Strategy - Backout): " : ": ",
                                    pt.Display.BuySell == "Buy" ? "Bought" : "Sold", pt.Display.Volume.ToString(), pt.Order.NewVolume.ToString(),
                                    pt.Display.Price,
                                    pt.Price.ToString(),
                                    pt.Order.Market.Display.Description( true ),
                                    pt.Order.Market.MarketID,
                                    pt.Order.UniqueID,
                                    pt.Time.ToString()
                                    ),
                                    "", false );
                                }
                            }
                        }
                    }
                }
            }

            //notification for change in order status during disconnect
            for ( int i = 0; i < mLegWorkingOrders.Length; i++ )
            {
                // ToList takes a snapshot so that Remove inside the loop does not modify the
                // dictionary being enumerated, which would throw. Leg orders absent from pdOrders
                // are notified and dropped from their leg map.
                foreach ( KeyValuePair<string, DALLEDEX.APIPlus.Order> pr in mLegWorkingOrders[ i ].ToList() )
                {
                    if ( !pdOrders.ContainsKey( pr.Key ) )
                    {
                        Spreader.SpreaderHost.PostMessage( SpreaderNotification.LabelWithNotification(
                        String.Format( "{0} - Order no longer working {1}{2} {3}@{4} ({5}) [{6}] MarketID [{7}] LegOrderID [{8}]",
                        mOrder.UniqueID,
                        (pr.Value.Tag != "" && pr.Value.Tag != null) ? "(Reverse Strategy - Backout): " : ": ",
                        pr.Value.BuySell == BuySell.Buy ? "Buy" : "Sell", pr.Value.WorkingVolume.ToString(), 
                        Price.ToDisplay( pr.Value.Market, pr.Value.WorkingPrice ), 
                        pr.Value.WorkingPrice.ToString(),
                        pr.Value.Market.Display.Description( true ),
                        pr.Value.Market.MarketID,
                        pr.Value.UniqueID
                            ),
                        "", false ),
                        MessagePost.Asynchronous );

                        mLegWorkingOrders[ i ].Remove( pr.Key );
                    }
                }
            }
            //new working orders
            foreach ( KeyValuePair<string, DALLEDEX.APIPlus.Order> pr in pdOrders )
            {
                bool lbOrderAlreadyWorking = false;
                for ( int i = 0; i < mLegWorkingOrders.Length; i++ )
                {
                    if ( mLegWorkingOrders[ i ].ContainsKey( pr.Key ) )
                    {
                        lbOrderAlreadyWorking = true;
                        break;
                    }
                }
                if ( !lbOrderAlreadyWorking )
                {
                        Spreader.SpreaderHost.PostMessage( SpreaderNotification.LabelWithNotification(
                        String.Format( "{0} - Execution New Working {1}{2} {3}@{4} ({5}) [{6}] MarketID [{7}] LegOrderID [{8}]",
                        mOrder.UniqueID,
                        (pr.Value.Tag != "" && pr.Value.Tag != null) ? "(Reverse Strategy - Backout): " : ": ",
                        pr.Value.BuySell == BuySell.Buy ? "Buy" : "Sell", pr.Value.WorkingVolume.ToString(), 
                        Price.ToDisplay( pr.Value.Market, pr.Value.WorkingPrice ), 
                        pr.Value.WorkingPrice.ToString(),
                        pr.Value.Market.Display.Description( true ),
                        pr.Value.Market.MarketID,
                        pr.Value.UniqueID
                            ),
                        "", false ),
                        MessagePost.Asynchronous );
                }
            }
        }

        #endregion

        #region Utility

        /// <summary>
        /// Returns true when any leg's dictionary holds at least one order. All legs are scanned
        /// under mSyncLock, and an empty leg array gives false.
        /// </summary>
        private bool AreLegsWorking()
        {
            lock ( mSyncLock )
            {
                bool lbLegOrdersWorking = false;
                for ( int i = 0; i < mLegWorkingOrders.Length; i++ )
                {
                    if ( mLegWorkingOrders[ i ].Count > 0 )
                    {
                        lbLegOrdersWorking = true;
                    }
                }

                return lbLegOrdersWorking;
            }
        }


        /// <summary>
        /// Returns true as soon as any leg order has a TimeType other than
        /// FillImmediately_FillCancel. It returns false when every leg is empty or holds only such
        /// immediate orders.
        /// </summary>
        private bool AreLegsWorkingNotImmediate()
        {
            lock ( mSyncLock )
            {
                bool lbLegOrdersWorking = false;
                for ( int i = 0; i < mLegWorkingOrders.Length; i++ )
                {
                    foreach ( KeyValuePair<string, DALLEDEX.APIPlus.Order> pr in mLegWorkingOrders[ i ] )
                    {
                        if ( pr.Value.TimeType != TimeType.FillImmediately_FillCancel )
                        {
                            return true;
                        }
                    }                
                }

                return lbLegOrdersWorking;
            }
        }


        /// <summary>
        /// Checks leg orders through AreLegsWorking, which takes and releases mSyncLock itself,
        /// before taking the lock again for the backout quotes. Any backout quote group with a
        /// nonzero TotalVolume, negative included, counts as working. With no backout quotes and no
        /// leg orders, the result is false.
        /// </summary>
        private bool AreLegsWorkingIncludingBackouts()
        {
            if ( AreLegsWorking() )
            {
                return true;
            }
            else
            {
                if ( moExecutionStrategyBackoutQuotes != null )
                {
                    lock ( mSyncLock )
                    {
                        foreach ( PriceQuotes pqs in moExecutionStrategyBackoutQuotes )
                        {
                            if ( pqs.TotalVolume != 0 )
                            {
                                return true;
                            }
                        }
                    }
                }
            }
            return false;
        }

        #endregion


    }
}
