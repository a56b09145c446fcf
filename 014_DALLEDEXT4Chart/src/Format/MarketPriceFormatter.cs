/*
 * Formats chart values as price text for one market by passing them to the market's
 * PriceToDisplay. A missing market, or any exception during conversion, yields "?" instead; the
 * exception is traced, not rethrown.
 */
using System;
using DALLEDEX.T4Chart.MarketData;

namespace DALLEDEX.T4Chart.Format
{
   internal class MarketPriceFormatter : IDisplayValueFormatter
   {
      IMarket mMarket;
      public MarketPriceFormatter(IMarket market)
      {
         mMarket = market;
      }
      #region IDisplayValueFormatter Members

      public string FormatValue(double value)
      {
         if (mMarket != null)
         {
            try
            {
               return mMarket.PriceToDisplay(value);
            }
            catch (Exception err)
            {
               Tracing.ErrorTrace("MarketPriceFormatter.FormatValue(), Error: {0}", err);
               return "?";
            }
         }
         else
            return "?";
      }

      #endregion
   }
}
