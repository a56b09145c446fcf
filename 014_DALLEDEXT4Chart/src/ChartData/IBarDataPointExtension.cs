/*
 * Picks one price from a bar according to an MAPriceType value, using only the bar's open, high,
 * low and close.
 */
using DALLEDEX.T4Chart;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.ChartData
{
    public static class IBarDataPointExtension
    {
        public static double GetBarPrice(this IBarDataPoint bar, MAPriceType priceType)
        {
            double close = bar.Close;
            // Any priceType value not handled below leaves the close as the result.
            double price = close;
            switch (priceType)
            {
                case MAPriceType.Opening:
                    price = bar.Open;
                    break;
                case MAPriceType.High:
                    price = bar.High;
                    break;
                case MAPriceType.Low:
                    price = bar.Low;
                    break;
                case MAPriceType.Closing:
                    price = close;
                    break;
                case MAPriceType.Average:
                    // Midpoint of the range: with high 10 and low 6 this gives 8.
                    price = (bar.High + bar.Low) / 2;
                    break;
                case MAPriceType.Typical:
                    price = (bar.High + bar.Low + close) / 3;
                    break;
                case MAPriceType.Weighted:
                    // The close is counted twice. With high 10, low 6 and close 8 this gives
                    // (10+6+8+8)/4 = 8.
                    price = (bar.High + bar.Low + close + close) / 4;
                    break;
            }
            return price;
        }
    }
}
