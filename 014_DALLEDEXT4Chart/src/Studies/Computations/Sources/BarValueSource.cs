/*
 * Adapts a bar series to IValueSource by reducing each bar to one time-stamped value, picked by
 * the price type given at construction. Count and the indexer read straight from the series. Every
 * index read builds a new DataPoint, so repeated reads return new objects rather than cached ones.
 */
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Studies.Computations.Sources
{
    internal sealed class BarValueSource : IValueSource
    {
        private BarDataSeries mSeries;
        private MAPriceType mPriceType;

        public BarValueSource(BarDataSeries series, MAPriceType prctype)
        {
            mSeries = series;
            mPriceType = prctype;
        }

        #region IValueSource Members

        public int Count
        {
            get { return mSeries.Count; }
        }

        public ChartData.IDataPointValue this[int index]
        {
            get
            {
                IBarDataPoint bar = mSeries[index];
                // A missing bar yields null instead of a point, so consumers of this source must
                // allow null entries.
                if (bar == null) return null;

                switch (mPriceType)
                {
                    case MAPriceType.Opening:
                        return new DataPoint(bar.Time, bar.Open);
                    case MAPriceType.High:
                        return new DataPoint(bar.Time, bar.High);
                    case MAPriceType.Low:
                        return new DataPoint(bar.Time, bar.Low);
                    case MAPriceType.Closing:
                        return new DataPoint(bar.Time, bar.Close);
                    case MAPriceType.Average:
                        // Average is the midpoint of the bar's range: high 12 and low 8 give 10.
                        return new DataPoint(bar.Time, (bar.High + bar.Low) / 2d);
                    case MAPriceType.Typical:
                        return new DataPoint(bar.Time, (bar.High + bar.Low + bar.Close) / 3d);
                    case MAPriceType.Weighted:
                        // Close is counted twice, so it weighs double: high 12, low 8 and close 11
                        // give (12+8+11+11)/4 = 10.5.
                        return new DataPoint(bar.Time, (bar.High + bar.Low + bar.Close + bar.Close) / 4d);
                }

                // Any price type not handled above gives null, just as a missing bar does.
                return null;
            }
        }

        #endregion
    }
}
