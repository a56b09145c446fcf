/*
 * Exposes the trade part of a depth message for one market: time, total traded volume, last trade
 * and net change. Market creates an empty instance at start and a new one from each depth message.
 */
using System;
using DALLEDEX;
using DALLEDEX.Messages;

namespace T4RTDExcelDNA
{
    internal class MarketTrade
    {
        public readonly RtdServer moRTDServer;
        public readonly Market Market;
        /// <summary>
        /// Default trade data used by the first constructor, so the getters read defaults before
        /// any depth message arrives.
        /// </summary>
        private MsgRTDMarketDepth.TradeData moTrade = new MsgRTDMarketDepth.TradeData();
        private PriceVolume moLastTrade;

        public MarketTrade(RtdServer rtdserver, Market poMarket)
        {
            moRTDServer = rtdserver;
            Market = poMarket;
        }

        public MarketTrade(RtdServer rtdserver, Market poMarket, MsgRTDMarketDepth poMessage)
        {
            moRTDServer = rtdserver;
            Market = poMarket;
            moTrade = poMessage.GetTrade();
        }

        public DateTime Time
        {
            get { return moTrade.Time; }
        }

        public int TotalTradedVolume
        {
            get { return moTrade.TotalTradedVolume; }
        }

        /// <summary>
        /// Built on first read and cached. When the last trade volume is positive it is a priced
        /// PriceVolume with zero orders and the Original implied type; otherwise it is an empty
        /// one.
        /// </summary>
        public PriceVolume LastTrade
        {
            get
            {
                if (moLastTrade == null)
                {
                    if (moTrade.LastTradeVolume > 0)
                    {
                        moLastTrade = new PriceVolume(Market, moTrade.LastTradePrice, moTrade.LastTradeVolume, 0, ImpliedPriceType.Original);
                    }
                    else
                    {
                        moLastTrade = new PriceVolume();
                    }
                }
                return moLastTrade;
            }
        }

        public string DisplayNetChange
        {
            get
            {
                // No net change gives an empty string; otherwise the value is formatted with its
                // sign shown.
                if (moTrade.NetChange.HasValue == false)
                {
                    return string.Empty;
                }
                else
                {
                    return Price.ToDisplay(Market, moTrade.NetChange, PriceDisplayOption.ShowSign);
                    }
            }
        }
    }
}
