using System;

namespace DALLEDEX.T4Chart {
    public class FormatPriceEventArgs : EventArgs {
        int mTickPrice;
        string mFormattedPrice = String.Empty;

        /// <summary>
        /// The formatted text starts empty. A handler sets FormattedPrice to supply the display
        /// string.
        /// </summary>
        internal FormatPriceEventArgs(int tickprice) {
            mTickPrice = tickprice;
        }

        /// <summary>
        /// The price, in ticks.
        /// </summary>
        public int TickPrice {
            get { return mTickPrice; }
        }

        /// <summary>
        /// The price, formatted for display.
        /// </summary>
        public string FormattedPrice {
            get { return mFormattedPrice; }
            set { mFormattedPrice = value; }
        }
    }
}
