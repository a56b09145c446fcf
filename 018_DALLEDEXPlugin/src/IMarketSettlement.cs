using System;

namespace DALLEDEX.Plugin
{
   /// <summary>
   /// Describes a settlement event for a market.
   /// </summary>
   /// <remarks>
   /// A settlement event usually occurs once per trading date.  The time of the
   /// settlement is often at the close of trading for the exchange, and sometimes
   /// after (which may span two trading dates, especially in Asia). Additionally,
   /// some markets may have more than one settlement time per day.
   /// </remarks>
    public interface IMarketSettlement
    {
      /// <summary>
      /// Gets the trade date at which the settlement is in effect.
      /// </summary>
      DateTime TradeDate { get; }

      /// <summary>
      /// Gets the time at which the settlement is in effect.
      /// </summary>
      DateTime Time { get; }

      /// <summary>
      /// Gets the settlement price.
      /// </summary>
      decimal SettlementPrice { get; }
    }
}
