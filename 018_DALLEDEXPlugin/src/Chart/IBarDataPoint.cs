using System;

namespace DALLEDEX.Plugin.Chart
{
   /// <summary>
   /// Provides the access to studies interface to bar data points.
   /// </summary>
    public interface IBarDataPoint
    {
      /// <summary>
      /// Gets the trade date of the bar.
      /// </summary>
      DateTime TradeDate { get; }

      /// <summary>
      /// Gets the date and time of the beginning of the bar.
      /// </summary>
      DateTime Time { get; }

      /// <summary>
      /// Gets the date and time of the close of the bar.
      /// </summary>
      DateTime CloseTime { get; }

      /// <summary>
      /// Gets the open price of the bar.
      /// </summary>
      decimal Open { get; }

      /// <summary>
      /// Gets the high price of the bar.
      /// </summary>
      decimal High { get; }

      /// <summary>
      /// Gets the low price of the bar.
      /// </summary>
      decimal Low { get; }

      /// <summary>
      /// Gets the close price of the bar.
      /// </summary>
      decimal Close { get; }

      /// <summary>
      /// Gets the volume of the bar.
      /// </summary>
      int Volume { get; }

      /// <summary>
      /// Gets the number of bid transactions in the bar.
      /// </summary>
      int VolumeAtBid { get; }

      /// <summary>
      /// Gets the number of offer transactions in the bar.
      /// </summary>
      int VolumeAtOffer { get; }

      /// <summary>
      /// Gets the number of trades in the bar.
      /// </summary>
      int Trades { get; }

      /// <summary>
      /// Gets the number of trades at the bid in the bar.
      /// </summary>
      int TradesAtBid { get; }

      /// <summary>
      /// Gets the number of trades at the offer in the bar.
      /// </summary>
      int TradesAtOffer { get; }

      /// <summary>
      /// Whether this bar is not closed.
      /// </summary>
      bool IsLive { get; }
    }
}
