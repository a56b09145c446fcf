namespace DALLEDEX.Plugin
{
   /// <summary>
   /// Describes the different time scales of price data intervals available.
   /// </summary>
    public enum BarInterval
    {
      /// <summary>
      /// A chart interval based upon individual trades, bids, and offers.  This is the smallest
      /// possible unit of measure.
      /// </summary>
      Tick,

      /// <summary>
      /// A chart interval based upon a percentage range of the price displayed.
      /// </summary>
      TickRange,

      /// <summary>
      /// A chart interval based upon a desired number of trades in each bar.
      /// </summary>
      Volume,

      /// <summary>
      /// A chart interval based upon one or more seconds of time.
      /// </summary>
      Second,

      /// <summary>
      /// A chart interval based upon one or more minutes of time.
      /// </summary>
      Minute,

      /// <summary>
      /// A chart interval based upon one or more hours of time.
      /// </summary>
      Hour,

      /// <summary>
      /// A chart interval based upon one or more days of time.
      /// </summary>
      Day,

      /// <summary>
      /// A chart interval based upon one or more weeks of time.
      /// </summary>
      Week,
    }
}
