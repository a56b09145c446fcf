/*
 * Holds a spread's own optional high and low price limits together with one MarketPriceLimits per
 * leg, and turns the leg limits into bracketed text. The leg list can be replaced through
 * LegPriceLimits, even with null, so every method that reads it checks for null first.
 */
#region Using
using System;
using System.Collections.Generic;

using DALLEDEX.APIPlus;
#endregion
namespace DALLEDEX.T4Spreader.API
{
    public class SpreaderMarketPriceLimits
    {
        /// <summary>
        /// Stays DateTime.MinValue until a caller sets Time.
        /// </summary>
        DateTime mTime = DateTime.MinValue;
        List<MarketPriceLimits> lLegMarketPriceLimits = new List<MarketPriceLimits>(); 
        public Price? HighPrice { get; set; }
        public Price? LowPrice { get; set; }

        public List<MarketPriceLimits> LegPriceLimits
        {
            get { return lLegMarketPriceLimits; }
            set { lLegMarketPriceLimits = value; }
        }

        public void Clear()
        {
            // Empties the list in place; HighPrice, LowPrice and Time keep their values.
            if (lLegMarketPriceLimits != null)
                lLegMarketPriceLimits.Clear();
        }

        public string LegHighPriceLimits()
        {
            // Starting from null means a null or empty leg list returns null, not an empty string;
            // two legs give "[a][b]", where a and b are each leg's HighPrice text.
            string sLegHighPriceLimits = null;
            if (lLegMarketPriceLimits != null)
            {
                foreach (MarketPriceLimits poMarketPriceLimits in lLegMarketPriceLimits)
                {
                    sLegHighPriceLimits += ("[" + poMarketPriceLimits.HighPrice.ToString() + "]");
                }
            }
            return sLegHighPriceLimits;
        }        

        public string LegLowPriceLimits()
        {
            string sLegLowPriceLimits = null;
            if (lLegMarketPriceLimits != null)
            {
                foreach (MarketPriceLimits poMarketPriceLimits in lLegMarketPriceLimits)
                {
                    sLegLowPriceLimits += ("[" + poMarketPriceLimits.LowPrice.ToString() + "]");
                }
            }
            return sLegLowPriceLimits;
        }
        public DateTime Time
        {
            get { return mTime; }
            set { mTime = value; }
        }
    }
}
