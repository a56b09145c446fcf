/*
 * Read-only view over a list of depth lines from a depth message; each requested line becomes a
 * PriceVolume bound to the market.
 */
using System;
using System.Collections.Generic;
using DALLEDEX;
using DALLEDEX.Messages;

namespace T4RTDExcelDNA
{
    internal class MarketDepthList
    {
        private readonly Market moMarket;
        private readonly List<MsgRTDMarketDepth.DepthLine> moList;

        /// <summary>
        /// Keeps the given list reference rather than copying it.
        /// </summary>
        public MarketDepthList(Market poMarket, List<MsgRTDMarketDepth.DepthLine> poList)
        {
            moMarket = poMarket;
            moList = poList;
        }

        /// <summary>
        /// Index 0 is the first line in the message's order. An index outside 0..Count-1 throws
        /// from the List indexer, and a null line gives null.
        /// </summary>
        public PriceVolume GetByIndex(int index)
        {
            MsgRTDMarketDepth.DepthLine loDepthLine = moList[index];
            return (loDepthLine == null) ? null : new PriceVolume(moMarket, loDepthLine.Price, loDepthLine.Volume, loDepthLine.NumOfOrders, loDepthLine.ImpliedPriceType);
        }
        [Obsolete("This method is very inefficient.")]
        public PriceVolume GetByPrice(Price poPrice)
        {
            // Scans the lines in order and returns the first one with an equal price, or null when
            // none matches.
            foreach (MsgRTDMarketDepth.DepthLine loDepthLine in moList)
            {
                if (loDepthLine.Price.Equals(poPrice))
                {
                    return new PriceVolume(moMarket, loDepthLine.Price, loDepthLine.Volume, loDepthLine.NumOfOrders, loDepthLine.ImpliedPriceType);
                }
            }
            return null;
        }

        public int Count
        {
            get { return moList.Count; }
        }
    }
}
