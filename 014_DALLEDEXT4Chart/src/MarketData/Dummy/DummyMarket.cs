/*
 * Simulates a market for charting without a live feed, along three paths. BeginRequestChartData
 * queues GenerateTradeData on the thread pool, which builds a random walk of historical ticks,
 * open and close mode changes and settlements for each day, then hands them to the caller's
 * callback. SubscribeToMarketData starts a 250 ms timer whose ticks raise MarketTrade with a
 * moving last price, but only while AutoTrading is on. The Post methods let a controller push
 * trades, settlements and mode changes by hand. The history path and the timer both write
 * mLastTradePrice, which backs LastTradePrice and NetChange.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Threading;

namespace DALLEDEX.T4Chart.MarketData.Dummy
{
   #region DummyMarket
   public class DummyMarket : IMarket
   {
      /// <summary>Gets reference to a dummy market for a given market id.</summary>
      static Dictionary<string, DummyMarket> mDummyMarkets = new Dictionary<string, DummyMarket>();
      /// <summary>
      /// Returns the cached instance for an id already seen, so repeat calls with the same id share
      /// one market and its state; the description of a later call is ignored. A market created
      /// here gets expiry date 0.
      /// </summary>
      public static DummyMarket GetDummyMarket(string marketid, string marketdescription)
      {
         DummyMarket market = null;
         if (mDummyMarkets.TryGetValue(marketid, out market))
            return market;
         else
         {
            market = new DummyMarket(marketid, 0, marketdescription);
            mDummyMarkets[marketid] = market;
            return market;
         }
      }

      /// <summary>
      /// Defaults to true; SubscribeToMarketData starts the timer only while this is set.
      /// </summary>
      bool mIsPermissioned = true;
      /// <summary>
      /// Gates the timer: ticks return at once while this is false, even though the timer keeps
      /// firing.
      /// </summary>
      bool mTradingActive = false;
      public SessionTimeRange ActiveTimes { get; set; } = SessionTimeRange.Empty;

      /// <summary>
      /// Seeded by SubscribeToMarketData; the timer that reads it is created only after it is
      /// assigned.
      /// </summary>
      System.Random mTradeRand = null;
      DateTime mLastTradeTime = HighResolutionDateTime.Now;
      /// <summary>
      /// Nothing in this class reassigns it, so NetChange and NetChangePercent are always measured
      /// from 100.
      /// </summary>
      double mLastSettlementPrice = 100.0;
      /// <summary>
      /// Written both by GenerateTradeData on a thread-pool thread and by timer ticks, so the last
      /// generated history price becomes the starting point of the live walk.
      /// </summary>
      Price mLastTradePrice = new Price(100m);
      /// <summary>
      /// Holds the sign of the next live move (+1 or -1); ticks flip it at random, so moves tend to
      /// reverse.
      /// </summary>
      double mTradeStep = 1;
      int mLastTradeVolume = 0;
      int mTotalTradedVolume = 0;
      Timer mTradeTimer = null;

      /// <summary>
      /// Leaves MarketID, Description, Decimals, MinPriceIncrement and PointValue at their property
      /// initializers, and ExpiryDate at 0.
      /// </summary>
      public DummyMarket()
      {
      }
      public DummyMarket(string marketid, string marketdescription)
         : this(marketid, 20000100, marketdescription)
      {
      }
      public DummyMarket(string marketid, int expiryDate, string marketdescription)
      {
         MarketID = marketid;
         ExpiryDate = expiryDate;
         Description = marketdescription;
      }
      public DummyMarket(string marketid, string marketdescription, Price minpriceincrement, int denom, decimal pointval)
         : this(marketid, 20000100, marketdescription, minpriceincrement, denom, pointval)
      {
      }
      /// <summary>
      /// Decimals is derived from the price denominator by Price.DenominatorToDecimals.
      /// Constructors without these arguments keep 1 decimal, an increment of 1 and a point value
      /// of 1.
      /// </summary>
      public DummyMarket(string marketid, int expiryDate, string marketdescription, Price minpriceincrement, int denom, decimal pointval)
      {
         MarketID = marketid;
         ExpiryDate = expiryDate;
         Description = marketdescription;
         MinPriceIncrement = minpriceincrement;
         Decimals = Price.DenominatorToDecimals(denom);
         PointValue = pointval;
      }

      /// <summary>
      /// Bundles the request id, range and callback into the single state object that
      /// ThreadPool.QueueUserWorkItem passes to GenerateTradeData.
      /// </summary>
      class TradeGeneratorArgs
      {
         public readonly string RequestId = string.Empty;
         public readonly DateRange DateRange = null;
         public readonly ChartDataEventHandler CallBack = null;

         public TradeGeneratorArgs(string reqid, DateRange rng, ChartDataEventHandler callback)
         {
            RequestId = reqid;
            DateRange = rng;
            CallBack = callback;
         }
      }
      /// <summary>
      /// Runs on a thread-pool thread. For each day from StartDate to EndDate inclusive, it walks
      /// through 48 half-hour slots of 4 to 9 trades each, with volume 10 and a price that moves by
      /// plus or minus 1 per trade. Closed days also get a close and a settlement. It reports
      /// everything in one callback whose day count is the number of days iterated.
      /// </summary>
      void GenerateTradeData(Object state)
      {
         TradeGeneratorArgs args = state as TradeGeneratorArgs;
         ChartDataEventArgs result;
         DateRange range = args.DateRange;
         ChartDataEventHandler callback = args.CallBack;

         // Mixing the current ticks with the range start keeps two requests for different ranges
         // from sharing a sequence. The modulo keeps the value within int range before the cast.
         int seed = (int)((HighResolutionDateTime.Now.Ticks + range.StartDate.Ticks) % int.MaxValue);
         System.Random rand = new System.Random(seed);

         ArrayList trades = new ArrayList();
         ArrayList modes = new ArrayList();
         ArrayList sett = new ArrayList();
         int days = 0;

         for (DateTime d = range.StartDate; d <= range.EndDate; d = d.AddDays(1.0))
         {
            DateTime today = new DateTime(d.Year, d.Month, d.Day, 0, 0, 0);
            modes.Add(new DALLEDEX.T4Chart.ChartData.MarketModeChange(d, today, MarketMode.Open));
            // The price and step reset for every day, so each day's walk starts at 100, whatever
            // the previous day ended at.
            decimal lastprice = 100;
            decimal step = decimal.One;
            for (int hh = 0; hh < 48; hh++)
            {
               // Next's upper bound is exclusive, so a slot gets between 4 and 9 trades.
               int ttls = rand.Next(4, 10);
               for (int tt = 0; tt < ttls; tt++)
               {
                  // A coin flip reverses the step. For example, with step 1 and lastprice 100, a
                  // flip gives -1 and a price of 99; no flip gives 101.
                  int sw = rand.Next(0, 2);
                  if (sw == 0)
                     step = -1 * step;
                  lastprice += step;
                  TradeSide side = (rand.Next(0, 2) == 0 ? TradeSide.Buy : TradeSide.Sell);
                  Price price = new Price(lastprice);
                  trades.Add(new DALLEDEX.T4Chart.ChartData.TickDataPoint(today, price, 10, side, d, this, false));
                  mLastTradePrice = price;
                  mLastTradeVolume = 10;
               }
               today = today.AddMinutes(30);
               // The check runs after a slot's trades are added, so every day, future ones
               // included, gets at least its first slot. The current day stops at the first slot
               // boundary at or after now.
               if (today >= HighResolutionDateTime.Now)
                  break;
            }
            // After all 48 slots, today is the next midnight, so the close is stamped 23:31 and
            // the settlement 23:41. After an early break, both fall 29 and 19 minutes before the
            // slot boundary that stopped the loop.
            if (d != GetCurrentTradeDate( ))
            {
               modes.Add(new DALLEDEX.T4Chart.ChartData.MarketModeChange(d, today.AddMinutes(-29), MarketMode.Closed));
               // Next(-2, 2) yields -2 to 1, so the settlement lies within two points below or one
               // point above the day's last trade.
               sett.Add(new DALLEDEX.T4Chart.ChartData.Settlement(d, today.AddMinutes(-19), Convert.ToDouble(mLastTradePrice) + rand.Next(-2, 2)));
            }
            days++;
         }// days

         result = new ChartDataEventArgs(DataRequestStatus.Sucess, 0, days, range, range, false);
         foreach (DALLEDEX.T4Chart.ChartData.TickDataPoint t in trades)
            result.Trades.Add(t);
         foreach (DALLEDEX.T4Chart.ChartData.MarketModeChange m in modes)
            result.Modes.Add(m);
         foreach (DALLEDEX.T4Chart.ChartData.Settlement s in sett)
            result.Settlements.Add(s);

         // A throwing callback is traced and swallowed, so the thread-pool thread is not brought
         // down.
         if (callback != null)
         {
            try
            {
               callback(this, result);
            }
            catch (Exception err)
            {
               Tracing.ErrorTrace("DummyMarket.GenerateTradeData() Callback handler raised unhandled exception: {0}", err);
            }
         }
      }
      /// <summary>
      /// Fires every 250 ms on a timer thread. Each tick flips the step with odds of one half,
      /// moves the price by the step with odds of one quarter, picks a volume and a side, adds the
      /// volume to the running total and raises MarketTrade. For example, with step -1 and price
      /// 100, a flip followed by a move gives 101.
      /// </summary>
      void mTradeTimer_Tick(Object state)
      {
         if (!mTradingActive)
            return;
         mLastTradeTime = HighResolutionDateTime.Now;
         System.Security.Cryptography.RandomNumberGenerator gen = System.Security.Cryptography.RandomNumberGenerator.Create();
         byte[] buff = new byte[4];
         gen.GetBytes(buff);
         int i = Math.Abs(BitConverter.ToInt32(buff, 0)) % 2;
         if (i == 0)
            mTradeStep = -1.0 * mTradeStep;
         gen.GetBytes(buff);
         i = Math.Abs(BitConverter.ToInt32(buff, 0)) % 4;
         switch (i) // move to new price?
         {
            case 0: mLastTradePrice += (Price)mTradeStep; break;
            default: break;
         }
         gen.GetBytes(buff);
         i = Math.Abs(BitConverter.ToInt32(buff, 0)) % 10; // random volume between 0 and 9, inclusive
         mLastTradeVolume = i;
         mTotalTradedVolume += mLastTradeVolume;
         TradeSide side = (mTradeRand.Next(0, 2) == 0 ? TradeSide.Buy : TradeSide.Sell);
         DALLEDEX.T4Chart.ChartData.TickDataPoint tick = new DALLEDEX.T4Chart.ChartData.TickDataPoint(mLastTradeTime, mLastTradePrice, mLastTradeVolume, side, GetTradeDate(mLastTradeTime), this, true);
         MarketTradeEventArgs args = new MarketTradeEventArgs(tick);
         OnMarketTrade(args);
      }
      #region utility methods
      /// <summary>
      /// Catches handler exceptions so they don't escape onto the timer thread that raises trades.
      /// </summary>
      private void OnMarketTrade(MarketTradeEventArgs e)
      {
         if (MarketTrade != null)
         {
            try
            {
               MarketTrade(this, e);
            }
            catch (Exception err)
            {
               Tracing.DataTrace("DummyMarket.OnMarketTrade(), MarketTrade event handler raised an unhandled exception: {0}", err);
            }
         }
      }
      private void OnMarketModeChange(MarketModeChangeEventArgs e)
      {
         if (MarketModeChange != null)
         {
            try
            {
               MarketModeChange(this, e);
            }
            catch (Exception err)
            {
               Tracing.ErrorTrace("DummyMarket.OnMarketModeChange(), MarketModeChange event handler raised an unhandled exception: {0}", err);
            }
         }
      }
      private void OnMarketSettlement(MarketSettlementEventArgs e)
      {
         if (MarketSettlement != null)
         {
            try
            {
               MarketSettlement(this, e);
            }
            catch (Exception err)
            {
               Tracing.ErrorTrace("DummyMarket.OnMarketSettlement(), MarketSettlement event handler raised an unhandled exception: {0}", err);
            }
         }
      }
      #endregion

      #region IMarket: Read-Write Properties
      /// <summary>
      /// Starts Closed and changes only through PostMode; the timer and history paths never set it.
      /// </summary>
      public MarketMode MarketMode { get; private set; } = MarketMode.Closed;

      public bool IsPermissioned
      {
         get { return mIsPermissioned; }
         // Clearing permission stops the timer at once; setting it back does not restart it, so
         // SubscribeToMarketData must be called again.
         set
         {
            mIsPermissioned = value;
            if ( ! mIsPermissioned)
               UnsubscribeMarketData();
         }
      }
      #endregion

      #region IMarket Members

      public object HostObject { get { return this; } }
      public string MarketID { get; } = "DDDD-UUUU-MMMM-YYYY";
      public int ExpiryDate { get; }
      public string Description { get; } = "DUMMY";
      public string ContractDescription { get { return Description; } }
      public string ExpiryDescription { get { return ""; } }
      public DepthBuffer DepthBuffer { get { return DepthBuffer.Level2; } set { } }
      /// <summary>
      /// With last trade 103, this gives 103 - 100 = 3.
      /// </summary>
      public double? NetChange { get { return Convert.ToDouble(mLastTradePrice) - mLastSettlementPrice; } }
      /// <summary>
      /// A fraction, not a percentage: a last trade of 103 gives 0.03.
      /// </summary>
      public double? NetChangePercent { get { return (Convert.ToDouble(mLastTradePrice) - mLastSettlementPrice) / mLastSettlementPrice; } }
      public int TotalTradedVolume { get { return mTotalTradedVolume; } }
      public double? LastTradePrice { get { return Convert.ToDouble(mLastTradePrice); } }
      public double? HighPrice { get { return null;  } }
      public double? LowPrice { get { return null; } }

      /// <summary>
      /// Rounds to a whole number regardless of Decimals, so 101.6 shows as "102".
      /// </summary>
      public string PriceToDisplay(double price)
      {
         return string.Format("{0:F0}", price);
      }
      /// <summary>
      /// Parses with the current culture; text that doesn't parse becomes 0, not an error.
      /// </summary>
      public double DisplayToPrice(string display)
      {
         double dbl = 0;
         if (double.TryParse(display, out dbl))
            return dbl;
         else
            return 0;
      }

      public double CashToPrice(double cashvalue)
      {
         return 1;
      }
      public double PriceToCash(double price)
      {
         return price;
      }

      public IMarketPrice PriceFromPrice(double price)
      {
         return new MarketPrice(this, price);
      }
      public IMarketPrice PriceFromDisplay(string display)
      {
         var value = DisplayToPrice(display);
         return new MarketPrice(this, value);
      }
      /// <summary>
      /// n is an int, so this binds to the MarketPrice constructor that converts increments through
      /// Price.FromIncrements rather than taking n as a price.
      /// </summary>
      public IMarketPrice PriceFromIncrements(int n)
      {
         return new MarketPrice(this, n);
      }

      public DateTime RemoteTime()
      {
         return HighResolutionDateTime.Now;
      }

      /// <summary>
      /// The trade date comes only from the local clock through DateRange.PruneDate; no session
      /// boundary is applied.
      /// </summary>
      public DateTime GetCurrentTradeDate()
      {
         DateTime date = DateRange.PruneDate(HighResolutionDateTime.Now);
         return date;
      }
      public DateTime GetTradeDate(DateTime date)
      {
         DateTime d = DateRange.PruneDate(date);
         return d;
      }

      /// <summary>
      /// Keeps the chart type and interval of the request and fixes the remaining two arguments at
      /// 1 and 0.
      /// </summary>
      public BarInterval GetBaseBarInterval(BarInterval intvl)
      {
         return new BarInterval(intvl.ChartType, intvl.Interval, 1, 0);
      }

      /// <summary>
      /// Reseeds the side generator on every call. The new timer first fires after 250 ms, but its
      /// ticks do nothing until AutoTrading is turned on.
      /// </summary>
      public void SubscribeToMarketData()
      {
         if (mIsPermissioned)
         {
            int seed = (int)(HighResolutionDateTime.Now.Ticks % int.MaxValue);
            mTradeRand = new System.Random(seed);
            // Each call replaces the timer, disposing the old one.
            UnsubscribeMarketData();
            mTradeTimer = new Timer(mTradeTimer_Tick, null, 250, 250);
         }
      }
      /// <summary>
      /// Calling this with no timer running does nothing, so repeated calls are harmless.
      /// </summary>
      public void UnsubscribeMarketData()
      {
         if (mTradeTimer != null)
         {
            mTradeTimer.Dispose();
            mTradeTimer = null;
         }
      }

      /// <summary>
      /// Ignores datatype and requestingapp and returns a new id at once. The data arrives later
      /// through the callback on a thread-pool thread, possibly before or after the caller sees the
      /// id.
      /// </summary>
      public string BeginRequestChartData(DateTime startdate, DateTime enddate, ChartDataType datatype, ChartDataRequestApplication requestingapp, ChartDataEventHandler callback)
      {

         string reqid = Guid.NewGuid().ToString();
         TradeGeneratorArgs args = new TradeGeneratorArgs(reqid, new DateRange(startdate, enddate), callback);
         ThreadPool.QueueUserWorkItem(GenerateTradeData, args);
         return reqid;
      }

      public event System.EventHandler MarketDetailsUpdate;
      public event MarketModeChangeEventHandler MarketModeChange;
      public event MarketTradeEventHandler MarketTrade;
      public event MarketSettlementEventHandler MarketSettlement;
      #region IMarket Members
      public event EventHandler<MarketOpenInterestEventArgs> MarketOpenInterest;
      #endregion

      /// <summary>
      /// Raises MarketReady synchronously on the calling thread; IsReady is true even before this
      /// runs.
      /// </summary>
      public void Initialize()
      {
         try
         {
            if (MarketReady != null)
               MarketReady(this, EventArgs.Empty);
         }
         catch (Exception err)
         {
            Tracing.ErrorTrace("DummyMarket.Initialize(), MarketReady event handler raised and unhandled exception: {0}", err);
         }
      }
      public bool IsReady { get { return true; } }
      public event EventHandler MarketReady;

      private void OnMarketDetailsUpdate()
      {
         if (MarketDetailsUpdate != null)
         {
            try
            {
               MarketDetailsUpdate(this, EventArgs.Empty);
            }
            catch (Exception err)
            {
               Tracing.ErrorTrace("DummyMarket.OnMarketDetailsUpdate(), Client handler raised exception during 'MarketDetailsUpdate' event call. {0}", err);
            }
         }
      }

      #endregion


      #region Misc

      /// <summary>Plugin dispatches user command to start/stop trading on this market.</summary>
      public bool AutoTrading
      {
         get { return mTradingActive; }
         set { mTradingActive = value; }
      }

      /// <summary>
      /// Raises MarketTrade directly without a try/catch, so a throwing handler propagates to the
      /// caller, unlike ticks from the timer. It leaves the last price and volume totals unchanged.
      /// </summary>
      public void PostTrade(DateTime time, double price, int volume, TradeSide side)
      {
         if (MarketTrade != null)
            MarketTrade(this, new MarketTradeEventArgs(new ChartData.TickDataPoint(time, new Price((decimal)price), volume, side, GetTradeDate(time), this, true)));
         Tracing.InfoTrace("DummyMarket.PostTrade(), Trade posted DateTime: {0:MM/dd/yyyy HH:mm:ss.fff}, Price: {1}, Volume: {2}", time, price, volume);
      }
      /// <summary>
      /// Does not change mLastSettlementPrice, so NetChange ignores posted settlements.
      /// </summary>
      public void PostSettlement(DateTime time, double price)
      {
         if (MarketSettlement != null)
            MarketSettlement(this, new MarketSettlementEventArgs(new ChartData.Settlement(GetTradeDate(time), time, price)));
         Tracing.InfoTrace("DummyMarket.PostSettlement(), Settlement posted DateTime: {0:MM/dd/yyyy HH:mm:ss.fff}, Price: {1}", time, price);
      }
      /// <summary>
      /// Sets MarketMode before raising the event, so handlers that read it see the new mode.
      /// </summary>
      public void PostMode(DateTime time, MarketMode mode)
      {
         MarketMode = mode;
         if (MarketModeChange != null)
            MarketModeChange(this, new MarketModeChangeEventArgs(new ChartData.MarketModeChange(GetTradeDate(time), time, mode)));
         Tracing.InfoTrace("DummyMarket.PostMode(), Mode posted DateTime: {0:MM/dd/yyyy HH:mm:ss.fff}, Mode: {1}", time, mode);
      }

      #endregion

      public void Dispose()
      {
      }

      public override string ToString()
      {
         return Description;
      }

      public string PriceCode { get { return ""; } }
      /// <summary>
      /// Only the constructor that takes a denominator replaces this default of 1.
      /// </summary>
      public int Decimals { get; } = 1;
      public Price MinPriceIncrement { get; } = new Price(decimal.One);
      public VPT VPT { get { return null; } }
      public Price? MinCabPrice { get { return null; } }

      public int RealDecimals { get { return 0; } }
      public int ClearingDecimals { get { return 0; } }
      public decimal PointValue { get; } = decimal.One;

      public int YieldYears { get { return 0; } }
      public double YieldParValue { get { return 0; } }
      public double YieldRate { get { return 0; } }
      public int YieldValueDenominator { get { return 0; } }
      public double YieldRedemption { get { return 0; } }
      public double YieldPaymentsPerYear { get { return 0; } }
      public int YieldBasis { get { return 0; } }

   }// class DummyMarket
   #endregion

}
