/*
 * Wraps one settlement message for a market and exposes its settlement and held settlement prices.
 * Market creates an empty instance at start and a new one for each settlement message.
 */
using DALLEDEX;
using DALLEDEX.Messages;

namespace T4RTDExcelDNA
{
    internal class Settlement
    {
        private readonly RtdServer moRTDServer;
        private readonly Market moMarket;
        private readonly MsgRTDMarketSettlement moSettlement;
        private bool mbEmptySettlement = true;

        /// <summary>
        /// Uses a freshly created message, so the price getters read its defaults before any
        /// settlement arrives.
        /// </summary>
        public Settlement(RtdServer poRTDServer, Market poMarket)
        {
            moRTDServer = poRTDServer;
            moMarket = poMarket;
            moSettlement = new MsgRTDMarketSettlement();
            mbEmptySettlement = true;
        }

        /// <summary>
        /// Keeps the received message reference. The object is replaced, not updated, when the next
        /// settlement arrives.
        /// </summary>
        public Settlement(RtdServer poRTDServer, Market poMarket, MsgRTDMarketSettlement poMessage)
        {
            moRTDServer = poRTDServer;
            moMarket = poMarket;
            moSettlement = poMessage;
            mbEmptySettlement = false;
        }

        public RtdServer RTDServer
        {
            get { return moRTDServer; }
        }

        public Market Market
        {
            get { return moMarket; }
        }

        public Price? SettlementPrice
        {
            get { return moSettlement.SettlementPrice; }
        }

        public Price? SettlementHeldPrice
        {
            get { return moSettlement.SettlementHeldPrice; }
        }
    }
}
