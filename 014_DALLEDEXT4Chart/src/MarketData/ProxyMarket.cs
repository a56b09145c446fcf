/*
 * Wraps a replaceable IMarket, so consumers keep one stable object while the market behind it
 * changes. Reads and calls go through Market, which falls back to EmptyMarket.Instance when
 * nothing is set. The Market setter moves the six event subscriptions from the old market to the
 * new one, then raises MarketChanged. The handlers re-raise each event with the proxy as sender,
 * so subscribers never need to resubscribe after a swap.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.MarketData
{
   /// <summary>Provides 'permanent' reference to an IMarket object (UI super-class) which may change out from under the consumer.</summary>
   internal class ProxyMarket : IMarket
   {

      #region IMarket Members
      /// <summary>
      /// Every property reads the current target, so values change as soon as Market is reassigned.
      /// </summary>
      public object HostObject { get { return Market.HostObject; } }
      public string MarketID { get { return Market.MarketID; } }
      public int ExpiryDate { get { return Market.ExpiryDate; } }
      public string Description { get { return Market.Description; } }
      public string ContractDescription { get { return Market.ContractDescription; } }
      public string ExpiryDescription { get { return Market.ExpiryDescription; } }
      /// <summary>
      /// The setter writes mMarket directly. That field is never null, because both its initializer
      /// and the Market setter substitute EmptyMarket.Instance.
      /// </summary>
      public bool IsPermissioned { get { return Market.IsPermissioned; } set { mMarket.IsPermissioned = value; } }
      public MarketMode MarketMode { get { return Market.MarketMode; } }
      public double? NetChange { get { return Market.NetChange; } }
      public double? NetChangePercent { get { return Market.NetChangePercent; } }
      public int TotalTradedVolume { get { return Market.TotalTradedVolume; } }
      public double? LastTradePrice { get { return Market.LastTradePrice; } }
      public double? HighPrice { get { return Market.HighPrice; } }
      public double? LowPrice { get { return Market.LowPrice; } }

      /// <summary>
      /// These events are raised only by the forwarding handlers below, with the proxy as sender
      /// instead of the wrapped market.
      /// </summary>
      public event System.EventHandler MarketDetailsUpdate;
      public event MarketModeChangeEventHandler MarketModeChange;
      public event MarketTradeEventHandler MarketTrade;
      public event MarketSettlementEventHandler MarketSettlement;
      public event EventHandler<MarketOpenInterestEventArgs> MarketOpenInterest;
      public event System.EventHandler MarketReady;

      /// <summary>
      /// Rounds to the nearest increment using the wrapped market's conversion values, which the
      /// proxy exposes, and then formats through Price.ToDisplay instead of calling the wrapped
      /// market's own PriceToDisplay.
      /// </summary>
      public string PriceToDisplay(double price)
      {
         return Price.ToDisplay(this, new Price((decimal)price).RoundToNearest(this));
      }
      /// <summary>
      /// Display text that doesn't convert gives null, which becomes 0.
      /// </summary>
      public double DisplayToPrice(string display)
      {
         return Convert.ToDouble(Price.FromDisplay(Market, display).GetValueOrDefault());
      }

      public double CashToPrice(double cashvalue)
      {
         return Market.CashToPrice(cashvalue);
      }
      public double PriceToCash(double price)
      {
         return Market.PriceToCash(price);
      }

      /// <summary>
      /// The prices created here are bound to the proxy, so they keep working with whatever market
      /// is current when they are later displayed.
      /// </summary>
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
      /// n is an int, so this binds to MarketPrice's increments constructor.
      /// </summary>
      public IMarketPrice PriceFromIncrements(int n)
      {
         return new MarketPrice(this, n);
      }

      public DateTime RemoteTime()
      {
         return Market.RemoteTime();
      }

      public DateTime GetCurrentTradeDate()
      {
         return Market.GetCurrentTradeDate();
      }
      public DateTime GetTradeDate(DateTime date)
      {
         return Market.GetTradeDate(date);
      }
     
      public void SubscribeToMarketData()
      {
         Market.SubscribeToMarketData();
      }
      public void UnsubscribeMarketData()
      {
         Market.UnsubscribeMarketData();
      }

      public string BeginRequestChartData(DateTime startdate, DateTime enddate, ChartDataType datatype, ChartDataRequestApplication requestingapp, ChartDataEventHandler callback)
      {
         return Market.BeginRequestChartData(startdate, enddate, datatype, requestingapp, callback);
      }

      public void Initialize()
      {
         Market.Initialize();
      }
      public bool IsReady { get { return Market.IsReady; } }

      /// <summary>
      /// Disposes the wrapped market but keeps referencing it; assign a new Market to replace it.
      /// </summary>
      public void Dispose()
      {
         Market.Dispose();
      }

      #endregion

      public override string ToString()
      {
         return Description;
      }

      /// <summary>
      /// mMarket starts as EmptyMarket.Instance from its initializer, but no handlers are attached
      /// and MarketChanged is not raised until Market is assigned.
      /// </summary>
      public ProxyMarket()
      {
      }
      public ProxyMarket(IMarket market)
      {
         Market = market;
      }

      /// <summary>
      /// Reference comparison: true only when the current target is the shared
      /// EmptyMarket.Instance.
      /// </summary>
      public bool IsEmpty
      {
         get { return Market == EmptyMarket.Instance; }
      }

      public IMarket Market
      {
         get
         {
            if (mMarket != null)
               return mMarket;
            else
               return EmptyMarket.Instance;
         }
         // Handlers must come off the old market before the field changes; otherwise its events
         // would still be forwarded. Assigning the same market detaches and reattaches, so
         // handlers are not doubled, and MarketChanged still fires.
         set
         {
            if (mMarket != null)
            {
               mMarket.MarketDetailsUpdate -= mMarket_MarketDetailsUpdate;
               mMarket.MarketModeChange -= mMarket_MarketModeChange;
               mMarket.MarketReady -= mMarket_MarketReady;
               mMarket.MarketSettlement -= mMarket_MarketSettlement;
               mMarket.MarketOpenInterest -= MMarket_MarketOpenInterest;
               mMarket.MarketTrade -= mMarket_MarketTrade;


            }
            mMarket = value;
            // Null is replaced by the empty market, so later reads and subscriptions never see
            // null.
            if (mMarket == null)
               mMarket = EmptyMarket.Instance;

            mMarket.MarketDetailsUpdate += mMarket_MarketDetailsUpdate;
            mMarket.MarketModeChange += mMarket_MarketModeChange;
            mMarket.MarketReady += mMarket_MarketReady;
            mMarket.MarketSettlement += mMarket_MarketSettlement;
            mMarket.MarketOpenInterest += MMarket_MarketOpenInterest;
            mMarket.MarketTrade += mMarket_MarketTrade;

            // Raised after the new subscriptions are in place, so listeners reacting here already
            // receive the new market's events.
            if (MarketChanged != null)
               MarketChanged(this, EventArgs.Empty);

         }
      }

      #region State management

      /// <summary>
      /// Raised on every Market assignment, including a reassignment of the same market.
      /// </summary>
      public event System.EventHandler MarketChanged;

      IMarket mMarket = EmptyMarket.Instance;

      /// <summary>
      /// Replaces the sender with the proxy, so consumers see the same sender across market swaps.
      /// </summary>
      private void mMarket_MarketTrade(object sender, MarketTradeEventArgs e)
      {
         if (MarketTrade != null)
            MarketTrade(this, e);
      }

      private void mMarket_MarketSettlement(object sender, MarketSettlementEventArgs e)
      {
         if (MarketSettlement != null)
            MarketSettlement(this, e);
      }

      private void MMarket_MarketOpenInterest(object sender, MarketOpenInterestEventArgs e)
      {
         if (MarketOpenInterest != null)
            MarketOpenInterest(this, e);
      }

      private void mMarket_MarketReady(object sender, EventArgs e)
      {
         if (MarketReady != null)
            MarketReady(this, e);
      }

      private void mMarket_MarketModeChange(object sender, MarketModeChangeEventArgs e)
      {
         if (MarketModeChange != null)
            MarketModeChange(this, e);
      }

      private void mMarket_MarketDetailsUpdate(object sender, EventArgs e)
      {
         if (MarketDetailsUpdate != null)
            MarketDetailsUpdate(this, e);
      }

      #endregion

      #region IMarketConversion Members

      /// <summary>
      /// These read the field directly; this matches Market, because the field is never null.
      /// </summary>
      public int Decimals { get { return mMarket.Decimals; } }
      public string PriceCode { get { return mMarket.PriceCode; } }

      public Price MinPriceIncrement { get { return mMarket.MinPriceIncrement; } }
      public VPT VPT { get { return mMarket.VPT; } }
      public Price? MinCabPrice { get { return mMarket.MinCabPrice; } }

      public int RealDecimals { get { return mMarket.RealDecimals; } }
      public int ClearingDecimals { get { return mMarket.ClearingDecimals; } }
      public decimal PointValue { get { return mMarket.PointValue; } }

      public int YieldYears { get { return mMarket.YieldYears; } }
      public double YieldParValue { get { return mMarket.YieldParValue; } }
      public double YieldRate { get { return mMarket.YieldRate; } }
      public int YieldValueDenominator { get { return mMarket.YieldValueDenominator; } }
      public double YieldRedemption { get { return mMarket.YieldRedemption; } }
      public double YieldPaymentsPerYear { get { return mMarket.YieldPaymentsPerYear; } }
      public int YieldBasis { get { return mMarket.YieldBasis; } }

      #endregion
   }
}
