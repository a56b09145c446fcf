/*
 * Adapts the chart's market object to the plug-in IMarket interface. Each member is forwarded,
 * converting between the chart's double prices and the plug-in's decimal prices. Rounding to the
 * price increment is computed here instead of forwarded.
 */
using DALLEDEX.Plugin;
using System;

namespace DALLEDEX.T4Chart.Studies.Plugin
{
    internal class PluginMarketDefinition : IMarket
    {
        private MarketData.IMarket mMarket;

        public PluginMarketDefinition(MarketData.IMarket market)
        {
            mMarket = market;
        }

        public string Description
        {
            get { return mMarket.Description; }
        }

        public string MarketID
        {
            get { return mMarket.MarketID; }
        }

        public int ExpiryDate
        {
            get { return mMarket.ExpiryDate; }
        }

        public string ExpiryDescription
        {
            get { return mMarket.ExpiryDescription; }
        }

        public decimal MinPriceIncrement
        {
            // Casting a double to decimal throws OverflowException for NaN, for infinities and for
            // values beyond decimal's range; the same holds for the conversions below.
            get { return (decimal)mMarket.MinPriceIncrement; }
        }

        public int Decimals
        {
            get { return mMarket.Decimals; }
        }

        public decimal PointValue
        {
            get { return mMarket.PointValue; }
        }

        public string FormatPriceToDisplay(decimal price)
        {
            return mMarket.PriceToDisplay((double)price);
        }

        public decimal PriceFromDisplay(string displayPrice)
        {
            // Only the Price member of the parsed result is kept.
            return (decimal)(mMarket.PriceFromDisplay(displayPrice)).Price;
        }

        public decimal ConvertPriceToCash(decimal price)
        {
            return (decimal)mMarket.PriceToCash((double)price);
        }

        public decimal ConvertCashToPrice(decimal cash)
        {
            return (decimal)mMarket.CashToPrice((double)cash);
        }

        /// <summary>
        /// Divides by the increment, rounds to a whole step count and multiplies back. Example with
        /// increment 0.25 and price 10.37, which is 41.48 steps: Ceiling gives 42, so 10.50, and
        /// Floor gives 41, so 10.25. Any other mode uses Math.Round, which sends midpoints to even:
        /// 41.48 becomes 41, so 10.25, and 40.5 becomes 40. An increment of zero throws
        /// DivideByZeroException.
        /// </summary>
        public decimal RoundPriceToWholeIncrement(decimal price, Rounding rounding)
        {
            var tmp = price / MinPriceIncrement;
            if (rounding == Rounding.Ceiling)
                tmp = Math.Ceiling(tmp);
            else if (rounding == Rounding.Floor)
                tmp = Math.Floor(tmp);
            else
                tmp = Math.Round(tmp, 0);
            return tmp * MinPriceIncrement;
        }

        public DateTime GetCurrentTradeDate()
        {
            return mMarket.GetCurrentTradeDate();
        }

        public DateTime GetTradeDate(DateTime dateTime)
        {
            return mMarket.GetTradeDate(dateTime);
        }
    }
}
