/*
 * Carries one tick to MarketTrade handlers; the constructor sets the readonly field once.
 */
using System;


namespace DALLEDEX.T4Chart.MarketData
{
   public class MarketTradeEventArgs : EventArgs
   {
      public readonly DALLEDEX.T4Chart.ChartData.TickDataPoint TickDataPoint;

      public MarketTradeEventArgs(DALLEDEX.T4Chart.ChartData.TickDataPoint tick)
      {
         TickDataPoint = tick;
      }
   }
}
