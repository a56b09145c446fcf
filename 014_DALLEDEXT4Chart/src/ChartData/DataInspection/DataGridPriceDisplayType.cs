/*
 * Chooses how price columns in the data grid are shown: as raw price, as tick value or as cash.
 */
namespace DALLEDEX.T4Chart.ChartData.DataInspection {
    using System.ComponentModel;
    using System.Windows.Forms;
    using ChartData;
    using Collections.ServerData;
    using MarketData;
    using Util;

    public enum DataGridPriceDisplayType
    {
        /// <summary>
        /// Each Description attribute holds the user-facing label, which can differ from the member
        /// name (Ticks is labelled "Tick Value").
        /// </summary>
        [Description("Price")]
        Price,
        [Description("Tick Value")]
        Ticks,
        [Description("Cash")]
        Cash
    }
}
