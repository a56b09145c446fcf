namespace DALLEDEX.Plugin
{
   /// <summary>
   /// Describes the rounding necessary to obtain a whole increment.
   /// </summary>
    public enum Rounding
    {
      /// <summary>
      /// Rounds up to the nearest whole increment.
      /// </summary>
      Up,

      /// <summary>
      /// Rounds down to the nearest whole increment.
      /// </summary>
      Down,

      /// <summary>
      /// Rounds to the nearest whole increment.
      /// </summary>
      Nearest,

      /// <summary>
      /// Same as Up (the host's name for it).
      /// </summary>
      Ceiling = Up,

      /// <summary>
      /// Same as Down (the host's name for it).
      /// </summary>
      Floor = Down,

    }
}
