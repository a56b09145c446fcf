/*
 * Holds one market's exchange, contract and market IDs plus a description, as public fields set by
 * the constructor.
 */
using DALLEDEX;
using DALLEDEX.Messages;

namespace T4RTDExcelDNA
{
    internal class MarketInfo
    {
        public string ExchangeID = "";
        public string ContractID = "";
        public string MarketID = "";
        public string Description = "";

        public MarketInfo(string exchangeID, string contractID, string marketID, string description)
        {
            ExchangeID = exchangeID;
            ContractID = contractID;
            MarketID = marketID;
            Description = description;
        }
    }
}
