using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Timers;
using System.Windows.Forms;
using System.Xml.Serialization;

using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Defintion;
using DALLEDEX.T4Spreader.Execution.Report;
using DALLEDEX.T4Spreader.Position;

using DALLEDEX.Messages;
using DALLEDEX.APIPlus;

// -----------------------------------------------------------------------------
namespace DALLEDEX.T4Spreader.Execution
{
   // ---------------------------------------------------------------------------
   /// <summary>
   /// Manage Strategy Order from inception until outtaken by exchange.
   /// </summary>
   internal partial class SpreaderWorkingOrder
   {
      #region SpreaderWorkingOrder Order Submission Function
      /// <summary>
      /// Submit the order.
      /// </summary>
      private SubmitOrderResult SubmitOrders(ExecutionPlanLog log, PriceQuotes[] execplan, ref string psFailedMarket, SpreadDefinition poSpreadDefinition, bool pbBackOutOrder = false, ExecutionStrategy poExecutionStrategy = null) // 3.7.0 7017
      {
         // Without a definition there are no leg order types or backout settings to read, so
         // nothing is sent.
         if (poSpreadDefinition == null)
         {
            Tracing.WarnTrace("SpreaderWorkingOrder.SubmitOrders(), No strategy definition provided to submit order. ID [{0}] Desc [{1}]", Order.UniqueID, Description);
            return SubmitOrderResult.NoSubmit;
         }

         // Price limits are checked across the whole plan before anything is sent. If any leg
         // fails, nothing is submitted, and psFailedMarket carries back the market that failed.
         SubmitOrderResult loSubmitOrderReturnCode = ValidateOrderPriceLimits(log, execplan, ref psFailedMarket, true);
         if (loSubmitOrderReturnCode != SubmitOrderResult.Success) return loSubmitOrderReturnCode;

         // 4.7.0 7033 added -
         if (poSpreadDefinition.PricingTrigger) // Dummy Trigger Only - Do Not Submit Order to Exchange
         {
            Tracing.InfoTrace("SpreaderWorkingOrder.SubmitOrders(), Test Order Trigger. No Submission to exchange. Cancelling Strategy Order. ID [{0}] Desc [{1}]", Order.UniqueID, Description);
            return SubmitOrderResult.NoSubmit;
         }

         TimeType           liOrderTimeType  = TimeType.Today;
         PriceType          liOrderPriceType = PriceType.Limit;
         // A backout ignores each leg's own order type. Every backout leg is sent as Today, and
         // all legs use Market or all use Limit, depending on the backout strategy setting.
         if (pbBackOutOrder)
         { // Dirty function to distinguish between order PriceType for submitting the order, and the BackoutOrder.PriceType Need all orders to submit at the same price.
            liOrderPriceType = poSpreadDefinition.BackoutStrategy.AtMarketPrice ? PriceType.Market : PriceType.Limit;
         }
         else
         {
            // Only a forward order records its execution plan. A backout reuses the same call, and
            // skipping this keeps the original quotes from being overwritten by the backout
            // prices.
            moSubmittedExecPlan = execplan;         // 3.7.0 Now Keep Track of the Original Price Quotes.
         }

         // The result is reset after validation passes. With no leg that has volume, or no leg
         // whose orders were accepted, the method returns NoSubmit.
         loSubmitOrderReturnCode = SubmitOrderResult.NoSubmit;
         for (Int32 i = 0; i < execplan.Length; i++)
         {
            // Legs with zero total volume are skipped, so no submission is built for them and they
            // cannot change the result code.
            if (execplan[i].TotalVolume > 0)
            {
               Market   loMarket   = mSpreaderMarket.LegMarkets[i].Market;
               DALLEDEX.APIPlus.Position loPosition = mOrder.Account.Positions[loMarket];
               // One submission is built per leg market, and all quotes for that leg are added to
               // it before a single Submit call.
               PositionSubmission lsSubmitOrder = loPosition.Submission();
               lsSubmitOrder.OrderSource        = (OrderSource)ApplicationOrderSource.SpreaderStrategy;
               lsSubmitOrder.OrderSourceMethod  = OrderSourceMethod.Strategy;
               lsSubmitOrder.AppType            = ApplicationType.STS;

               // Per exchange guidance we grouped 
               // certain order types (IOC, FOK, PNP, FAK, MKT, STOP, STPMKT) if they do not need an directed response.
               // 1 (AE: Automatic Execution Order)              2 (DOR: Directed Order Response Required)           3 (PNP: Pending Order Not Placed) 
               // 4 (IOC: Immediate or Cancel Order)             5 (FOK: Fill or Kill)                               6 (Fill and Kill IOC)
               // 7 (MKT: Market To Limit Order)                 8 (STOP: Stop Order Converted To Market Orders)     9 (STPMKT: Stop/Market Order)

               lsSubmitOrder.ATSRegulatoryID    = Convert.ToInt32(ATSRegulatoryIDType.FAK).ToString(); // ApplicationOrderSource.SpreaderStrategy = 31
               foreach (PriceQuote pq in execplan[i])
               {
                  OrderSubmitAction loSubmitOrderAction  = new OrderSubmitAction(Spreader.Host, mOrder.Account, loMarket);
                  loSubmitOrderAction.BuySell            = pq.Side;
                  if (pbBackOutOrder)
                  {
                     loSubmitOrderAction.TimeType        = liOrderTimeType;   // 3.7.0 7017
                     if (liOrderPriceType == PriceType.Market) // 3.7.0 7017
                     {
                        loSubmitOrderAction.PriceType    = PriceType.Market;    // 3.7.0 7017
                     }
                     else
                     {
                        loSubmitOrderAction.PriceType    = PriceType.Limit;
                        loSubmitOrderAction.LimitPrice   = pq.Price;
                     }
                  }
                  else
                  {
                     // Each leg's own order type is the default. For an unbalanced execution
                     // strategy the payup order type replaces it, unless the payup type is None.
                     StrategyOrderType loOrderType = poSpreadDefinition.Legs[i].OrderType; // 4.7.0 7033
                     if (poExecutionStrategy != null)
                     {
                        Type loExecStratType = poExecutionStrategy.GetType();
                        // The check compares the exact type, so a subclass of
                        // UnbalancedExecutionStrategy does not take the payup order type.
                        if (loExecStratType.Equals(typeof(UnbalancedExecutionStrategy))) // 4.7.0 7033
                        {
                           loOrderType = poSpreadDefinition.Legs[i].OrderType;
                           if (poSpreadDefinition.Legs[i].OrderTypePayup != StrategyOrderType.None)
                           {
                              loOrderType = poSpreadDefinition.Legs[i].OrderTypePayup;
                           }
                           SpreaderExecution.Label(mOrder.Market.MarketID + " - Leg Market [" + loMarket.MarketID + "]"
                              + " Unbalanced Strategy Order Type [" + loOrderType.ToString() + "]"
                              +" for Submit Orders."
                              +" Previous Gen Order Type Payup [" + poSpreadDefinition.Legs[i].OrderTypePayup.ToString() + "]"
                              );
                        }
                     }

                     // Only the three listed types set a time type and a price type. For any other
                     // value the action keeps whatever defaults OrderSubmitAction has.
                     switch (loOrderType)
                     {
                        case StrategyOrderType.LimitIC:       // StrategyOrderType LIC to OrderPriceType 
                           loSubmitOrderAction.TimeType        = TimeType.ImmediateAndCancel;
                           loSubmitOrderAction.PriceType       = PriceType.Limit;
                           break;
                        case StrategyOrderType.Limit:
                           loSubmitOrderAction.TimeType        = TimeType.Today;
                           loSubmitOrderAction.PriceType       = PriceType.Limit;
                           break;
                        case StrategyOrderType.Market:
                           loSubmitOrderAction.TimeType        = TimeType.Today;
                           loSubmitOrderAction.PriceType       = PriceType.Market;
                           break;
                     }

                     // A limit price is set for every non-market action. A market order is sent
                     // without a price, so a stale quote price never reaches the exchange as a
                     // limit.
                     if (loSubmitOrderAction.PriceType != PriceType.Market)
                     {
                        loSubmitOrderAction.LimitPrice      = pq.Price;
                     }
                  }

                  loSubmitOrderAction.Volume             = pq.Volume;
                  loSubmitOrderAction.OpenClose          = OpenClose.Default;
                  loSubmitOrderAction.TagRelationID      = mOrder.UniqueID;
                  // The tag relation ID has the form "strategyOrderId:SyntheticID". It becomes
                  // just the strategy order ID when there is no spreader market, for example
                  // "A1:S9" or "A1".
                  loSubmitOrderAction.TagRelationID     += mSpreaderMarket == null ? "" : ":" + mSpreaderMarket.SpreadDefinition.SyntheticID;
                  // The backout indicator tag is how the reminder timer later labels a leg order
                  // as a reverse-strategy backout. A null tag marks a forward order.
                  loSubmitOrderAction.Tag                = pbBackOutOrder ? mscBackoutIndicator : null;
                  loSubmitOrderAction.PrimaryUser        = true;
                  lsSubmitOrder.Add(loSubmitOrderAction);
               }
               lsSubmitOrder.Submit();                    // Send the Spreader Orders to the Host Server for each Leg Market.
               // Success is only set when the host accepted at least one order for this leg. The
               // count can be lower than the number of quotes, because the host may merge adjacent
               // quotes at the same price, so a lower count is not treated as a failure here.
               if (lsSubmitOrder.SubmittedOrders.Count >= 1) // We expect Orders as the Host API can consolidate adjacent Quotes with the same Price.
               { // Notification to Order Manager for each submitted order
                  String loSlopLogMessage = "";
                  // 4.7.0 7025 - retired SpreadType.OptionStrategy
                  if (mSpreaderMarket.LegMarkets[i].LegDefinition.SlopTicks != 0) // SpreadDefinition.SlopDisplay
                  {
                     loSlopLogMessage += " Leg Slop Ticks [" + mSpreaderMarket.LegMarkets[i].LegDefinition.SlopTicks.ToString() + "]";
                  }
                  if (mSpreaderMarket.LegMarkets[i].LegDefinition.SnipeVolumeMultiplier > 1.0) // SpreadDefinition.SnipeDisplay
                  {
                     loSlopLogMessage += " Leg Snipe Volume Multiplier [" + mSpreaderMarket.LegMarkets[i].LegDefinition.SnipeVolumeMultiplier.ToString() + "]";
                  }
                  if (mSpreaderMarket.LegMarkets[i].LegDefinition.PayupTicks > 0) // SpreadDefinition.PayupDisplay
                  {
                     loSlopLogMessage += " Leg Payup Ticks [" + mSpreaderMarket.LegMarkets[i].LegDefinition.PayupTicks.ToString() + "]";
                  }
                  if (mSpreaderMarket.LegMarkets[i].LegDefinition.LegMultiplier != 1.0m) // SpreadDefinition.LegMultiplierDisplay
                  {
                     loSlopLogMessage += " Leg Price Multiplier [" + mSpreaderMarket.LegMarkets[i].LegDefinition.LegMultiplier.ToString() + "]";
                  }
                  if (mSpreaderMarket.LegMarkets[i].LegDefinition.SlopTicksBackOut > 0)
                  {
                     loSlopLogMessage += " Leg Reverse Strategy Slop Ticks [" + mSpreaderMarket.LegMarkets[i].LegDefinition.SlopTicksBackOut.ToString() + "]";
                  }

                  foreach (Order lo in lsSubmitOrder.SubmittedOrders)
                  { // Keep track of the Working Orders for the Implied Markets
                     // Each submitted order is stored under its UniqueID in the dictionary for leg
                     // i. The fill and update handlers find the leg through this dictionary, so
                     // the order must be added before the handlers are attached, and a duplicate
                     // UniqueID would throw here.
                     mLegWorkingOrders[i].Add(lo.UniqueID, lo);    // i is the pos copy of each Spreader Leg orders stored in an instance array. 
                     lo.OrderFill     += Leg_OrderFill;
                     lo.OrderUpdate   += Leg_OrderUpdate;          // No LegIndex required as the UniqueID Instance Dictionary enables lookup to SpreaderLegOrder.LegIndex.

                     SpreaderExecution.Label(mOrder.Market.MarketID + " - Leg Order Submitted " + (pbBackOutOrder ? "(Reverse Strategy - Backout)" : "")+ " : [Exchange {" + lo.ExchangeID + "} Contract {" + lo.Market.Contract.ContractID + "} MarketID {" + lo.Market.MarketID + "}] [" + lo.Market.Display.Description(true) + "] " + (lo.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + lo.NewVolume.ToString() + "@" + lo.WorkingPrice + " (" + Price.ToDisplay(lo.Market, lo.WorkingPrice) + "=" + lo.WorkingPrice.ToString() + ") PriceType (" + lo.PriceType.ToString() + ") TimeType (" + lo.TimeType.ToString() + "). LegOrdId (" + lo.UniqueID + "). Strategy OrdId (" + mOrder.UniqueID + ") " + loSlopLogMessage);
                  }
                  // Notification to a logged on Trader - this is the dirty one - 3.2.0 Check Dispatcher.
                  foreach (Order lo in lsSubmitOrder.SubmittedOrders)
                  { // Keep track of the Working Orders for the Implied Markets
                     Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(
                        mOrder.UniqueID + " - Leg Order Submitted " + (pbBackOutOrder ? "(Reverse Strategy - Backout)" : "")
                         + " : "
                         + (lo.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + lo.NewVolume.ToString() + "@" + lo.WorkingPrice + " (" + Price.ToDisplay(lo.Market, lo.WorkingPrice) + "=" + lo.WorkingPrice.ToString() + ") PriceType (" + lo.PriceType.ToString() + ") TimeType (" + lo.TimeType.ToString() + ")"
                         + " [" + lo.Market.Display.Description(true) + "], MarketId [" + lo.Market.MarketID + "], LegOrdId [" + lo.UniqueID + "]"
                         + loSlopLogMessage, "", false, "", "", ""), MessagePost.Asynchronous);
                  }
                  loSubmitOrderReturnCode = SubmitOrderResult.Success;
                  // The reminder timer only starts once at least one leg order is working. Each
                  // time it fires, OnLegWorkingOrder reposts every order that is still working.
                  moWorkingOrderTimer.Enabled = true;
               }
               else
               {
                  Tracing.ErrorTrace("SpreaderWorkingOrder.mkt_MarketDepthUpdate(), [{0}], Expected to submit {1} orders., {2} were submitted.", Description, execplan[i].Count<PriceQuote>(), lsSubmitOrder.SubmittedOrders.Count);
               }
            }
         }
         return loSubmitOrderReturnCode;
      }
      #endregion SpreaderWorkingOrder Order Submission Function 


      // 4.3.0 Lock - Leg Order Having Trouble getting updated to cancelled and dropped from a working order - Trader sees in SpreaderOrderManager
      #region On Leg Working Order
      /// <summary>
      /// Leg Working Order.
      /// </summary>
      private void OnLegWorkingOrder(Object sender, System.Timers.ElapsedEventArgs e)
      {
         // A timer callback has no caller to catch errors. Any exception while enumerating is
         // logged as a label and the reminder is dropped for that tick.
         try
         {
            // The lock is held while the leg dictionaries are enumerated. The enumeration would
            // throw if fill or update handlers changed them during the loop, and the
            // shared-position check also runs under this lock.
            lock (mSyncLock)
            {
               for (Int32 i = 0; i < mLegWorkingOrders.Length; i++)
               {
                  foreach (KeyValuePair<string, Order> lo in mLegWorkingOrders[i])
                  {
                     Spreader.SpreaderHost.PostMessage    // 3.2.0 Check Dispatcher
                        (SpreaderNotification.LabelWithNotification(
                           mOrder.UniqueID + (Spreader._ConnectionState == ConnectionState.Disconnected ? " - Leg Order was working before disconnection " : " - Leg Order Working ") + (lo.Value.Tag != null && lo.Value.Tag != "" ? "(Reverse Strategy - Backout)" : "") +" .... Reminder .... Leg ["+(i+1).ToString()+"]: "
                            + (lo.Value.BuySell == BuySell.Buy ? "Buy" : "Sell") + " " + lo.Value.NewVolume.ToString() + "@" + lo.Value.WorkingPrice + " (" + Price.ToDisplay(lo.Value.Market, lo.Value.WorkingPrice) + "=" + lo.Value.WorkingPrice.ToString() + ") [" + lo.Value.Market.Display.Description(true) + "], MarketId [" + lo.Value.Market.MarketID + "], LegOrdId [" + lo.Value.UniqueID + "], Account [" + lo.Value.Account.AccountNumber + "]"
                           , "", false, "", "", ""), MessagePost.Asynchronous);
                  }
               }
               // The check depends only on the length of the array. It runs even when every leg
               // dictionary is empty.
               if (mLegWorkingOrders.Length > 0)
               {
                  CheckRelatedOpenPositions(mOrder.Account.AccountID, true); // 4.2.0 7014 - Looks for Orders, these have to be traced and wrapped in lock
               }
            }
         }
         catch (Exception)
         {
            SpreaderExecution.Label(mOrder.Market.MarketID + " - OrdId (" + mOrder.UniqueID + ") Exception while looking up currently working orders");
         }
      }
      #endregion On Leg Working Order


   // =======================================================================
      #region Spreader Helper Functions
      // =======================================================================
      #region AreSpreaderOrderPositionsShared
      /// <summary>
      /// See whether a Front Instrument (Strategy or Single) has any working, filled or open orders or a position in common with a Strategy Order.
      /// </summary>
      /// <param name="poSpreaderOrder"></param> 3.0.6 - Provide this Order instead of referring to a single value. Happens when a Spreader Order is related to a Position in another Spreader Order.
      /// <param name="pbAccountNotify"></param> Give the Account a message if there are open orders
      /// <param name="pbOpenStrategies"></param> Inspect the Orders in a Position's Market
      /// <param name="pbStrategyTradingWorkingOrders"></param> Inspect the Orders not in the Positions Market
      /// <param name="pbAllDefinedStrategies"></param> Inspect the Definition for another Defined Strategy containing a common leg.
      public Dictionary<string, bool> AreStrategyPositionsShared(SpreaderOrder poSpreaderOrder, Boolean pbAccountNotify = false, Boolean pbOpenStrategies = true, Boolean pbStrategyTradingWorkingOrders = false, Boolean pbAllDefinedStrategies = false)
      {
         // loSharedOrders is the value returned. loSharedOrder holds the legs with open positions
         // found in Case 1, and it gates and feeds Cases 2 to 4.
         Dictionary<string, bool> loSharedOrders = new Dictionary<string, bool>();
         try
         {
            Dictionary<string, bool> loSharedOrder = new Dictionary<string, bool>();
            SpreadDefinition          poSpreadDefinition = mSpreaderMarket.SpreadDefinition;

            // Limitations:

            // 1. Custom Strategies Outright Working Order can Share a Market with a Strategy ... its OK to have 2 outright 466s and CSO 466
            //           Working Order has a Tag but is not Filled. 
            //           CSO 175, 466.                               <- Allowed
            //           CSO 175, 466, 466, 466                      <- Allowed
            //           CSO 175, 466, 466 is Filled, 466 is Working <- Not Allowed - Filled
            //           CSO 175, 466, 466 Partial Filled            <- Not Allowed - Filled
            //           CSO 175, 466, 466 is Working                <- Allowed
            // 2. Strategies cannot share a Front Instrument with a CSO Filled Order or an open position. (May have Partial Fill).
            //           CSO 175, 466 Filled; Strategy 466......     <- Not Allowed
            //           CSO 175, 466 Filled; Strategy 466, 175.....  <- Not Allowed
            //           CSO 175, 466 Partial Filled; Strategy 466 .. <- Not Allowed
            //           CSO 175, 466, 466 is Filled, 466 is Working; Strategy 466 <- Not Allowed
            //           CSO 175, 466, 466 Partial Filled; X........  <- Not Allowed
            // 3. Strategies cannot share other strategie's backout markets (case of using another strategy's market as a backout market).
            //           S191 = 658,683, P1=683,156, P2=156,296: Cant have S191 + P2 because 683 is involved with 191 and P1
            // 4. If a Front Instrument in the CSO is a back out instrument for another strategy ...then thats Ok. Backout Only.
            //           CSO 175,466 is Open (No Backout Instrument if position is closed because window is closed) ... 
            //           S1 = 175, 123, 123 is the backout market. OK to force close with CSO.
            // 5. Checking open positions would be quicker than Trying to get a Leg Spread for everything.
            //           Net is better than checking working orders as they have to be removed.
            // 6. MD Special Needs to Share Working Orders and filled because there is a Spread above its order. Condition Sort of Okay, but special case.
            //           S1 = 123, 456 Special Needs....must share market ok backout situation, cant have both and be safe.
            // 7. Working orders of shared strategy legs are hidden from the Strategy as the strategy creates standard Spreader orders.
            //           S1 = 123, 456 Special Needs....must share market with a Custom outright working order and protect it.
            #region Open Positions - PartialFill

            
            #region Case 1
            if (Spreader.Host.AccountData.Accounts.Contains(poSpreaderOrder.Account.AccountID))
            {
               // Open positions are looked up for the account of the order passed in, which can
               // differ from this working order's own account.
               Account loAccount = Spreader.Host.AccountData.Accounts[poSpreaderOrder.Account.AccountID];
               Dictionary<String, Int32> loOpenPositions = Spreader.GetOpenPositions(loAccount.AccountID, false, true, false); // Order has been filled and position has not yet complemented with a hedge.
               if (loOpenPositions.Count > 0)
               {
                  // i follows the position of the leg in the definition, so that an implicit leg
                  // can be mapped to its resolved market in LegMarkets at the same index.
                  Int32 i = -1;
                  foreach (SpreadLegDefinition leg in poSpreadDefinition.Legs)
                  {
                     i++;
                     // An empty or null MarketID marks an implicit leg. Its market is only known
                     // after resolution, so the resolved leg market is used. Explicit legs use
                     // their own MarketID.
                     if (leg.MarketID == "" || leg.MarketID == null) // Implicit
                     {  // Looking for the situation where a Strategy is being entered, however the CSO already has an open backout instrument and has not yet completed the hedge.
                        string lsGMDMarketID = mSpreaderMarket.LegMarkets[i].Market.MarketID; // 4.2.0 7015 changed from LegDefinition.? to LegMarkets[i].Market.MarketID
                        if (loOpenPositions.ContainsKey(lsGMDMarketID)) // 4.2.0 7015 then
                        {
                           loSharedOrder[lsGMDMarketID] = true;
                           if (pbAccountNotify)
                           {
                              Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(poSpreaderOrder.Market.MarketID + " - Open Position for Implicit Market [" + poSpreadDefinition + "] [" + poSpreadDefinition.Description + "]: MarketID [" + lsGMDMarketID + "] #Positions (" + loOpenPositions[lsGMDMarketID].ToString() + ") Account (" + loAccount.AccountNumber + ")", "", false, "", "", ""), MessagePost.Asynchronous);
                           }
                        }
                     }
                     else // Explicit
                     {  // Just look at the Leg Markets.  4.2.0 7015 changed to not use LegMarkets[Index].Market.
                        if (loOpenPositions.ContainsKey(leg.MarketID))
                        {
                           loSharedOrder[leg.MarketID] = true;
                           if (pbAccountNotify)
                           {
                              Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(poSpreaderOrder.Market.MarketID + " - Open Position for Explicit Market [" + poSpreadDefinition + "] [" + poSpreadDefinition.Description + "]: MarketID [" + leg.MarketID + "] #Positions (" + loOpenPositions[leg.MarketID].ToString() + ") Account (" + loAccount.AccountNumber + ")", "", false, "", "", ""), MessagePost.Asynchronous);
                           }
                        }
                     }
                  }
               }
               if (pbAccountNotify)
               {
                  if (loSharedOrder.Count == 0)
                  {
                     Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(poSpreaderOrder.Market.MarketID + " - No Open Positions for this Strategy [" + poSpreadDefinition + "] [" + poSpreadDefinition.Description + "]: Account (" + loAccount.AccountNumber + ")", "", false, "", "", ""), MessagePost.Asynchronous);
                  }
               }
            }
            #endregion Case 1


            // Cases 2 to 4 run only when at least one leg of this strategy already has an open
            // position.
            if (loSharedOrder.Count > 0)
            {  
               #region Case 2
               if (pbOpenStrategies)
               {
                  if (Spreader.Host.AccountData.Accounts.Contains(poSpreaderOrder.Account.AccountID))
                  {
                     Account loAccount = Spreader.Host.AccountData.Accounts[poSpreaderOrder.Account.AccountID];
                     // 4.2.0 7015 replaced entry point per markets for each leg with a loop through all open positions.
                     foreach (DALLEDEX.APIPlus.Position loPosition in loAccount.Positions) // Cant Sum position (39, buys=1, sells=0, report, AccountID.
                     { // AccountPositions can contain several orders for the same market expected for scratch tolerance or backing out.
                        // The net is taken per position, not summed across the account, because a
                        // market can be shared between strategies. For example, Buys=1 and Sells=0
                        // gives 1, which counts as open.
                        Int32 loLocalPosition = loPosition.Buys - loPosition.Sells; // 39, buys=1, sells=0
                        if (loLocalPosition != 0)
                        { // Cant use account sum, there might be sharing. Edge case is SB or oat shares zn position.
                           // Only implied positions in a different market are compared, leg by
                           // leg, against the legs of this order's market. Every overlap is
                           // recorded, and the trader is notified no matter what pbAccountNotify
                           // says.
                           if (loPosition.IsImplied == true && loPosition.Market.MarketID != poSpreaderOrder.Market.MarketID)
                           { // This is the Inception CSE Open Order, this is an Implicit Market. 
                              for (Int32 i = 0; i < loPosition.Market.Legs.Count; i++)
                              {
                                 for (Int32 j = 0; j < poSpreaderOrder.Market.Legs.Count; j++)
                                 {
                                    if (poSpreaderOrder.Market.Legs[j].Market.MarketID == loPosition.Market.Legs[i].Market.MarketID)
                                    { // Overlap
                                       loSharedOrders[poSpreaderOrder.Market.Legs[j].Market.MarketID] = true;
                                       Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(poSpreaderOrder.Market.MarketID + " - Open Position from Custom Strategies Order in Market [" + poSpreaderOrder.Market.Legs[j].Market.MarketID + "] of Strategy [" + poSpreadDefinition.Description + "] is shared with Strategy Market [" + loPosition.Market.MarketID + "]", "", false, "", "", ""), MessagePost.Asynchronous);
                                    }
                                 }
                              }
                           }
                        }
                     }
                  }
               }
               #endregion Case 2
               

               #region Case 3
               // This case only posts notifications. It adds nothing to the returned dictionary.
               if (pbStrategyTradingWorkingOrders)
               {
                  foreach (KeyValuePair<String, bool> pair in loSharedOrder)  //1 means this market is used
                  {
                     // Working and filled orders are fetched again for every shared market, so the
                     // cost grows with the number of shared legs.
                     foreach (KeyValuePair<String, Order> entry in Spreader.GetSpreaderWorkingOrders(Order.Account.AccountID)) // Thats in Strategy Orders
                     {
                        if (pair.Key == entry.Value.Market.MarketID) //If this working order is using the same strategy leg as the Spreader.
                        {
                           if (pbAccountNotify) // Give the user a heads-up before aborting.
                           {
                              Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(poSpreaderOrder.Market.MarketID + " - Open Position in Market [" + entry.Value.Market.MarketID + "] of Strategy [" + poSpreadDefinition.Description + "] is shared with Custom Strategies Working Order [" + entry.Value.UniqueID + "]", "", false, "", "", ""), MessagePost.Asynchronous);
                           }
                        }
                     }
                     foreach (KeyValuePair<String, Order> entry in Spreader.GetFilledOrders(Order.Account.AccountID, penFilledOrderType: FilledOrderType.OnlyCustomStrategies)) 
                     {
                        if (pair.Key == entry.Value.Market.MarketID) //If this working order is using the same strategy leg as the Spreader.
                        {
                           if (pbAccountNotify) // Give the user a heads-up before aborting.
                           {
                              Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(poSpreaderOrder.Market.MarketID + " - Open Position in Market [" + entry.Value.Market.MarketID + "] of Strategy [" + poSpreadDefinition.Description + "] is shared with Custom Strategies Filled Order [" + entry.Value.UniqueID + "]", "", false, "", "", ""), MessagePost.Asynchronous);
                           }
                        }
                     }
                  }
               }
               #endregion Case 3

               #region Case 4
               if (pbAllDefinedStrategies)
               {
                  foreach (SpreadDefinition loSpreaderDefinition in Spreader.SpreadDefinitions) 
                  {
                     // The strategy's own definition is skipped, so that its legs are not counted
                     // as shared with themselves.
                     if (loSpreaderDefinition.SyntheticID == poSpreadDefinition.SyntheticID)
                     {
                        continue;
                     }
                     foreach (SpreadLegDefinition leg in loSpreaderDefinition.Legs)
                     {
                        // Only explicit legs of other definitions are compared. If the MarketID
                        // does not match directly, every market of that leg's contract in this
                        // strategy's spread group is checked instead.
                        if (leg.MarketID != "" && leg.MarketID != null) // Explicit Leg, only need to check a leg for an explicit leg until we tally all working orders using markets from a CSO order.
                        {
                           if (loSharedOrder.ContainsKey(leg.MarketID))
                           {
                              loSharedOrders[leg.MarketID] = true;
                              if (pbAccountNotify)
                              {
                                 Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(poSpreaderOrder.Market.MarketID + " - Open Position in Market [" + leg.MarketID + "] of Strategy [" + poSpreadDefinition.Description + "] is shared with Strategy [" + loSpreaderDefinition.Description + "]", "", false, "", "", ""), MessagePost.Asynchronous);
                              }
                           }
                           else
                           {
                              // A spread group that is not a SpreaderExchange makes this null, and
                              // the next call then throws. The outer catch ends the search and
                              // returns the matches collected so far.
                              SpreaderExchange loSpreadRenko = Spreader.Host.MarketData.Exchanges[poSpreadDefinition.SpreadGroup] as SpreaderExchange;
                              SpreaderContract loSpreaderContract = loSpreadRenko.GetSpreaderContract(poSpreadDefinition);
                              if (loSpreaderContract != null)
                              {
                                 Contract loSquaredSpread = loSpreaderContract.GetLegContract(leg.ExchangeID, leg.ContractID); // Find the Squared Contract.
                                 if (loSquaredSpread != null)
                                 {
                                    foreach (Market lsSquaredSpread in loSquaredSpread.Markets) // For Each Market
                                    {
                                       if (loSharedOrder.ContainsKey(lsSquaredSpread.MarketID))
                                       {
                                          loSharedOrders[lsSquaredSpread.MarketID] = true;
                                          if (pbAccountNotify)
                                          {
                                             Spreader.SpreaderHost.PostMessage(SpreaderNotification.LabelWithNotification(poSpreaderOrder.Market.MarketID + " - Open Position in Market [" + lsSquaredSpread.MarketID + "] of Strategy [" + poSpreadDefinition.Description + "] may be shared with Strategy [" + loSpreaderDefinition.Description + "] per implicit market", "", false, "", "", ""), MessagePost.Asynchronous);
                                          }
                                       }
                                    }
                                 }
                              }
                           }
                        }
                     }
                  }
               }
               #endregion
            }
            #endregion
         }
         catch(Exception)
         {
            return loSharedOrders;
         }

         return loSharedOrders;
      } // End AreStrategyPositionsShared()
      #endregion AreSpreaderOrderPositionsShared

      #endregion Spreader Helper Functions
   }
}
