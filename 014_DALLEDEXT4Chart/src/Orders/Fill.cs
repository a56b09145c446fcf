/*
 * Adapts one order fill to the chart's data-point interfaces. Value is the fill tick price and
 * Time is the fill time, both read live from the wrapped OrderFillEventArgs. The explicit
 * IDataSourceValue.Value hands back the Fill itself. Only the busted flag is owned here, and it
 * can change after construction.
 */
using System;

using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Orders
{
    class Fill : IDataPointValue, IDataPoint
    {
        object DALLEDEX.T4Chart.DataProvider.IDataSourceValue.Value { get { return this; } }
        private readonly OrderFillEventArgs e;
        private bool mIsBusted;

        public Fill(OrderFillEventArgs args)
        {
            e = args;
        }

        public OrderFillEventArgs Details { get { return e; } }
        public int Volume { get { return e.FillVolume; } }
        /// <summary>
        /// BuySell.Buy and BuySell.Sell map to the chart's Side; any other value yields
        /// Side.Unknown.
        /// </summary>
        public Side Side { get { return e.Side == BuySell.Buy ? Side.Buy : e.Side == BuySell.Sell ? Side.Sell : Side.Unknown; } }
        public bool IsBusted
        {
            get { return mIsBusted; }
            set { mIsBusted = value; }
        }
        public bool IsRollover { get { return e.IsRollover; } }

        public override string ToString()
        {
            return string.Format("Fill, orderid: {0}, time: {1:MM/dd/yyyy HH:mm:ss.fff}, side: {2}, tickprice: {3}, volume: {4}, busted: {5}",
                e.OrderID, e.Time, e.Side, e.FillTickPrice, e.FillVolume, mIsBusted);
        }

        #region IDataPointValue Members

        public double Value
        {
            get { return e.FillTickPrice; }
        }

        #endregion

        #region IDataPoint Members

        public DateTime Time
        {
            get { return e.Time; }
        }

        #endregion
    }
}
