/*
 * Read-only trade date for any item that carries one.
 */
using System;

namespace DALLEDEX.T4Chart.ChartData
{
    public interface ITradeDate
    {
        DateTime TradeDate { get; }
    }
}
