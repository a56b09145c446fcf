namespace DALLEDEX.Plugin.Chart
{
   /// <summary>
   /// Describes the method of computing the average price.
   /// </summary>
   public enum AvgPriceType
   {
      /// <summary>
      /// The bar's open price.
      /// </summary>
      Opening,

      /// <summary>
      /// The bar's high price.
      /// </summary>
      High,

      /// <summary>
      /// The bar's low price.
      /// </summary>
      Low,

      /// <summary>
      /// The bar's close price.
      /// </summary>
      Closing,

      /// <summary>
      /// The average of the bar's high and low price.
      /// </summary>
      Average,

      /// <summary>
      /// The average of the bar's high, low, and close price.
      /// </summary>
      Typical,

      /// <summary>
      /// The weighted average of the bar's high, low, and close price.
      /// </summary>
      Weighted,
   }
}
