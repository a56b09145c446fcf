/*
 * Gives code outside this assembly a narrow handle on one DummyMarket, which only this assembly
 * can create. It reports whether the market counts as open, toggles timer-driven auto trading, and
 * forwards hand-posted trades, settlements and mode changes.
 */
using System;


namespace DALLEDEX.T4Chart.MarketData.Dummy
{
   public class DummyMarketController
   {
      DummyMarket mMarket;
      internal DummyMarketController(DummyMarket market) { mMarket = market; }

      public bool MarketOpen
      {
         get
         {
            // Open, MOOP1 and MOOP2 count as open; every other mode, including the initial Closed,
            // does not.
            switch (mMarket.MarketMode)
            {
               case MarketMode.Open:
               case MarketMode.MOOP1:
               case MarketMode.MOOP2:
                  return true;
               default:
                  break;
            }
            return false;
         }
      }

      public bool AutoTrading
      {
         get { return mMarket.AutoTrading; }
         set { mMarket.AutoTrading = value; }
      }
      /// <summary>
      /// Posted trades always carry TradeSide.None.
      /// </summary>
      public void PostTrade(DateTime time, double price, int volume)
      {
         mMarket.PostTrade(time, price, volume, TradeSide.None);
      }
      public void PostSettlement(DateTime time, double price)
      {
         mMarket.PostSettlement(time, price);
      }
      public void PostMode(DateTime time, MarketMode mode)
      {
         mMarket.PostMode(time, mode);
      }
   }
}
