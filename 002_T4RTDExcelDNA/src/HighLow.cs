using DALLEDEX;

/////////////////////////////////////////////////////////////////////////////////////////////////////
//
// HighLow.cs - one per HighLow subtopic. Use the HighLow to enforce pattern consistency and subtopic metadata
//
/////////////////////////////////////////////////////////////////////////////////////////////////////
namespace T4RTDExcelDNA
{
    /// <summary>
    /// Wraps one high/low message for a market. Prices are read straight from that message.
    /// </summary>
    class HighLow
    {
        readonly RtdServer moRTDServer;
        readonly Market moMarket;
        readonly DALLEDEX.Messages.MsgRTDMarketHighLow moHighLow;
        /// <summary>
        /// True only for an instance made by the market-only constructor; it stays so until a
        /// server message is wrapped.
        /// </summary>
        bool mbEmptyHighLow = true;
        // Construct based on a market - wait for updates
        public HighLow(RtdServer poRTDServer, Market poMarket)
        {
            moRTDServer = poRTDServer;
            moMarket = poMarket;
            // The empty instance wraps a newly made message, so HighPrice and LowPrice hold that
            // message's defaults.
            moHighLow = new DALLEDEX.Messages.MsgRTDMarketHighLow();
            mbEmptyHighLow = true;
        }

        // Construct based on a market message - asynchronous start
        public HighLow(RtdServer poRTDServer, Market poMarket, DALLEDEX.Messages.MsgRTDMarketHighLow poMessage)
        {
            moRTDServer = poRTDServer;
            moMarket = poMarket;
            moHighLow = poMessage;
            mbEmptyHighLow = false;
        }

        public RtdServer RTDServer
        {
            get { return moRTDServer; }
        }

        public Market Market
        {
            get { return moMarket; }
        }


        public Price? HighPrice
        {
            get { return moHighLow.HighPrice; }
        }

        public Price? LowPrice
        {
            get { return moHighLow.LowPrice; }
        }
    }
}
