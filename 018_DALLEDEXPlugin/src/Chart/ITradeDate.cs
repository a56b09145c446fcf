using System;

namespace DALLEDEX.Plugin.Chart
{
   /// <summary>
   /// Provides an interface to a trading date data point.
   /// </summary>
    public interface ITradeDate
    {
      /// <summary>
      /// Gets the trade date.
      /// </summary>
      DateTime TradeDate { get; }

      /// <summary>
      /// Gets the start time of the trade date.
      /// </summary>
      DateTime StartDateTime { get; }

      /// <summary>
      /// Gets the end time of the trade date.
      /// </summary>
      DateTime EndDateTime { get; }
    }
}
