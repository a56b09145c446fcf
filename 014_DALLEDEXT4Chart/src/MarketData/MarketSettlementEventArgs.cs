/*
 * Carries one settlement record to MarketSettlement handlers; the constructor sets the readonly
 * field once.
 */
using System;


namespace DALLEDEX.T4Chart.MarketData
{
   public class MarketSettlementEventArgs : EventArgs
   {
      public readonly DALLEDEX.T4Chart.ChartData.Settlement Settlement;

      public MarketSettlementEventArgs(DALLEDEX.T4Chart.ChartData.Settlement settl)
      {
         Settlement = settl;
      }
   }
}
