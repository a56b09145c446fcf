/*
 * Wraps one API market object so the charts can use it. It exposes the market's descriptions and
 * price-conversion parameters, plus a cached snapshot of its details. It turns live API market
 * callbacks into chart events: details update, mode change, trade, settlement and open interest.
 * It also issues historical chart-data requests and routes each completed request to the callback
 * that asked for it. The expected order is construct, then Initialize to build the first snapshot
 * and raise MarketReady, then SubscribeToMarketData to attach the live handlers.
 * UnsubscribeMarketData, clearing IsPermissioned or Dispose detaches them again. State shared
 * across threads is the wrapped market (cleared by Dispose), the volatile details snapshot and the
 * pending-request table guarded by mReqLock.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.MarketProfile;
using DALLEDEX.T4Controls.Chart.Markets.Util;

namespace DALLEDEX.T4Controls.Chart.Markets
{

   // ------------------------------------------------------------------------
   public class SingleMarket : IMarket, IDisposable, Price.IMarketConversion, IAPIMarket
   {
      #region Private Data

      /// <summary>
      /// The wrapped API market. Dispose sets it to null, so each getter copies it to a local once
      /// and tests that copy rather than reading the field twice.
      /// </summary>
      private Market            mMarket;
      /// <summary>
      /// Copied at construction so MarketID still answers after Dispose has cleared mMarket.
      /// </summary>
      private string            mMarketId;
      /// <summary>
      /// Starts true. While false, SubscribeToMarketData refuses to attach handlers, and setting it
      /// false while subscribed detaches them at once.
      /// </summary>
      private bool              mIsPermissioned         = true;
      /// <summary>
      /// Set only by Initialize. IsReady needs it together with a non-null market.
      /// </summary>
      private bool              mInitialized            = false;
      /// <summary>
      /// Depth buffer this wrapper asks for, both when subscribing and when the API checks the
      /// combined subscription.
      /// </summary>
      private DepthBuffer       mDepthBuffer            = DepthBuffer.B2500;
      /// <summary>
      /// Guards subscribe and unsubscribe so handlers are attached at most once and only detached
      /// when attached.
      /// </summary>
      private bool              mIsSubscribed           = false;
      /// <summary>
      /// Blank means no mode has been seen yet, so the first depth update or trade after
      /// construction always raises MarketModeChange.
      /// </summary>
      private MarketMode        mLastMarketMode         = MarketMode.Blank;

      /// <summary>
      /// Snapshot read by the price and volume properties. OnMarketDetailsUpdate replaces it as a
      /// whole object, and volatile makes the newest reference visible to other threads.
      /// </summary>
      private volatile MarketDetails mMarketDetails     = MarketDetails.Empty;

      /// <summary>
      /// Maps a chart-data request id to the ChartDataEventHandler that asked for it. Entries are
      /// added in BeginRequestChartData and removed when the completion arrives.
      /// </summary>
      private Hashtable         mPendingChartDataRequests  = new Hashtable();
      /// <summary>
      /// Serialises every access to mPendingChartDataRequests between the thread issuing requests
      /// and the thread reporting completions.
      /// </summary>
      private readonly object   mReqLock                   = new object();

      /// <summary>
      /// Set once by Dispose. BeginRequestChartData checks it before issuing new requests.
      /// </summary>
      private volatile bool mDisposed = false;

      #endregion

      // .............................................. SingleMarket()
      public SingleMarket(Market market)
      {
         // The market must be non-null here, because its id is read immediately.
         mMarket = market;
         mMarketId = mMarket.MarketID;
      }
      // .............................................. Dispose()
      public void Dispose()
      {
         // A second Dispose does nothing.
         if (mDisposed) return;

         mDisposed = true;

         // Handlers are detached before mMarket is cleared, because UnsubscribeMarketData
         // dereferences mMarket.
         if (mMarket != null)
         {
            // Remove event handlers
            UnsubscribeMarketData();            
         
            mMarket = null;
         }
      }
      
      /// <summary>
      /// Exposes the wrapped market as an untyped object; null after Dispose.
      /// </summary>
      public object HostObject => mMarket;
      public Market Market => mMarket;

      // clunky T4OMarket interface support:

      public string MarketID => mMarketId;

      /// <summary>
      /// Returns -1 and logs an error once the market has been cleared.
      /// </summary>
      public int ExpiryDate
      {
         get 
         {
            // prevent exceptions thrown when ActiveMarket gets a "disconnected"
            // status update after ActiveMarket has been manually set to null.
            Market am = mMarket;
            if (am != null)
               return am.ExpiryDate;

            Tracing.ErrorTrace("APIMarket.get_ExpiryDate(), Market not set. Disposed: {0}", mDisposed);
            return -1;
         }
      }

      public bool IsPermissioned
      {
         get { return mIsPermissioned; }
         // Turning permission back on does not resubscribe; SubscribeToMarketData must be called
         // again.
         set 
         {
            mIsPermissioned = value;

            // version 2.5.5 -> if subscribed but
            // now NOT permissioned then unsubscribe
            if (mIsPermissioned == false && mIsSubscribed)
            {
               UnsubscribeMarketData();
            }
         }
      }

      /// <summary>
      /// Returns an empty string when the market is cleared; ToString relies on this value.
      /// </summary>
      public string Description
      {
         get 
         {
            // prevent exceptions thrown when ActiveMarket gets a "disconnected"
            // status update after ActiveMarket has been manually set to null.
            Market am = mMarket;
            if (am != null)
               return am.Display.Description(true);

            Tracing.ErrorTrace("APIMarket.Decription_get(), Market not set. Disposed: {0}", mDisposed);

            return string.Empty;
         }
      }

      /// <summary>
      /// Falls back to the "&lt;?&gt;" placeholder when the market is cleared, as ExpiryDescription
      /// does.
      /// </summary>
      public string ContractDescription
      {
         get 
         {
            // prevent exceptions thrown when ActiveMarket gets a "disconnected"
            // status update after ActiveMarket has been manually set to null.
            Market am = mMarket;
            if (am != null)
               return am.Contract.Display.Description(true);

            Tracing.ErrorTrace("APIMarket.get_ContractDescription(), Market not set. Disposed: {0}", mDisposed);

            return "<?>";
         }
      }

      public string ExpiryDescription
      {
         get 
         {
            // prevent exceptions thrown when ActiveMarket gets a "disconnected"
            // status update after ActiveMarket has been manually set to null.
            Market am = mMarket;
            if (am != null)
               return am.Display.ShortDescription(false);

            Tracing.ErrorTrace("APIMarket.get_ExpiryDescription(), Market not set. Disposed: {0}", mDisposed);

            return "<?>";
         }
      }

      /// <summary>
      /// These snapshot properties report the last details accepted by OnMarketDetailsUpdate, not a
      /// fresh read of the market.
      /// </summary>
      public MarketMode MarketMode => mMarketDetails.MarketMode;

      public double? NetChange => mMarketDetails.NetChange;

      public double? NetChangePercent => mMarketDetails.NetChangePercent;

      public int TotalTradedVolume => mMarketDetails.TotalTradedVolume;

      public double? LastTradePrice => mMarketDetails.LastTradePrice;

      public double? HighPrice => mMarketDetails.HighPrice;

      public double? LowPrice => mMarketDetails.LowPrice;

      #region Event Generators

      /// <summary>
      /// Every one of these events is raised inside a try/catch, so a throwing handler is logged
      /// and the rest of the processing continues.
      /// </summary>
      public event EventHandler MarketDetailsUpdate;

      public event MarketModeChangeEventHandler MarketModeChange;
      
      public event MarketTradeEventHandler MarketTrade;

      public event MarketSettlementEventHandler MarketSettlement;

      public event EventHandler<MarketOpenInterestEventArgs> MarketOpenInterest;

      #endregion

      /// <summary>
      /// Builds the first snapshot from the market. If that throws, the previous snapshot (Empty at
      /// first) is kept, and the wrapper is still marked initialized and MarketReady still fires.
      /// </summary>
      public void Initialize()
      {
         try
         {
            mMarketDetails = new MarketDetails(mMarket);
         }
         catch (Exception ex)
         {
            Tracing.ErrorTrace("APIMarket.Initialize(), Error: {0}", ex);
         }

         Tracing.DataTrace("APIMarket.Initialize(), Details: {0}", mMarketDetails);

         // Set before MarketReady is raised, so handlers already see IsReady as true while the
         // market is present.
         mInitialized = true;

         try
         {
            // Tell anyone who cares that we have finished our initilization!
            if (MarketReady != null)
               MarketReady(this, EventArgs.Empty);
         }
         catch (Exception ex)
         {
            Tracing.ErrorTrace("APIMarket.Initialize(), MarketReady event handler raised and unhandled exception: {0}", ex);
         }
      }

      /// <summary>
      /// Converts the double to decimal and rounds it to the nearest tradable increment using this
      /// wrapper's conversion parameters. The result is then formatted as display text.
      /// </summary>
      public string PriceToDisplay(double price)
      {
         return Price.ToDisplay(this, new Price((decimal)price).RoundToNearest(this));
      }

      /// <summary>
      /// A null result from FromDisplay becomes the default Price value before the conversion to
      /// double.
      /// </summary>
      public double DisplayToPrice(string display)
      {
         return Convert.ToDouble(Price.FromDisplay(this, display).GetValueOrDefault());
      }

      /// <summary>
      /// Turns a cash amount into a price using this market's conversion parameters; PriceToCash
      /// below does the reverse.
      /// </summary>
      public double CashToPrice(double cashvalue)
      {
         return Convert.ToDouble(Price.FromCash(this, Convert.ToDecimal(cashvalue)));
      }

      public double PriceToCash(double price)
      {
         return Convert.ToDouble(new Price((decimal)price).ToCash(this));
      }

      /// <summary>
      /// The three factories wrap a raw price, display text or an increment count in a MarketPrice
      /// bound to this market.
      /// </summary>
      public IMarketPrice PriceFromPrice(double price)
      {
         return new MarketPrice(this, price);
      }

      public IMarketPrice PriceFromDisplay(string display)
      {
         return new MarketPrice(this, display);
      }

      public IMarketPrice PriceFromIncrements(int n)
      {
         return new MarketPrice(this, n);
      }

      // ................................................. RemoteTime()
      public DateTime RemoteTime()
      {
         // After Dispose, falls back to the local high-resolution clock instead of the host's
         // remote time.
         if (mMarket != null)
            return mMarket.Host.RemoteTime();

         return HighResolutionDateTime.Now;
      }

      // ................................................. GetCurrentTradeDate()
      public DateTime GetCurrentTradeDate()
      {
         // Reads the contract's current trade date; GetTradeDate below maps an arbitrary time to
         // its trade date.
         return mMarket.Contract.GetTradeDate();
      }

      // ................................................. GetTradeDate()
      public DateTime GetTradeDate(DateTime date)
      {
         return mMarket.Contract.TradeDate.GetTradeDate(date);
      }

      /// <summary>
      /// True only after Initialize has run and while the market has not been disposed.
      /// </summary>
      public bool IsReady => mInitialized && mMarket != null;

      /// <summary>
      /// Starts an asynchronous chart-data request for the date range, passing session start and
      /// end times built from SessionTimeRange.Empty against the current time. Completion arrives
      /// in IChartDataRequest_ChartDataComplete, which looks up the callback by request id. Returns
      /// the request id, or an empty string when disposed or when any step throws.
      /// </summary>
      public string BeginRequestChartData(DateTime startdate, DateTime enddate, ChartDataType datatype, ChartDataRequestApplication requestingapp, ChartDataEventHandler callback)
      {
         try
         {
            Market am = mMarket;
            if (mDisposed == false && am != null)
            {
               // Issuing the request and registering its id happen under the same lock the
               // completion handler takes. A completion on another thread therefore cannot look up
               // the id before it has been stored.
               lock (mReqLock)
               {
                  var req = am.BeginRequestChartData(startdate, enddate,
                        SessionTimeRange.Empty.StartTime.ToDateTime(HighResolutionDateTime.Now),
                        SessionTimeRange.Empty.EndTime.ToDateTime(HighResolutionDateTime.Now), datatype, requestingapp,
                        IChartDataRequest_ChartDataComplete);

                  // Hashtable.Add throws on a duplicate id; the catch below logs that and the
                  // method returns an empty string.
                  mPendingChartDataRequests.Add(req.RequestID, callback);
                  return req.RequestID;
               }
            }
            else
            {
               Tracing.WarnTrace("APIMarket.BeginRequestChartData(), Market has already been disposed.");
            }
            return string.Empty;
         }
         catch (Exception ex)
         {
            Tracing.ErrorTrace("APIMarket.BeginRequestChartData(), Error: {0}", ex);
         }
         return string.Empty;
      }

      /// <summary>
      /// Raised at the end of each Initialize call.
      /// </summary>
      public event EventHandler MarketReady;       // <---- Tell Us When We're Ready

      /// <summary>
      /// Same object as Market, exposed under the ActiveMarket name.
      /// </summary>
      public Market ActiveMarket => Market;

      #region API Market Event Handlers

      // ................................................. mMarket_MarketDetails()
      private void mMarket_MarketDetails(Market poMarket)
      {
         // Rebuilds the snapshot from the wrapped market and passes it through the change filter
         // in OnMarketDetailsUpdate.
         if (mMarket != null)
         {
            var newdetails = new MarketDetails(mMarket);
            OnMarketDetailsUpdate(newdetails);
         }
      }

      // ................................................. mActiveMarket_MarketCheckSubscription()
      private void mMarket_MarketCheckSubscription(Market poMarket, ref DepthBuffer penDepthBuffer, ref DepthLevels penDepthLevels)
      {
         // Only contributes while subscribed and only for the market this wrapper holds. It never
         // lowers what other users of the same market asked for.
         if (mIsSubscribed && mMarket == poMarket)
         {
            // update depth buffer and dpeth levels to best request among this
            // market and all other markets using it.
            penDepthBuffer = poMarket.DepthSubscribeAtLeast(mDepthBuffer, penDepthBuffer);
            // Depth levels requested are at least Level1.
            penDepthLevels = poMarket.DepthSubscribeAtLeast(DepthLevels.Level1, penDepthLevels);
         }
      }

      // ........................................... mMarket_MarketDepthUpdate(Market)
      private void mMarket_MarketDepthUpdate(Market poMarket, MarketDepth poDepth)
      {
         // Raises a mode change when the depth mode differs from the last one seen, then refreshes
         // the snapshot in every case.
         if (mMarket != null)
         {
            // The trade date for the mode change comes from the depth time, mapped through the
            // contract's trade-date rules and pruned.
            if (mLastMarketMode == MarketMode.Blank || 
               mLastMarketMode != poDepth.Mode)
            {
               var tradedate = DateRange.PruneDate(poMarket.Contract.TradeDate.GetTradeDate(poDepth.Time));
               var modedata = new MarketModeChange(tradedate, poDepth.Time, poDepth.Mode);

               // Recorded before the event is raised, so a handler that throws does not cause the
               // same mode change to be raised again.
               mLastMarketMode = poDepth.Mode;

               if (MarketModeChange != null)
               {
                  try
                  {
                     var args = new MarketModeChangeEventArgs(modedata);
                     MarketModeChange(this, args);
                  }
                  catch (Exception ex)
                  {
                     Tracing.ErrorTrace("APIMarket.mMarket_MarketDepthTrade, MarketModeChange event handler raised an unhandled excpetion: {0}", ex);
                  }
               }
            }

            var newdetails = new MarketDetails(poMarket);
            OnMarketDetailsUpdate(newdetails);
         }
      }

      // ............................................ mActiveMarket_MarketDepthTrade(Market, Trade)
      private void mMarket_MarketDepthTrade(Market poMarket, MarketTrade poTrade)
      {
         // Trades for any other market are logged and dropped, with no details or mode update.
         if (poMarket != mMarket)
         {
            Tracing.ErrorTrace("APIMarket.mMarket_MarketDepthTrade(), Depth trade recieved for market that is not currently subscribed. " +
               "ActiveMarket: {0}, MarketDepthTrade: {1}", mMarket.MarketID, poMarket.MarketID);
            return;
         }

         // Depth and settlement are read up front. The depth is used for the mode check at the
         // end, the settlement for the snapshot.
         var depth = poMarket.GetDepth();
         var apiSettlement = poMarket.GetSettlement();

         // Spread-caused trades skip the tick event but still fall through to the details and mode
         // updates below.
         if (!poTrade.DueToSpread)     // I don't care
         {
            // Ticks with zero volume carry no trade and raise no MarketTrade.
            if (poTrade.LastTrade.Volume > 0)   // market tick actually contains trade information
            {
               var tradedate = DateRange.PruneDate(poMarket.Contract.TradeDate.GetTradeDate(poTrade.Time));
               // A trade at the bid maps to the bid side and a trade at the offer to the offer side.
               // Any other side becomes None.
               var aggressor = (poTrade.AtBidOrOffer == BidOffer.Bid) ? TradeSide.Bid : (poTrade.AtBidOrOffer == BidOffer.Offer) ? TradeSide.Offer : TradeSide.None;
               var tickdata = new TickDataPoint(poTrade.Time, poTrade.LastTrade.Price.GetValueOrDefault(), poTrade.LastTrade.Volume, aggressor, tradedate, this, true);

               // The tick point is built first and checked here. A MinValue time or trade date
               // returns immediately, which also skips the details refresh and mode check below
               // for this tick.
               if (poTrade.Time == DateTime.MinValue || tradedate == DateTime.MinValue)
               {
                  Tracing.ErrorTrace("APIMarket.mMarket_MarketDepthTrade()[{0}], Invlaid trade time: '{1}'. Ignoring trade. " +
                     "(This probably came from the spreader. Processing it would result in locking up the charts from further updates.)",
                     mMarket.MarketID, poTrade.Time);
                  return;
               }

               if (MarketTrade != null)
               {
                  try
                  {
                     var args = new MarketTradeEventArgs(tickdata);
                     MarketTrade(this, args);
                  }
                  catch (Exception ex)
                  {
                     Tracing.ErrorTrace("APIMarket.mMarket_MarketDepthTrade, MarketTrade event handler raised an unhandled excpetion: {0}", ex);
                  }
               }
            }
         }   

         // Fire a volume price time slice type event (FT4 1066)
         // ---------------------------------------------------------------------
         if (mMarketDetails == null)
         {
            // Settlement is attributed to the trade date before the current one. Example: the
            // settlement time maps to trade date D and the contract's current trade date is also
            // D. The loop steps back one calendar day at a time until the mapped trade date is
            // earlier than D, so it gives D-1, or earlier when the days in between also map to D.
            var settlementtime = apiSettlement.Time;

            var settlementDate = poMarket.Contract.TradeDate.GetTradeDate(settlementtime);
            var newTradeDate = settlementDate;
            var prevtradedate = poMarket.Contract.GetTradeDate();

            while (newTradeDate >= prevtradedate)
            {
               settlementDate = settlementDate.AddDays(-1);
               newTradeDate = poMarket.Contract.TradeDate.GetTradeDate(settlementDate);
            }

            var settlement = new Settlement(newTradeDate, settlementtime, Convert.ToDouble(apiSettlement.Price.GetValueOrDefault()));
            var newdetails = new MarketDetails(poMarket, settlement);
            OnMarketDetailsUpdate(newdetails);
         }
         else
         {
            // Otherwise the settlement already held in the snapshot is carried into the new
            // details.
            var newdetails = new MarketDetails(poMarket, mMarketDetails.Settlement);
            OnMarketDetailsUpdate(newdetails);
         }

         // Uses the depth read at the start of this handler and follows the same mode-change rules
         // as mMarket_MarketDepthUpdate.
         if (mLastMarketMode == MarketMode.Blank || mLastMarketMode != depth.Mode)
         {
            var tradedate = DateRange.PruneDate(poMarket.Contract.TradeDate.GetTradeDate(depth.Time));
            var modedata = new MarketModeChange(tradedate, depth.Time, depth.Mode);

            mLastMarketMode = depth.Mode;

            if (MarketModeChange != null)
            {
               try
               {
                  var args = new MarketModeChangeEventArgs(modedata);
                  MarketModeChange(this, args);
               }
               catch (Exception ex)
               {
                  Tracing.ErrorTrace("APIMarket.mMarket_MarketDepthTrade, MarketModeChange event handler raised an unhandled excpetion: {0}", ex);
               }
            }
         }
      }

      // ................................................. mMarket_MarketSettlement()
      private void mMarket_MarketSettlement(Market poMarket, MarketSettlement poSettlement)
      {
         // Fire Settlement Event (FT4 1066)
         var settlementdata = poSettlement.Time;
         // Truncates the trade date to its date part, then steps back as in the trade handler
         // until the trade date is earlier than the contract's current trade date.
         var settlementDate = poMarket.Contract.TradeDate.GetTradeDate(settlementdata).Date;
         var newTradeDate = settlementDate;
         var prevtradedate = poMarket.Contract.GetTradeDate();

         while (newTradeDate >= prevtradedate)
         {
            settlementDate = settlementDate.AddDays(-1);
            newTradeDate = poMarket.Contract.TradeDate.GetTradeDate(settlementDate);
         }

         // A missing settlement price becomes the default Price before conversion to double.
         var settlement = new Settlement(newTradeDate, settlementdata, Convert.ToDouble(poSettlement.Price.GetValueOrDefault()));
         var modedata = new MarketDetails(poMarket, settlement);
         // The snapshot is refreshed before MarketSettlement is raised, so handlers read the new
         // settlement through the properties.
         OnMarketDetailsUpdate(modedata);

         if (MarketSettlement != null)
         {
            try
            {
               var args = new MarketSettlementEventArgs(settlement);
               MarketSettlement(this, args);
            }
            catch (Exception ex)
            {
               Tracing.ErrorTrace("APIMarket.mMarket_MarketSettlement, MarketSettlement event handler raised an unhandled excpetion: {0}", ex);
            }
         }

         // Fire off Open Interest Event, if present

         if (poSettlement.OpenInterestChanged)
         {
            // Open interest is only reported when the API marks it as changed. It keeps the API's
            // own trade date and time, with no step-back.
            var oi = new OpenInterest(poSettlement.OpenInterestTradeDate, poSettlement.OpenInterestTime, poSettlement.OpenInterest);
            if (MarketOpenInterest != null)
            {
               try
               {
                  MarketOpenInterest(this, new MarketOpenInterestEventArgs(oi));
               }
               catch (Exception ex)
               {
                  Tracing.ErrorTrace("APIMarket.mMarket_MarketSettlement, OpenInterest event handler raised an unhandled excpetion: {0}", ex);
               }                  
            }
         }
      }

      // ........................................... mActiveMarket_MarketHighLow()
      private void mMarket_MarketHighLow(Market poMarket, MarketHighLow poHighLow)
      {
         // High and low changes only refresh the snapshot; no separate event is raised here.
         if (poMarket != mMarket)
         {
            Tracing.ErrorTrace("APIMarket.mActiveMarket_MarketHighLow(), Depth trade recieved for market that is not currently subscribed. " +
               "ActiveMarket: {0}, MarketDepthTrade: {1}", mMarket.MarketID, poMarket.MarketID);
            return;
         }

         // Fire a volume price time slice type event (FT4 1066)
         Settlement settlement;
         // Same settlement choice as the trade handler: derive it from the market with the
         // step-back loop, or keep the snapshot's settlement.
         if (mMarketDetails == null)
         {
            var apiSettlement = poMarket.GetSettlement();
            var settlementtime = apiSettlement.Time;

            var settlementDate = poMarket.Contract.TradeDate.GetTradeDate(settlementtime);
            var newTradeDate = settlementDate;
            var prevtradedate = poMarket.Contract.GetTradeDate();

            while (newTradeDate >= prevtradedate)
            {
               settlementDate = settlementDate.AddDays(-1);
               newTradeDate = poMarket.Contract.TradeDate.GetTradeDate(settlementDate);
            }

            settlement = new Settlement(newTradeDate, settlementtime, Convert.ToDouble(apiSettlement.Price.GetValueOrDefault()));
         }
         else
         {
            settlement = mMarketDetails.Settlement;
         }
         var newdetails = new MarketDetails(poMarket, settlement);
         OnMarketDetailsUpdate(newdetails);
      }

      #endregion

      #region Chart Data Handler Event Receiver
      
      // ....................................... IChartDataRequest_ChartDataComplete()
      private void IChartDataRequest_ChartDataComplete(IChartDataRequest poRequest)
      {
         // we need to synchronize this in case we are on the "RealTimeManager" thread
         // while the "ChartDataManager" thread is in the middle of adding a new request
         Market am = mMarket;
         // Completions arriving after Dispose are ignored; the pending entry and its callback stay
         // untouched.
         if (am != null)
         {
            ChartDataEventHandler callback = null;
            // Takes the same lock as BeginRequestChartData, so a request still being registered is
            // complete before its id is looked up.
            lock (mReqLock)
            {
               // The entry is removed as it is read, so a second completion for the same id takes
               // the branch below.
               if (mPendingChartDataRequests.Contains(poRequest.RequestID))
               {
                  callback = mPendingChartDataRequests[poRequest.RequestID] as ChartDataEventHandler;
                  mPendingChartDataRequests.Remove(poRequest.RequestID);
               }
               else
               {    // received async notification that already processed request has completed...
                  // this can happen if BeginRequestChartData() is called before SingleMarket
                  // in our ChartDataManager class has been fully initialized. 
                  Tracing.WarnTrace("APIMarket.IChartDataRequest_ChartDataComplete(), Chart data request {0} already processed.", poRequest.RequestID);
                  // Returns without invoking any callback.
                  return;
               }
            }

            // Three outcomes follow: an error status, a success with nothing to read, or a success
            // whose data reader is walked into bars, trades, TPOs, modes, settlements and open
            // interest.
            if (poRequest.Status == ChartDataRequestStatus.ErrorFinished)
            {
               Tracing.DataTrace("APIMarket.IChartDataRequest_ChartDataComplete(), Status: {0}, Failure Reason: {1}, Process Time: {2:N0}ms",
                   poRequest.Status, poRequest.StatusMessage, poRequest.TotalProcessTime);

               // check request status message for "No Permission".
               // if so, set property flag to alert chart data layers
               // to check permission when new data is received from
               // the vendor.
               var hasNoDataPermission = false;
               // The match is a case-sensitive substring test on the status message. It sets the
               // no-permission flag on the failure arguments passed to the callback.
               if (poRequest.StatusMessage.Contains("No Permission"))
                  hasNoDataPermission = true;

               // notify callback that processing of the request has been completed.
               var args = new ChartDataEventArgs(DataRequestStatus.Failed, poRequest.TotalProcessTime, 0,
                   new DateRange(poRequest.TradeDatesRequested.StartDate, poRequest.TradeDatesRequested.EndDate), new DateRange(), hasNoDataPermission);

               if (callback != null)
               {
                  try
                  {
                     callback(this, args);
                  }
                  catch (Exception ex)
                  {
                     Tracing.ErrorTrace("APIMarket.IChartDataRequest_ChartDataComplete(), Callback handler raised an unhandled exception: {0}", ex);
                  }
               }
            }
            else if (poRequest.TradeDaysProcessed == 0 || poRequest.Data == null)
            {
               // Nothing was processed, or there is no data reader. The callback gets a success
               // with zero days and no collections filled.
               Tracing.DataTrace("APIMarket.IChartDataRequest_ChartDataComplete(), Status: {0}, Trade Dates Processed: {1}, Process Time: {2:N0}ms",
                   poRequest.Status, poRequest.TradeDaysProcessed, poRequest.TotalProcessTime);

               // notify callback that processing of the request has been completed.
               var args = new ChartDataEventArgs(DataRequestStatus.Sucess, poRequest.TotalProcessTime, 0,
                   new DateRange(poRequest.TradeDatesRequested.StartDate, poRequest.TradeDatesRequested.EndDate),
                   new DateRange(poRequest.TradeDatesProcessed.StartDate, poRequest.TradeDatesProcessed.EndDate), false);

               if (callback != null)
               {
                  try
                  {
                     callback(this, args);
                  }
                  catch (Exception ex)
                  {
                     Tracing.ErrorTrace("APIMarket.IChartDataRequest_ChartDataComplete(), Callback handler raised an unhandled exception: {0}", ex);
                  }
               }
            }
            else
            {
               // Data is present. Each record read is added to rangeArgs, and the callback
               // receives it once reading ends.
               Tracing.DataTrace("APIMarket.IChartDataRequest_ChartDataComplete(), Status: {0}, Trade Dates Processed: {1}, Process Time: {2:N0}ms",
                                poRequest.Status, poRequest.TradeDaysProcessed, poRequest.TotalProcessTime);


               var tradedaysProcessed = poRequest.TradeDaysProcessed;
               var tradedatesRequested = new DateRange(poRequest.TradeDatesRequested.StartDate, poRequest.TradeDatesRequested.EndDate);
               var tradedatesProcessed = new DateRange(poRequest.TradeDatesProcessed.StartDate, poRequest.TradeDatesProcessed.EndDate);

               // rangeArgs carries the day count and ranges reported by the request itself.
               var rangeArgs = new ChartDataEventArgs(DataRequestStatus.Sucess,
                                   poRequest.TotalProcessTime,
                                   tradedaysProcessed,
                                   tradedatesRequested,
                                   tradedatesProcessed, false);

               try
               {
                  #region Get Data & Generate Collection Events

                  // The loop recounts trade dates into these locals; rangeArgs keeps the values
                  // the request reported.
                  tradedaysProcessed = 0;
                  tradedatesProcessed = DateRange.Empty;

                  var data = poRequest.Data;
                  // Read advances to the next record, and Change says which record type the
                  // current position holds. Types not listed here are skipped.
                  while (data.Read())
                  {
                     if (data.Change == ChartDataChange.TradeDate)
                     {
                        tradedaysProcessed++;
                        // Expanded widens the processed range to take in this trade date, starting
                        // from Empty.
                        tradedatesProcessed = tradedatesProcessed.Expanded(data.TradeDate);
                     }
                     else if (data.Change == ChartDataChange.TimeSlice)
                     {
                        // Bar prices are converted to double for BarDataPoint.
                        double open = Convert.ToDouble(data.OpenPrice);
                        double high = Convert.ToDouble(data.HighPrice);
                        double low = Convert.ToDouble(data.LowPrice);
                        double close = Convert.ToDouble(data.ClosePrice);

                        var barevent = BarDataPoint.CreateBar(data.BarStartTime, data.BarCloseTime, open, high, low, close, data.BarVolume, data.BarBidVolume, data.BarOfferVolume,
                           data.BarTradeCount, data.BarTradesAtBid, data.BarTradesAtOffer, data.TradeDate, this, false);

                        rangeArgs.Bars.Add(barevent);
                     }
                     else if (data.Change == ChartDataChange.TimeAndSales)
                     {
                        // Spread-caused and zero-volume trades are left out of the history, as in
                        // the live trade handler.
                        if (!data.DueToSpread && data.TradeVolume > 0) // we don't care about this
                        {
                           var tickevent = new TickDataPoint(data.Time, data.TradePrice, data.TradeVolume, data.AtBidOrOffer, data.TradeDate, this, false);
                           rangeArgs.Trades.Add(tickevent);
                        }
                     }
                     else if (data.Change == ChartDataChange.TPO)
                     {
                        var tpoevent = new TPO(data.TradeDate, data.TPOStartTime, data.TPOPrice, data.TPOVolume, data.TPOVolumeAtBid, data.TPOVolumeAtOffer, data.TPOIsOpening, data.TPOIsClosing);
                        rangeArgs.TPOs.Add(tpoevent);
                     }
                     else if (data.Change == ChartDataChange.Mode)
                     {
                        // The mode record's trade date is mapped from its time through the
                        // contract's rules and pruned, as for live mode changes.
                        var tradedate = DateRange.PruneDate(am.Contract.TradeDate.GetTradeDate(data.Time));
                        var modeevent = new MarketModeChange(tradedate, data.Time, data.Mode);
                        rangeArgs.Modes.Add(modeevent);
                     }
                     else if (data.Change == ChartDataChange.Settlement)
                     {
                        // Historical settlements step back relative to the record's own TradeDate,
                        // not the contract's current trade date. Each one is therefore attributed
                        // to the trade date before the one it was stored under.
                        var settlementdata = data.Time;
                        var settlementDate = am.Contract.TradeDate.GetTradeDate(data.Time);
                        var newTradeDate = settlementDate;

                        while (newTradeDate >= data.TradeDate)
                        {
                           settlementDate = settlementDate.AddDays(-1);
                           newTradeDate = am.Contract.TradeDate.GetTradeDate(settlementDate);
                        }

                        double settlementValue = Convert.ToDouble(data.SettlementPrice);
                        var settlementEvent = new Settlement(newTradeDate, settlementdata, settlementValue);

                        rangeArgs.Settlements.Add(settlementEvent);
                     }
                     else if (data.Change == ChartDataChange.OpenInterest)
                     {
                        // Open interest records keep their stored trade date and time.
                        var oievent = new OpenInterest(data.TradeDate, data.Time, data.OpenInterest);
                        rangeArgs.OpenInterestValues.Add(oievent);
                     }
                  }

                  #endregion
               }
               catch (Exception ex)
               {
                  // A failure while reading is only logged. Records read before it stay in
                  // rangeArgs, and the callback below still receives them.
                  Tracing.ErrorTrace("APIMarket.IChartDataRequest_ChartDataComplete(), Error processing data: {0}", ex);
               }

               if (callback != null)
               {
                  try
                  {
                     callback(this, rangeArgs);
                  }
                  catch (Exception ex)
                  {
                     Tracing.ErrorTrace("APIMarket.IChartDataRequest_ChartDataComplete(), Callback handler raised an unhandled exception: {0}", ex);
                  }
               }
            }
         }
      }
      
      #endregion

      #region Market Data Subscription
      
      // ............................................. SubscribeToMarketData()
      public void SubscribeToMarketData()
      {
         // An unpermissioned market logs an error and attaches nothing.
         if (!mIsPermissioned)
         {
            Tracing.ErrorTrace("APIMarket.SubscribeToMarketData(), Market is not permissioned.");
            return;
         }

         if (mIsSubscribed == false)
         {
            // API Market Event Handlers
            mMarket.MarketDetails += mMarket_MarketDetails;
            // The check-subscription handler lets this wrapper add its depth needs when the API
            // recomputes the combined subscription.
            mMarket.MarketCheckSubscription += mMarket_MarketCheckSubscription;
            mMarket.MarketDepthUpdate += mMarket_MarketDepthUpdate;
            mMarket.MarketDepthTrade += mMarket_MarketDepthTrade;
            mMarket.MarketSettlement += mMarket_MarketSettlement;
            mMarket.MarketHighLow += mMarket_MarketHighLow;

            // Set before DepthSubscribe, so mMarket_MarketCheckSubscription, which needs this
            // flag, contributes the depth buffer if the API raises it during that call.
            mIsSubscribed = true;
            mMarket.DepthSubscribe(mDepthBuffer, DepthLevels.Level1);
            Tracing.DataTrace("APIMarket.SubscribeToMarketData(), [{0}], Subscribed", MarketID);
         }
      }

      // ............................................. UnsubscribeMarketData()
      public void UnsubscribeMarketData()
      {
         if (mIsSubscribed == true)
         {
            // Detaches the same six handlers that SubscribeToMarketData attached, so none of them
            // run afterwards.
            mMarket.MarketDetails -= mMarket_MarketDetails;
            mMarket.MarketCheckSubscription -= mMarket_MarketCheckSubscription;
            mMarket.MarketDepthUpdate -= mMarket_MarketDepthUpdate;
            mMarket.MarketDepthTrade -= mMarket_MarketDepthTrade;
            mMarket.MarketSettlement -= mMarket_MarketSettlement;
            mMarket.MarketHighLow -= mMarket_MarketHighLow;
            mIsSubscribed = false;
            // Requests no depth buffer at Level1 for this wrapper.
            mMarket.DepthSubscribe(DepthBuffer.None, DepthLevels.Level1);
            Tracing.DataTrace("APIMarket.UnsubscribeMarketData(), [{0}], Unsubscribed", MarketID);
         }
      }

      #endregion

      // ................................................. OnMarketDetailsUpdate()
      private void OnMarketDetailsUpdate(MarketDetails newdetails)
      {
         try
         {
            bool raiseEvent = false;
            // Only these fields are compared. Example: if only LastTradePrice or MarketMode
            // differs, the stored snapshot is kept and no event is raised.
            if (mMarketDetails.MarketState != newdetails.MarketState ||
                mMarketDetails.NetChange != newdetails.NetChange ||
                mMarketDetails.NetChangePercent != newdetails.NetChangePercent ||
                mMarketDetails.TotalTradedVolume != newdetails.TotalTradedVolume ||
                mMarketDetails.HighPrice != newdetails.HighPrice ||
                mMarketDetails.LowPrice != newdetails.LowPrice ||
                mMarketDetails.Settlement.TradeDate != newdetails.Settlement.TradeDate ||
                mMarketDetails.Settlement.Time != newdetails.Settlement.Time ||
                mMarketDetails.Settlement.Price != newdetails.Settlement.Price)
            {
               raiseEvent = true;
            }

            if (raiseEvent)
            {
               // Stored before the event, so handlers read the new values through the snapshot
               // properties.
               mMarketDetails = newdetails;

               try
               {
                  if (MarketDetailsUpdate != null)
                     MarketDetailsUpdate(this, EventArgs.Empty);
               }
               catch (Exception ex)
               {
                  Tracing.ErrorTrace("APIMarket.OnMarketDetailsUpdate(), MarketDetailsUpdate event handler raised and unhandled exception: {0}", ex);
               }
            }
         }
         catch (Exception ex)
         {
            // Any failure while comparing or storing is logged, and the previous snapshot stays in
            // place.
            Tracing.ErrorTrace("APIMarket.OnMarketDetailsUpdate(), Error: {0}", ex);
         }
      }

      #region Misc Helper Methods
      // ................................................. ToString()
      public override string ToString()
      {
         return Description;
      }
      #endregion

      #region IMarketConversion interface
      
      /// <summary>
      /// Each conversion property reads the wrapped market when present. Once it has been cleared,
      /// each returns a fixed fallback: 1 for Decimals, MinPriceIncrement and PointValue, null for
      /// VPT and MinCabPrice, an empty PriceCode and 0 for the rest.
      /// </summary>
      public int Decimals
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.Decimals;

            Tracing.Trace("APIMarket.get_Decimals(), Market is not yet initialized.");
            return 1;
         }
      }

      public string PriceCode
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.PriceCode;

            Tracing.Trace("APIMarket.get_PriceCode(), Market is not yet initialized.");
            return "";
         }
      }

      /// <summary>
      /// The fallback increment of 1 keeps rounding in PriceToDisplay working after Dispose.
      /// </summary>
      public Price MinPriceIncrement
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.MinPriceIncrement;

            Tracing.Trace("APIMarket.get_MinPriceIncrement(), Market is not yet initialized.");
            return new Price(1m);
         }
      }

      /// <summary>
      /// Returns null once the market is cleared, so callers must check for null.
      /// </summary>
      public VPT VPT
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.VPT;

            Tracing.Trace("APIMarket.get_VPT(), Market is not yet initialized.");
            return null;
         }
      }

      public Price? MinCabPrice
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.MinCabPrice;

            Tracing.Trace("APIMarket.get_MinCabPrice(), Market is not yet initialized.");
            return null;
         }
      }

      public int RealDecimals
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.RealDecimals;

            Tracing.Trace("APIMarket.get_RealDecimals(), Market is not yet initialized.");
            return 0;
         }
      }

      public int ClearingDecimals
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.ClearingDecimals;

            Tracing.Trace("APIMarket.get_ClearingDecimals(), Market is not yet initialized.");
            return 0;
         }
      }

      /// <summary>
      /// The fallback of 1 keeps PriceToCash and CashToPrice returning values after Dispose.
      /// </summary>
      public decimal PointValue
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.PointValue;

            Tracing.Trace("APIMarket.get_PointValue(), Market is not yet initialized.");
            return 1;
         }
      }

      /// <summary>
      /// The yield parameters all fall back to 0 once the market is cleared.
      /// </summary>
      public int YieldYears
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.YieldYears;

            Tracing.Trace("APIMarket.get_YieldYears(), Market is not yet initialized.");
            return 0;
         }
      }

      public double YieldParValue
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.YieldParValue;

            Tracing.Trace("APIMarket.get_YieldParValue(), Market is not yet initialized.");
            return 0;
         }
      }

      public double YieldRate
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.YieldRate;

            Tracing.Trace("APIMarket.get_YieldRate(), Market is not yet initialized.");
            return 0;
         }
      }

      public int YieldValueDenominator
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.YieldValueDenominator;

            Tracing.Trace("APIMarket.get_YieldValueDenominator(), Market is not yet initialized.");
            return 0;
         }
      }

      public double YieldRedemption
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.YieldRedemption;

            Tracing.Trace("APIMarket.get_YieldRedemption(), Market is not yet initialized.");
            return 0;
         }
      }

      public double YieldPaymentsPerYear
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.YieldPaymentsPerYear;

            Tracing.Trace("APIMarket.get_YieldPaymentsPerYear(), Market is not yet initialized.");
            return 0;
         }
      }

      public int YieldBasis
      {
         get
         {
            Market am = mMarket;
            if (am != null)
               return am.YieldBasis;

            Tracing.Trace("APIMarket.get_YieldBasis(), Market is not yet initialized.");
            return 0;
         }
      }
      #endregion

   } // SingleMarket
}
