/*
 * Pairs a raw double price with the market that interprets it, so display text and increment
 * counts are always derived through that market. Instances are immutable; the Add and From methods
 * return new objects bound to the same market.
 */
using System;
using System.Collections.Generic;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.MarketData
{
   public class MarketPrice : IMarketPrice
   {
      readonly IMarket mMarket;
      readonly double mPrice;

      public MarketPrice(IMarket market, double price)
      {
         mMarket = market;
         mPrice = price;
      }
      public MarketPrice(IMarket market, string display)
      {
         mMarket = market;
         // Display text that Price.FromDisplay cannot convert gives null, which becomes 0.
         mPrice = Convert.ToDouble(DALLEDEX.Price.FromDisplay(mMarket, display).GetValueOrDefault());
      }
      public MarketPrice(IMarket market, int increments)
      {
         mMarket = market;
         mPrice = Convert.ToDouble(DALLEDEX.Price.FromIncrements(mMarket, increments));
      }
      #region IMarketPrice Members

      public override string ToString()
      {
         return Display;
      }
      public IMarket Market { get { return mMarket; } }
      public double Price { get { return mPrice; } }
      public string Display { get { return mMarket.PriceToDisplay(mPrice); } }
      /// <summary>
      /// Truncates toward zero when the price does not convert to a whole number of increments.
      /// </summary>
      public int Increments
      {
         get { return (int)new Price((decimal)mPrice).ToIncrements(mMarket); }
      }

      public IMarketPrice AddPrice(double price)
      {
         return new MarketPrice(mMarket, mPrice + price);
      }
      public IMarketPrice AddIncrements(int n)
      {
         // Converts to increments and back. For example, with an increment of 0.25, a price of 100
         // is 400 increments, so adding 2 gives 402 increments, or 100.5.
         return new MarketPrice(mMarket, Increments + n);
      }
      public IMarketPrice FromPrice(double price)
      {
         return new MarketPrice(mMarket, price);
      }
      public IMarketPrice FromDisplay(string display)
      {
         return new MarketPrice(mMarket, mMarket.DisplayToPrice(display));
      }
      public IMarketPrice FromIncrements(int n)
      {
         // n is an int, so this binds to the increments constructor, not the price one.
         return new MarketPrice(mMarket, n);
      }
      #endregion
   }
}
