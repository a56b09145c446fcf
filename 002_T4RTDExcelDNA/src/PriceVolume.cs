/*
 * Pairs a price and a volume with an order count and an implied type for one market. The price is
 * turned into cash or display text through that market. An instance with no market or no price
 * counts as empty.
 */
using System;
using DALLEDEX;

namespace T4RTDExcelDNA
{
    internal class PriceVolume
    {
        /// <summary>
        /// Shared instance with no market and no price, so its IsEmpty is true.
        /// </summary>
        public static readonly PriceVolume Empty;
        public readonly Market Market;
        public readonly Price? Price;
        public readonly int Volume;
        public readonly int NumOfOrders;

        static PriceVolume()
        {
            Empty = new PriceVolume(null, null, 0, 0, ImpliedPriceType.Original);
        }

        public bool IsEmpty
        {
            get
            {
                // Empty when either the market or the price is missing, so a price without a
                // market still counts as empty.
                return (Market == null) || (Price.HasValue == false);
            }
        }

        /// <summary>
        /// Null when there is no price; otherwise the price is converted through the market.
        /// </summary>
        public decimal? Cash()
        {
            if (Price.HasValue == true)
            {
                return DALLEDEX.Price.ToCash(Market, Price.Value);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Same conversion, but returns the caller's nullValue instead of null when there is no
        /// price.
        /// </summary>
        public decimal Cash(decimal nullValue)
        {
            if (Price.HasValue == true)
            {
                return DALLEDEX.Price.ToCash(Market, Price.Value);
            }
            else
            {
                return nullValue;
            }
        }

        public string Display()
        {
            return DALLEDEX.Price.ToDisplay(Market, Price);
        }

        /// <summary>
        /// Not part of Equals or GetHashCode, so two instances that differ only here compare equal.
        /// </summary>
        public ImpliedPriceType ImpliedPriceType = ImpliedPriceType.Original;

        public PriceVolume()
        {
            Market = null;
            Price = null;
            Volume = 0;
            NumOfOrders = 0;
            ImpliedPriceType = ImpliedPriceType.Original;
        }

        public PriceVolume(Market market, Price? price, int volume, int numOfOrders, ImpliedPriceType impliedPriceType)
        {
            Market = market;
            Price = price;
            Volume = volume;
            NumOfOrders = numOfOrders;
            ImpliedPriceType = impliedPriceType;
        }

        public override bool Equals(object obj)
        {
            if (obj is PriceVolume pricevol)
            {
                // Market is compared by reference and Price with nullable equality, so two missing
                // prices count as equal.
                return (Market == pricevol.Market) &&
                    Price.Equals(pricevol.Price) &&
                    (Volume == pricevol.Volume) &&
                    (NumOfOrders == pricevol.NumOfOrders);
            }
            else
            {
                return false;
            }
        }

        public override int GetHashCode()
        {
            // Combines the same four fields that Equals compares, so equal instances hash the
            // same.
            return HashCode.Combine(Market, Price, Volume, NumOfOrders);
        }

        public override string ToString()
        {
            if (IsEmpty == true)
            {
                return "<Empty>";
            }
            else
            {
                // For example, volume 5 with 2 orders gives "5@<price>, 2, Original".
                return $"{Volume}@{Price}, {NumOfOrders}, {ImpliedPriceType}";
            }
        }
    }
}
