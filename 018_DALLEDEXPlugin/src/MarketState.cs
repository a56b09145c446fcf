namespace DALLEDEX.Plugin
{
   /// <summary>
   /// Describes the state of the market.
   /// </summary>
    public enum MarketState
    {
      /// <summary>
      /// Unknown or undefined.
      /// </summary>
      Undefined = 0,

      /// <summary>
      /// Pre-open.
      /// </summary>
      PreOpen,

      /// <summary>
      /// Open and in continuous trading.
      /// </summary>
      Open,

      /// <summary>
      /// Open for trades only.
      /// </summary>
      RestrictedOpen,

      /// <summary>
      /// Pre-closed.
      /// </summary>
      PreClosed,

      /// <summary>
      /// Closed.
      /// </summary>
      Closed,

      /// <summary>
      /// Suspended.
      /// </summary>
      Suspended,

      /// <summary>
      /// Halted.
      /// </summary>
      Halted,

      /// <summary>
      /// Failed, for example, due to exchange interruption.
      /// </summary>
      Failed,

      /// <summary>
      /// Pre-cross.
      /// </summary>
      PreCross,

      /// <summary>
      /// Cross.
      /// </summary>
      Cross,

      /// <summary>
      /// Expired.
      /// </summary>
      Expired,
    }
}
