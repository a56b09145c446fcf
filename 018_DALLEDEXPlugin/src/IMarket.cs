using System;

namespace DALLEDEX.Plugin
{
   /// <summary>
   /// Provides access to market data.
   /// </summary>
    public interface IMarket
    {
      /// <summary>
      /// Gets the description of this market.
      /// </summary>
      string Description { get; }

      /// <summary>
      /// Gets the ID of this market.
      /// </summary>
      string MarketID { get; }

      /// <summary>
      /// Gets the expiry date of this market as an integer in YYYYMMDD format.  Max is YYYY == 9999.
      /// </summary>
      int ExpiryDate { get; }

      /// <summary>
      /// Gets a textual expression of this market's expiry date.
      /// </summary>
      string ExpiryDescription { get; }

      /// <summary>
      /// Gets the minimum price increment of this market.
      /// </summary>
      decimal MinPriceIncrement { get; }

      /// <summary>
      /// Gets the number of decimal places used to denote price increments.
      /// </summary>
      int Decimals { get; }

      /// <summary>
      /// Gets the value/increment of a point in cash.
      /// </summary>
      decimal PointValue { get; }

      /// <summary>
      /// Formats a price to a decimal string, with adjustments based upon the minimum price increment,
      /// the number of decimal places, and the cultural information.
      /// </summary>
      /// <param name="price"></param>
      /// <returns></returns>
      string FormatPriceToDisplay(decimal price);

      /// <summary>
      /// Parses a string price according to the culture.
      /// </summary>
      /// <param name="displayPrice"></param>
      /// <returns></returns>
      decimal PriceFromDisplay(string displayPrice);

      /// <summary>
      /// Converts a price to the cash equivalent to the minimum increment.
      /// </summary>
      /// <param name="price"></param>
      /// <returns></returns>
      decimal ConvertPriceToCash(decimal price);

      /// <summary>
      /// Converts a cash amount to the equivalent price in point values.
      /// </summary>
      /// <param name="cash"></param>
      /// <returns></returns>
      decimal ConvertCashToPrice(decimal cash);

      /// <summary>
      /// Rounds a price as necessary to constitute an even increment in the minimum price increment for this market.
      /// </summary>
      /// <param name="price"></param>
      /// <param name="rounding"></param>
      /// <returns></returns>
      decimal RoundPriceToWholeIncrement(decimal price, Rounding rounding);

      ///<summary>
      /// Gets the market instance's trade date (based on market's time zone).  Not the current day's trade date.
      ///</summary>
      DateTime GetCurrentTradeDate();

      /// <summary>
      /// Gets the market instance's trade date based on the dateTime.
      /// </summary>
      /// <param name="dateTime"></param>
      /// <returns></returns>
      DateTime GetTradeDate(DateTime dateTime);
    }
}
