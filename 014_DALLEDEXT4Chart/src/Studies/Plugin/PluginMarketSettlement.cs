/*
 * Exposes a chart Settlement through the plug-in IMarketSettlement interface. Trade date and time
 * are forwarded, and the settlement price is cast to decimal on each read.
 */
using System;
using DALLEDEX.Plugin;
using DALLEDEX.T4Chart.ChartData;

namespace DALLEDEX.T4Chart.Studies.Plugin
{
    internal class PluginMarketSettlement : IMarketSettlement
    {
        private Settlement mSettlement;

        public PluginMarketSettlement(Settlement settlement)
        {
            mSettlement = settlement;
        }

        public DateTime TradeDate
        {
            get { return mSettlement.TradeDate; }
        }

        public DateTime Time
        {
            get { return mSettlement.Time; }
        }

        public decimal SettlementPrice
        {
            get { return (decimal) mSettlement.Price; }
        }
    }
}
