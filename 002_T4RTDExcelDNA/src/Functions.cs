using System;
using System.Collections.Generic;
using System.Linq;
using ExcelDna.Integration;
using DALLEDEX;

namespace T4RTDExcelDNA
{
    /// <summary>
    /// Every worksheet function here forwards to the one RTD server registered as
    /// "T4RTDExcelDNA.RtdServer". The topic strings are positional: the first names the category
    /// (Market, Account, Position, Connection and so on) and the rest are read in a fixed order by
    /// that server. Reordering or renaming any string changes which topic a cell subscribes to.
    /// </summary>
    public static class Functions
    {
        // Default price format
        private static string mPriceFormat = "Decimal";

        /// <summary>
        /// Main RTD function
        /// </summary>
        /// <param name="topics">
        /// <para>Account</para>
        /// <para>Exchange</para>
        /// <para>Contract</para>
        /// <para>Market</para>
        /// <para>Position</para>
        /// <para>Connection</para>
        /// <para>ConnectionLogs</para>
        /// <para>TraceLogs</para>
        /// <para>PriceFormat</para>
        /// <para>Notifications </para>
        /// <para>ExchangeList</para>
        /// <para>ContractList</para>
        /// <para>MarketList</para>
        /// </param>
        /// <returns></returns>
        [ExcelFunction(Name = "RTD.T4")]
        public static object RTD_T4(string progID, string server, params string[] topics){
            // The progID argument is ignored, so callers cannot reach any other server. Only
            // server and topics are passed on, and topics go through as given with no check on
            // order or count.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", server, topics);
            return rtd;
        }

        /// <summary>
        /// Returns a list of connected systems
        /// </summary>
        /// <returns>List of systems</returns>
        [ExcelFunction(Name = "T4.Connection")]
        public static object Connection()
        {
            // Without a system argument the topic array differs from ConnectToSystem's, so the two
            // calls are separate subscriptions on the server.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Connection");
            return rtd;
        }

        /// <summary>
        /// Initiates connection to T4 system
        /// </summary>
        /// <param name="system">The system to connect to</param>
        /// <returns>T4 Connection Result</returns>
        [ExcelFunction(Name = "T4.ConnectToSystem")]
        public static object ConnectToSystem(string system)
        {
            // The system name is the second topic string. Each distinct system value is its own
            // topic, so two cells with the same value share one subscription.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Connection", system);
            return rtd;
        }

        /// <summary>
        /// Returns the last notification 
        /// </summary>
        /// <returns>Notification</returns>
        [ExcelFunction(Name = "T4.Notifications")]
        public static object Notifications()
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Notifications");
            return rtd;
        }

        /// <summary>
        /// Returns the last connection log message
        /// </summary>
        /// <param name="system">The system to get messages for</param>
        /// <returns>T4 Connect Log</returns>
        [ExcelFunction(Name = "T4.ConnectionLogs")]
        public static object ConnectionLogs(string system)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "ConnectionLogs", system);
            return rtd;
        }

        /// <summary>
        /// Returns the last trace log message
        /// </summary>
        /// <param name="system">The system to get logs for</param>
        /// <returns>T4 Trace Log</returns>
        [ExcelFunction(Name = "T4.TraceLogs")]
        public static object TraceLogs(string system)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "TraceLogs", system);
            return rtd;
        }

        /// <summary>
        /// Set the default price format used in subsequent calls that don't have price format specified
        /// </summary>
        /// <param name="format">
        /// One of the following T4.NET PriceFormat or defined the first character instead
        /// <para>PriceFormatAndDecimal</para>
        /// <para>Decimal</para>
        /// <para>RealDecimal</para>
        /// <para>ClearingDecimal</para>
        /// <para>PriceFormatAndRealDecimal</para>
        /// <para>PriceFormatAndClearingDecimal</para>
        /// </param> 
        [ExcelFunction(Name = "T4.PriceDisplay", Description = "Set how prices are displayed.  The result will provide additional detail related to the format.")]
        public static object PriceDisplay([ExcelArgument(Name = "format", Description = "Price format: PFD, D, R, C, PFR, PFC")] string format)
        {
            string result;

            // The match is exact and case sensitive, so "pfd" or "decimal" fall to the default
            // case. A null or empty format also lands in the default case. An unknown value does
            // not keep the current format: it resets the format to PriceFormatAndDecimal.
            switch (format)
            {
                case "PriceFormatAndDecimal":
                case "PFD":
                    // The returned text is only a sample shown to the user. It has no effect on
                    // how prices are formatted. Only the mPriceFormat assignment changes later
                    // topics.
                    result = "'PFD' Price Format And Decimal:  Corn = 4272 | E-Mini S&P 500 = 210825 | Jap Yen = 9304.5";
                    mPriceFormat = "PriceFormatAndDecimal";
                    break;
                case "Decimal":
                case "D":
                    result = "'D' Decimal:  Corn = 427.25 | E-Mini S&P 500 = 210825 | Jap Yen = 9304.5";
                    mPriceFormat = "Decimal";
                    break;
                case "RealDecimal":
                case "R":
                    result = "'R' Real:  Corn = 427.25 | E-Mini S&P 500 = 2108.25 | Jap Yen = 0.0093045";
                    mPriceFormat = "RealDecimal";
                    break;
                case "ClearingDecimal":
                case "C":
                    result = "'C' Clearing:  Corn = 4.2725 | E-Mini S&P 500 = 2108.25 | Jap Yen = 0.0093045)";
                    mPriceFormat = "ClearingDecimal";
                    break;
                case "PriceFormatAndRealDecimal":
                case "PFR":
                    result = "'PFR' Price Format and Real:  Corn = 4272 | E-Mini S&P 500 = 2108.25 | Jap Yen = 0.0093045)";
                    mPriceFormat = "PriceFormatAndRealDecimal";
                    break;
                case "PriceFormatAndClearingDecimal":
                case "PFC":
                    result = "'PFC' Price Format and Clearing:  Corn = 4272 | E-Mini S&P 500 = 2108.25 | Jap Yen = 0.0093045)";
                    mPriceFormat = "PriceFormatAndClearingDecimal";
                    break;
                default:
                    // This keeps the same text and value as the PFD case, so any change to PFD
                    // must be repeated here.
                    result = "'PFD' Price Format And Decimal:  Corn = 4272 | E-Mini S&P 500 = 210825 | Jap Yen = 9304.5";
                    mPriceFormat = "PriceFormatAndDecimal";
                    break;

            }

            // Setting the format here does not refresh cells that already exist. Each one picks up
            // the new value only when Excel recalculates it.
            return result;
        }

        #region Market RTD Topics

        /// <summary>
        /// Returns the High for the market
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <returns>Market High</returns>
        [ExcelFunction(Name = "T4.Market.High")]
        public static object Market_High(string exchangeId, string contractId, string marketId)
        {
            // The price format goes in the sixth topic slot, after the field name. Two cells for
            // the same market and field but different formats are separate topics.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "High",
                mPriceFormat);
            return rtd;
        }


        /// <summary>
        /// Returns the Low for the market
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <returns>Market Low</returns>
        [ExcelFunction(Name = "T4.Market.Low")]
        public static object Market_Low(string exchangeId, string contractId, string marketId)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "Low", mPriceFormat);
            return rtd;
        }


        /// <summary>
        /// Returns the LastTrade price for the market
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <returns>Market LastTrade</returns>
        [ExcelFunction(Name = "T4.Market.LastTrade")]
        public static object Market_LastTrade(string exchangeId, string contractId, string marketId)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "LastTrade", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the LastTrade volume for the market
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <returns>Market LastTrade Volume</returns>
        [ExcelFunction(Name = "T4.Market.LastTradeVolume")]
        public static object Market_LastTradeVolume(string exchangeId, string contractId, string marketId)
        {
            // The sixth slot holds "Volume" instead of a price format, so volume results never
            // change with PriceDisplay. The server tells price from volume by this slot alone.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "LastTrade", "Volume");
            return rtd;
        }

        /// <summary>
        /// Returns the NetChange price for the market
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <returns>Market NetChange</returns>
        [ExcelFunction(Name = "T4.Market.NetChange")]
        public static object Market_NetChange(string exchangeId, string contractId, string marketId)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "NetChange", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the Settlement price for the market
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <returns>Market Settlement Price</returns>
        [ExcelFunction(Name = "T4.Market.Settlement")]
        public static object Market_Settlement(string exchangeId, string contractId, string marketId)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "Settlement", mPriceFormat);
            return rtd;
        }


        /// <summary>
        /// Returns the Settlement price held for the market but not displayed
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <returns>Market Settlement Price</returns>
        [ExcelFunction(Name = "T4.Market.SettlementHeld")]
        public static object Market_SettlementHeld(string exchangeId, string contractId, string marketId)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "SettlementHeld", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the volume of the hidden best bid of the market
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <returns>Market BestBidVolume</returns>
        [ExcelFunction(Name = "T4.Market.BestBidVolume")]
        public static object Market_BestBidVolume(string exchangeId, string contractId, string marketId)
        {
            // The BestBid price and BestBid volume differ only in the sixth slot, which holds a
            // format name for the price and "Volume" for the volume.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "BestBid", "Volume");
            return rtd;
        }

        /// <summary>
        /// Returns the volume of the displayed best bid of the market
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <returns>Market BestBidDisplayVolume</returns>
        [ExcelFunction(Name = "T4.Market.BestBidDisplayVolume")]
        public static object Market_BestBidDisplayVolume(string exchangeId, string contractId, string marketId)
        {
            // The field names with "Display" ask for the displayed book, and those without it ask
            // for the hidden book. Both use the same "Volume" slot.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "BestBidDisplay", "Volume");
            return rtd;
        }

        /// <summary>
        /// Returns the volume of the displayed bid level of the market.
        /// <para>The level of the bid (where 0 is the best [unhidden] bid)</para>
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <param name="level">The level number</param>
        /// <returns>Market Bid{N} Volume</returns>
        [ExcelFunction(Name = "T4.Market.BidDisplayVolume")]
        public static object Market_BidDisplayVolume(string exchangeId, string contractId, string marketId, int level)
        {
            // The level goes in the seventh slot, after "Volume". Because the int is turned into
            // text, each level is its own topic, so level 0 and level 1 are two subscriptions. No
            // range check is made here, so any negative or large level is passed to the server as
            // it is.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "BidDisplay", "Volume", level.ToString());
            return rtd;
        }

        /// <summary>
        /// Returns the volume of the hidden bid level of the market.
        /// <para>The level of the bid (where 0 is the best [unhidden] bid)</para>
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <param name="level">The level number</param>
        /// <returns>Market Bid{N} Volume</returns>
        [ExcelFunction(Name = "T4.Market.BidVolume")]
        public static object Market_BidVolume(string exchangeId, string contractId, string marketId, int level)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "Bid", "Volume", level.ToString());
            return rtd;
        }

        /// <summary>
        /// Returns the price of the hidden best bid of the market
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <returns>Market BestBid</returns>
        [ExcelFunction(Name = "T4.Market.BestBid")]
        public static object Market_BestBid(string exchangeId, string contractId, string marketId)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "BestBid", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the price of the hidden bid level of the market.
        /// <para>The level of the bid (where 0 is the best [unhidden] bid)</para>
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <param name="level">The level number</param>
        /// <returns>Market Bid{N} Price</returns>
        [ExcelFunction(Name = "T4.Market.Bid")]
        public static object Market_Bid(string exchangeId, string contractId, string marketId, int level)
        {
            // For bid prices the format takes the sixth slot and the level moves to the seventh,
            // which is the same layout as the volume-by-level topics.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "Bid", mPriceFormat, level.ToString());
            return rtd;
        }

        /// <summary>
        /// Returns the volume of the hidden best offer of the market
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <returns>Market BestOfferVolume</returns>
        [ExcelFunction(Name = "T4.Market.BestOfferVolume")]
        public static object Market_BestOfferVolume(string exchangeId, string contractId, string marketId)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "BestOffer", "Volume");
            return rtd;
        }

        /// <summary>
        /// Returns the volume of the displayed best offer of the market
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <returns>Market BestOfferDisplayVolume</returns>
        [ExcelFunction(Name = "T4.Market.BestOfferDisplayVolume")]
        public static object Market_BestOfferDisplayVolume(string exchangeId, string contractId, string marketId)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "BestOfferDisplay", "Volume");
            return rtd;
        }

        /// <summary>
        /// Returns the volume of the displayed offer level of the market.
        /// <para>The level of the offer (where 0 is the best [unhidden] offer)</para>
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <param name="level">The level number</param>
        /// <returns>Market Offer{N} Volume</returns>
        [ExcelFunction(Name = "T4.Market.OfferDisplayVolume")]
        public static object Market_OfferDisplayVolume(string exchangeId, string contractId, string marketId, int level)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "OfferDisplay", "Volume", level.ToString());
            return rtd;
        }


        /// <summary>
        /// Returns the volume of the hidden offer level of the market.
        /// <para>The level of the offer (where 0 is the best [unhidden] offer)</para>
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <param name="level">The level number</param>
        /// <returns>Market Offer{N} Volume</returns>
        [ExcelFunction(Name = "T4.Market.OfferVolume")]
        public static object Market_OfferVolume(string exchangeId, string contractId, string marketId, int level)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "Offer", "Volume", level.ToString());
            return rtd;
        }

        /// <summary>
        /// Returns the price of the hidden best offer of the market
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <returns>Market BestOffer</returns>
        [ExcelFunction(Name = "T4.Market.BestOffer")]
        public static object Market_BestOffer(string exchangeId, string contractId, string marketId)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "BestOffer", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the price of the hidden offer level of the market.
        /// <para>The level of the offer (where 0 is the best [unhidden] offer)</para>
        /// </summary>
        /// <param name="exchangeId">The exchange (Ex. CME)</param>
        /// <param name="contractId">The contract (Ex. GE)</param> 
        /// <param name="marketId">The market (Ex. GE Z4)</param>
        /// <param name="level">The level number</param>
        /// <returns>Market Offer{N} Price</returns>
        [ExcelFunction(Name = "T4.Market.Offer")]
        public static object Market_Offer(string exchangeId, string contractId, string marketId, int level)
        {
            // This has the same layout as Bid: field, then format, then level.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeId, contractId, marketId, "Offer", mPriceFormat, level.ToString());
            return rtd;
        }

        /// <summary>
        /// Returns the market description
        /// </summary>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param> 
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>Market Description</returns>
        [ExcelFunction(Name = "T4.Market.Description")]
        public static object Market_Description(string exchangeID, string contractID, string marketID)
        {
            // No format slot is sent, so a text field such as the description is one topic no
            // matter what PriceDisplay has set.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeID, contractID, marketID, "Description");
            return rtd;
        }


        /// <summary>
        /// Returns the expiration month for the market
        /// <para>1  January</para>
        /// <para>2  February</para>
        /// <para>3  March</para>
        /// <para>4  April</para>
        /// <para>5  May</para>
        /// <para>6  June</para>
        /// <para>7  July</para>
        /// <para>8  August</para>
        /// <para>9  September</para>
        /// <para>10 October</para>
        /// <para>11 November</para>
        /// <para>12 December</para>
        /// </summary>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param> 
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>Market Expiration Month</returns>
        [ExcelFunction(Name = "T4.Market.ExpiryMonth")] 
        public static object Market_ExpiryMonth(string exchangeID, string contractID, string marketID)
        {
            // The month comes straight from the server with no format slot. The 1 to 12 table in
            // the summary is not enforced here.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeID, contractID, marketID, "ExpiryMonth");
            return rtd;
        }

        /// <summary>
        /// Returns the expiration year for the market
        /// </summary>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param> 
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>Market Expiration Year</returns>
        [ExcelFunction(Name = "T4.Market.ExpiryYear")]
        public static object Market_ExpiryYear(string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Market", exchangeID, contractID, marketID, "ExpiryYear");
            return rtd;
        }
        #endregion

        #region Account RTD Topics

        /// <summary>
        /// Returns the AccountID
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account ID</returns>
        [ExcelFunction(Name = "T4.Account.AccountID")]
        public static object Account_AccountID(string accountNumber)
        {
            // Account topics are the category, then the account number, then the field name, with
            // no price format slot. None of them changes with PriceDisplay.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "AccountID");
            return rtd;
        }

        /// <summary>
        /// Returns the account minimum balance
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account MinBalance</returns>
        [ExcelFunction(Name = "T4.Account.MinBalance")]
        public static object Account_MinBalance(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "MinBalance");
            return rtd;
        }
        
        /// <summary>
        /// Returns the account name
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account Name</returns>
        [ExcelFunction(Name = "T4.Account.Name")]
        public static object Account_Name(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "Name");
            return rtd;
        }

        /// <summary>
        /// Returns the account net equity (balance + margin)
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account NetEquity</returns>
        [ExcelFunction(Name = "T4.Account.NetEquity")]
        public static object Account_NetEquity(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "NetEquity");
            return rtd;
        }

        /// <summary>
        /// Returns the account number
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account Number</returns>
        [ExcelFunction(Name = "T4.Account.Number")]
        public static object Account_Number(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "Number");
            return rtd;
        }

        /// <summary>
        /// Returns the account firm
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account Firm</returns>
        [ExcelFunction(Name = "T4.Account.Firm")]
        public static object Account_Firm(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "Firm");
            return rtd;
        }

        /// <summary>
        /// Returns the account warning summary
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account Warning Summary</returns>
        [ExcelFunction(Name = "T4.Account.WarningSummary")]
        public static object Account_WarningSummary(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "WarningSummary");
            return rtd;
        }

        /// <summary>
        /// Returns the account balance
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account Balance</returns>
        [ExcelFunction(Name = "T4.Account.Balance")]
        public static object Account_Balance(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "Balance");
            return rtd;
        }

        /// <summary>
        /// Returns the account cash
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account Cash</returns>
        [ExcelFunction(Name = "T4.Account.Cash")]
        public static object Account_Cash(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "Cash");
            return rtd;
        }

        /// <summary>
        /// Returns the account margin
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account Margin</returns>
        [ExcelFunction(Name = "T4.Account.Margin")]
        public static object Account_Margin(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "Margin");
            return rtd;
        }

        /// <summary>
        /// Returns the account working delta
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account WorkingDelta</returns>
        [ExcelFunction(Name = "T4.Account.WorkingDelta")]
        public static object Account_WorkingDelta(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "WorkingDelta");
            return rtd;
        }

        /// <summary>
        /// Returns the account filled delta
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account FilledDelta</returns>
        [ExcelFunction(Name = "T4.Account.FilledDelta")]
        public static object Account_FilledDelta(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "FilledDelta");
            return rtd;
        }

        /// <summary>
        /// Returns the account profit and loss
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account PL</returns>
        [ExcelFunction(Name = "T4.Account.PL")]
        public static object Account_PL(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "PL");
            return rtd;
        }

        /// <summary>
        /// Returns the account overnight unrealized profit and loss
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account OvernightUPL</returns>
        [ExcelFunction(Name = "T4.Account.OvernightUPL")]
        public static object Account_OvernightUPL(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "OvernightUPL");
            return rtd;
        }

        /// <summary>
        /// Returns the account realized profit and loss - value of all trades that have not been marked to market (real money)
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account RPL</returns>
        [ExcelFunction(Name = "T4.Account.RPL")]
        public static object Account_RPL(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "RPL");
            return rtd;
        }

        /// <summary>
        /// Returns the account loss limit percent
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account LossLimitPercent</returns>
        [ExcelFunction(Name = "T4.Account.LossLimitPercent")]
        public static object Account_LossLimitPercent(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "LossLimitPercent");
            return rtd;
        }

        /// <summary>
        /// Returns the account loss limit
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account LossLimit</returns>
        [ExcelFunction(Name = "T4.Account.LossLimit")]
        public static object Account_LossLimit(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "LossLimit");
            return rtd;
        }

        /// <summary>
        /// Returns the account warning margin
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account WarningMargin</returns>
        [ExcelFunction(Name = "T4.Account.WarningMargin")]
        public static object Account_WarningMargin(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "WarningMargin");
            return rtd;
        }

        /// <summary>
        /// Returns the account warning profit and loss
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account WarningPL</returns>
        [ExcelFunction(Name = "T4.Account.WarningPL")]
        public static object Account_WarningPL(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "WarningPL");
            return rtd;
        }

        /// <summary>
        /// Returns the account warning loss limit
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account WarningLL</returns>
        [ExcelFunction(Name = "T4.Account.WarningLL")]
        public static object Account_WarningLL(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "WarningLL");
            return rtd;
        }

        /// <summary>
        /// Returns the account warning worst result
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account WarningWorst</returns>
        [ExcelFunction(Name = "T4.Account.WarningWorst")]
        public static object Account_WarningWorst(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "WarningWorst");
            return rtd;
        }

        /// <summary>
        /// Returns the account warning margin threshold
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account WarningThresholdMargin</returns>
        [ExcelFunction(Name = "T4.Account.WarningThresholdMargin")]
        public static object Account_WarningThresholdMargin(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "WarningThresholdMargin");
            return rtd;
        }

        /// <summary>
        /// Returns the account warning profit and loss threshold
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account WarningThresholdPL</returns>
        [ExcelFunction(Name = "T4.Account.WarningThresholdPL")]
        public static object Account_WarningThresholdPL(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "WarningThresholdPL");
            return rtd;
        }

        /// <summary>
        /// Returns the account warning loss limit threshold
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account WarningThresholdLL</returns>
        [ExcelFunction(Name = "T4.Account.WarningThresholdLL")]
        public static object Account_WarningThresholdLL(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "WarningThresholdLL");
            return rtd;
        }

        /// <summary>
        /// Returns the account warning worst result threshold
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account WarningThresholdWorst</returns>
        [ExcelFunction(Name = "T4.Account.WarningThresholdWorst")]
        public static object Account_WarningThresholdWorst(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "WarningThresholdWorst");
            return rtd;
        }

        /// <summary>
        /// Returns the account total working orders
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account TotalWorkingOrders</returns>
        [ExcelFunction(Name = "T4.Account.WorkingOrders")]
        public static object Account_WorkingOrders(string accountNumber)
        {
            // The worksheet name WorkingOrders differs from the topic field TotalWorkingOrders.
            // Renaming either side independently breaks the lookup, because the server is matched
            // on the topic string.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "TotalWorkingOrders");
            return rtd;
        }

        /// <summary>
        /// Returns the account total working quantity
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account TotalWorkingQuantity</returns>
        [ExcelFunction(Name = "T4.Account.WorkingQuantity")]
        public static object Account_WorkingQuantity(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "TotalWorkingQuantity");
            return rtd;
        }

        /// <summary>
        /// Returns the account total number of day buys
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account TotalDayBuys</returns>
        [ExcelFunction(Name = "T4.Account.DayBuys")]
        public static object Account_DayBuys(string accountNumber)
        {
            // The worksheet name is DayBuys, but the topic sent is TotalDayBuys.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "TotalDayBuys");
            return rtd;
        }

        /// <summary>
        /// Returns the account total numnber of day sells
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account TotalDaySells</returns>
        [ExcelFunction(Name = "T4.Account.DaySells")]
        public static object Account_DaySells(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "TotalDaySells");
            return rtd;
        }

        /// <summary>
        /// Returns the account mode
        /// <para>Demo</para>
        /// <para>Sim</para>
        /// <para>Real</para> 
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account Mode</returns>
        [ExcelFunction(Name = "T4.Account.Mode")]
        public static object Account_Mode(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "Mode");
            return rtd;
        }

        /// <summary>
        /// Returns the account maximum position
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account MaxPosition</returns>
        [ExcelFunction(Name = "T4.Account.MaxPosition")]
        public static object Account_MaxPosition(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "MaxPosition");
            return rtd;
        }

        /// <summary>
        /// Returns the account premium
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account Premium</returns>
        [ExcelFunction(Name = "T4.Account.Premium")]
        public static object Account_Premium(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "Premium");
            return rtd;
        }


        /// <summary>
        /// Returns the account settlement profit and loss
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account SettlementPL</returns>
        [ExcelFunction(Name = "T4.Account.SettlementPL")]
        public static object Account_SettlementPL(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "SettlementPL");
            return rtd;
        }

        /// <summary>
        /// Returns the account status
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account Status</returns>
        [ExcelFunction(Name = "T4.Account.Status")]
        public static object Account_Status(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "Status");
            return rtd;
        }

        /// <summary>
        /// Returns the account profit and loss percent
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account PLPercent</returns>
        [ExcelFunction(Name = "T4.Account.PLPercent")]
        public static object Account_PLPercent(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "PLPercent");
            return rtd;
        }

        /// <summary>
        /// Returns the account fees and comissions
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account FeesAndCommissions</returns>
        [ExcelFunction(Name = "T4.Account.FeesAndCommissions")]
        public static object Account_FeesAndCommissions(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "FeesAndCommissions");
            return rtd;
        }

        /// <summary>
        /// Returns the account net settlement profit and loss
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account NetSettlementPL</returns>
        [ExcelFunction(Name = "T4.Account.NetSettlementPL")]
        public static object Account_NetSettlementPL(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "NetSettlementPL");
            return rtd;
        }

        /// <summary>
        /// Returns the account net profit and loss
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account NetPL</returns>
        [ExcelFunction(Name = "T4.Account.NetPL")]
        public static object Account_NetPL(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "NetPL");
            return rtd;
        }

        /// <summary>
        /// Returns the account day profit and loss
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account DayPL</returns>
        [ExcelFunction(Name = "T4.Account.DayPL")]
        public static object Account_DayPL(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "DayPL");
            return rtd;
        }

        /// <summary>
        /// Returns the account net liquidation
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account NetLiq</returns>
        [ExcelFunction(Name = "T4.Account.NetLiq")]
        public static object Account_NetLiq(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "NetLiq");
            return rtd;
        }

        /// <summary>
        /// Returns the account imported net equity for this time
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account ImportedNetLiq</returns>
        [ExcelFunction(Name = "T4.Account.ImportedNetLiq")]
        public static object Account_ImportedNetLiq(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "ImportedNetLiq");
            return rtd;
        }

        /// <summary>
        /// Returns the account imported net equity date
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account ImportedNetLiqDate</returns>
        [ExcelFunction(Name = "T4.Account.ImportedNetLiqDate")]
        public static object Account_ImportedNetLiqDate(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "ImportedNetLiqDate");
            return rtd;
        }

        /// <summary>
        /// Returns the account imported net equity for the previous date
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account PrevImportedNetLiq</returns>
        [ExcelFunction(Name = "T4.Account.PrevImportedNetLiq")]
        public static object Account_PrevImportedNetLiq(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "PrevImportedNetLiq");
            return rtd;
        }

        /// <summary>
        /// Returns the account imported net equity previous date
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account PrevImportedNetLiqDate</returns>
        [ExcelFunction(Name = "T4.Account.PrevImportedNetLiqDate")]
        public static object Account_PrevImportedNetLiqDate(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "PrevImportedNetLiqDate");
            return rtd;
        }

        /// <summary>
        /// Returns the account net equity for the day settlement
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account NetEquitySettle</returns>
        [ExcelFunction(Name = "T4.Account.NetEquitySettle")]
        public static object Account_NetEquitySettle(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "NetEquitySettle");
            return rtd;
        }

        /// <summary>
        /// Returns the account net equity for the mid point
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account NetEquityMidPoint</returns>
        [ExcelFunction(Name = "T4.Account.NetEquityMidPoint")]
        public static object Account_NetEquityMidPoint(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "NetEquityMidPoint");
            return rtd;
        }

        /// <summary>
        /// Returns the account net equity for the theoreteical
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account NetEquityTheo</returns>
        [ExcelFunction(Name = "T4.Account.NetEquityTheo")]
        public static object Account_NetEquityTheo(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "NetEquityTheo");
            return rtd;
        }

        /// <summary>
        /// Returns the account UPL of the previous day settlement to the current held settlement
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account UPLPrevDaySettleToHeldSettle</returns>
        [ExcelFunction(Name = "T4.Account.UPLPrevDaySettleToHeldSettle")]
        public static object Account_UPLPrevDaySettleToHeldSettle(string accountNumber)
        {
            // The topic field is "UPLPrevDayHeldSettleSettle", the same string that
            // Position_UPLPrevDayHeldSettleSettle sends. It is not the function's own name.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "UPLPrevDayHeldSettleSettle");
            return rtd;
        }

        /// <summary>
        /// Returns the account total unrealized profit and loss
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account UPLTotal</returns>
        [ExcelFunction(Name = "T4.Account.UPL")]
        public static object Account_UPL(string accountNumber)
        {
            // The topic field is "UPL", while the documented return name is UPLTotal. The server
            // is matched on "UPL".
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "UPL");
            return rtd;
        }

        /// <summary>
        /// Returns the account UPL of the current day held settlement to trade
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account UPLCurDayHeldSettle</returns>
        [ExcelFunction(Name = "T4.Account.UPLCurDayHeldSettle")]
        public static object Account_UPLCurDayHeldSettle(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "UPLCurDayHeldSettle");
            return rtd;
        }

        /// <summary>
        /// Returns the account UPL settlement total
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account UPLTotalSettle</returns>
        [ExcelFunction(Name = "T4.Account.UPLSettle")]
        public static object Account_UPLSettle(string accountNumber)
        {
            // The worksheet name is UPLSettle, but the topic field is UPLTotalSettle. The mid
            // price and theo totals below follow the same pattern.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "UPLTotalSettle");
            return rtd;
        }

        /// <summary>
        /// Returns the account UPL of the previous day mid point
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account UPLPrevDayMidPrice</returns>
        [ExcelFunction(Name = "T4.Account.UPLPrevDayMidPrice")]
        public static object Account_UPLPrevDayMidPrice(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "UPLPrevDayMidPrice");
            return rtd;
        }

        /// <summary>
        /// Returns the account UPL of the current day mid point
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account UPLCurDayMidPrice</returns>
        [ExcelFunction(Name = "T4.Account.UPLCurDayMidPrice")]
        public static object Account_UPLCurDayMidPrice(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "UPLCurDayMidPrice");
            return rtd;
        }

        /// <summary>
        /// Returns the account UPL midpoint total
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account UPLTotalMidPrice</returns>
        [ExcelFunction(Name = "T4.Account.UPLMidPrice")]
        public static object Account_UPLMidPrice(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "UPLTotalMidPrice");
            return rtd;
        }

        /// <summary>
        /// Returns the account UPL of the previous day theoretical
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account UPLPrevDayTheo</returns>
        [ExcelFunction(Name = "T4.Account.UPLPrevDayTheo")]
        public static object Account_UPLPrevDayTheo(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "UPLPrevDayTheo");
            return rtd;
        }

        /// <summary>
        /// Returns the account UPL of the current day theoretical
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account UPLCurDayTheo</returns>
        [ExcelFunction(Name = "T4.Account.UPLCurDayTheo")]
        public static object Account_UPLCurDayTheo(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "UPLCurDayTheo");
            return rtd;
        }

        /// <summary>
        /// Returns the account UPL theoretical total
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account UPLTotalTheo</returns>
        [ExcelFunction(Name = "T4.Account.UPLTheo")]
        public static object Account_UPLTheo(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "UPLTotalTheo");
            return rtd;
        }

        /// <summary>
        /// Returns the account notifications
        /// </summary>
        /// <param name="accountNumber">The account number</param>
        /// <returns>Account Notifications</returns>
        [ExcelFunction(Name = "T4.Account.Notifications")]
        public static object Account_Notifications(string accountNumber)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Account", accountNumber, "Notifications");
            return rtd;
        }

        #endregion

        #region Position RTD Topics

        /// <summary>
        /// Returns the position average open price
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>AverageOpenPrice</returns>
        [ExcelFunction(Name = "T4.Position.AverageOpenPrice")]
        public static object Position_AverageOpenPrice(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            // Position topics carry the account, exchange, contract and market in slots two to
            // five, then the field name. Price-valued fields add mPriceFormat last.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "AverageOpenPrice", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the position Total Buys
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>Buys</returns>
        [ExcelFunction(Name = "T4.Position.Buys")]
        public static object Position_Buys(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            // Buys is a count, so no format slot is sent and the value does not change with
            // PriceDisplay.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "Buys");
            return rtd;
        }

        /// <summary>
        /// Returns the position Total Sells
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>Sells</returns>
        [ExcelFunction(Name = "T4.Position.Sells")]
        public static object Position_Sells(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "Sells");
            return rtd;
        }

        /// <summary>
        /// Returns the position Day Buys
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>DayBuys</returns>
        [ExcelFunction(Name = "T4.Position.DayBuys")]
        public static object Position_DayBuys(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DayBuys");
            return rtd;
        }


        /// <summary>
        /// Returns the position Day Sells
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>DaySells</returns>
        [ExcelFunction(Name = "T4.Position.DaySells")]
        public static object Position_DaySells(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DaySells");
            return rtd;
        }

        /// <summary>
        /// Returns the position Working Buys
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>WorkingBuys</returns>
        [ExcelFunction(Name = "T4.Position.WorkingBuys")]
        public static object Position_WorkingBuys(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "WorkingBuys");
            return rtd;
        }

        /// <summary>
        /// Returns the position Working Sells
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>WorkingSells</returns>
        [ExcelFunction(Name = "T4.Position.WorkingSells")]
        public static object Position_WorkingSells(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "WorkingSells");
            return rtd;
        }

        /// <summary>
        /// Returns the position Unrealized Profit and Loss
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>UPL</returns>
        [ExcelFunction(Name = "T4.Position.UPL")]
        public static object Position_UPL(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "UPL");
            return rtd;
        }

        /// <summary>
        /// Returns the position Realized Profit and Loss
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>RPL</returns>
        [ExcelFunction(Name = "T4.Position.RPL")]
        public static object Position_RPL(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "RPL");
            return rtd;
        }

        /// <summary>
        /// Returns the position Unrealized Profit and Loss Trade
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>UPLTrade</returns>
        [ExcelFunction(Name = "T4.Position.UPLTrade")]
        public static object Position_UPLTrade(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "UPLTrade");
            return rtd;
        }

        /// <summary>
        /// Returns the position Overnight Unrealized Profit and Loss
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>OvernightUPL</returns>
        [ExcelFunction(Name = "T4.Position.OvernightUPL")]
        public static object Position_OvernightUPL(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "OvernightUPL");
            return rtd;
        }

        /// <summary>
        /// Returns the position Total Buy Fill Price
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>BuyFillPriceTotal</returns>
        [ExcelFunction(Name = "T4.Position.BuyFillPriceTotal")]
        public static object Position_BuyFillPrice(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            // The worksheet name BuyFillPriceTotal maps to the topic field TotalBuyFillPrice. The
            // method name Position_BuyFillPrice also differs from both.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "TotalBuyFillPrice", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the position Total Sell Fill Price
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>SellFillPriceTotal</returns>
        [ExcelFunction(Name = "T4.Position.SellFillPriceTotal")]
        public static object Position_SellFillPrice(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "TotalSellFillPrice", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the position Day Buy Fill Price
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>BuyFillPriceDayTotal</returns>
        [ExcelFunction(Name = "T4.Position.BuyFillPriceDayTotal")]
        public static object Position_DayBuyFillPrice(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DayTotalBuyFillPrice", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the position Day Sell Fill Price
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>SellFillPriceDayTotal</returns>
        [ExcelFunction(Name = "T4.Position.SellFillPriceDayTotal")]
        public static object Position_DaySellFillPrice(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DayTotalSellFillPrice", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the position Open Price Total
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>OpenPriceTotal</returns>
        [ExcelFunction(Name = "T4.Position.OpenPriceTotal")]
        public static object Position_OpenPrice(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            // The worksheet name OpenPriceTotal maps to the topic field TotalOpenPrice. This one
            // is price-valued, so the format is added.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "TotalOpenPrice", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the position Open Volume Total
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>OpenVolumeTotal</returns>
        [ExcelFunction(Name = "T4.Position.OpenVolume")]
        public static object Position_OpenVolume(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            // Volume is sent with no format slot, unlike TotalOpenPrice above.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "TotalOpenVolume");
            return rtd;
        }

        /// <summary>
        /// Returns the position Overnight Price Total
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>OvernightPriceTotal</returns>
        [ExcelFunction(Name = "T4.Position.OvernightPriceTotal")]
        public static object Position_OvernightPrice(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "TotalOvernightPrice", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the position Overnight Position
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>OvernightPosition</returns>
        [ExcelFunction(Name = "T4.Position.OvernightPosition")]
        public static object Position_OvernightPosition(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "OvernightPosition");
            return rtd;
        }

        /// <summary>
        /// Returns the position Margin
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>Margin</returns>
        [ExcelFunction(Name = "T4.Position.Margin")]
        public static object Position_Margin(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "Margin");
            return rtd;
        }

        /// <summary>
        /// Returns the position Previous Margin
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>PrevMargin</returns>
        [ExcelFunction(Name = "T4.Position.PrevMargin")]
        public static object Position_PrevMargin(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "PrevMargin");
            return rtd;
        }

        /// <summary>
        /// Returns the position Market Position
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>MP</returns>
        [ExcelFunction(Name = "T4.Position.MP")]
        public static object Position_MP(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "MP");
            return rtd;
        }

        /// <summary>
        /// Returns the position Premium
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>Premium</returns>
        [ExcelFunction(Name = "T4.Position.Premium")]
        public static object Position_Premium(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "Premium");
            return rtd;
        }

        /// <summary>
        /// Returns the position Net
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>Net</returns>
        [ExcelFunction(Name = "T4.Position.Net")]
        public static object Position_Net(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "Net");
            return rtd;
        }

        /// <summary>
        /// Returns the position DayNet
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>DayNet</returns>
        [ExcelFunction(Name = "T4.Position.DayNet")]
        public static object Position_DayNet(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DayNet");
            return rtd;
        }

        /// <summary>
        /// Returns the position PrevNet
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>PrevNet</returns>
        [ExcelFunction(Name = "T4.Position.PrevNet")]
        public static object Position_PrevNet(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "PrevNet");
            return rtd;
        }

        /// <summary>
        /// Returns the position Worst
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>Worst</returns>
        [ExcelFunction(Name = "T4.Position.Worst")]
        public static object Position_Worst(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "Worst");
            return rtd;
        }

        /// <summary>
        /// Returns the position Profit and Loss
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>PL</returns>
        [ExcelFunction(Name = "T4.Position.PL")]
        public static object Position_PL(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "PL");
            return rtd;
        }

        /// <summary>
        /// Returns the position Profit and Loss  Trade
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>PLTrade</returns>
        [ExcelFunction(Name = "T4.Position.PLTrade")]
        public static object Position_PLTrade(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "PLTrade");
            return rtd;
        }

        /// <summary>
        /// Returns the position Day Profit and Loss
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>DayPL</returns>
        [ExcelFunction(Name = "T4.Position.DayPL")]
        public static object Position_DayPL(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DayPL");
            return rtd;
        }

        /// <summary>
        /// Returns the position Day Profit and Loss Trade
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>DayPLTrade</returns>
        [ExcelFunction(Name = "T4.Position.DayPLTrade")]
        public static object Position_DayPLTrade(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DayPLTrade");
            return rtd;
        }

        /// <summary>
        /// Returns the position Unrealized Profit and Loss USD
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>UPLUSD</returns>
        [ExcelFunction(Name = "T4.Position.UPLUSD")]
        public static object Position_UPLUSD(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "UPLUSD");
            return rtd;
        }

        /// <summary>
        /// Returns the position Unrealized Profit and Loss Total USD
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>UPLTUSD</returns>
        [ExcelFunction(Name = "T4.Position.UPLTUSD")]
        public static object Position_UPLTUSD(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "UPLTUSD");
            return rtd;
        }

        /// <summary>
        /// Returns the position Day Realized Profit and Loss
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>DayRPL</returns>
        [ExcelFunction(Name = "T4.Position.DayRPL")]
        public static object Position_DayRPL(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DayRPL");
            return rtd;
        }

        /// <summary>
        /// Returns the position Day Realized Profit and Loss USD
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>DayRPLUSD</returns>
        [ExcelFunction(Name = "T4.Position.DayRPLUSD")]
        public static object Position_DayRPLUSD(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DayRPLUSD");
            return rtd;
        }

        /// <summary>
        /// Returns the position Day Unrealized Profit and Loss
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>DayUPL</returns>
        [ExcelFunction(Name = "T4.Position.DayUPL")]
        public static object Position_DayUPL(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DayUPL");
            return rtd;
        }

        /// <summary>
        /// Returns the position Day Unrealized Profit and Loss USD
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>DayUPLUSD</returns>
        [ExcelFunction(Name = "T4.Position.DayUPLUSD")]
        public static object Position_DayUPLUSD(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DayUPLUSD");
            return rtd;
        }

        /// <summary>
        /// Returns the position Day Unrealized Profit and Loss Trade
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>DayUPLTrade</returns>
        [ExcelFunction(Name = "T4.Position.DayUPLTrade")]
        public static object Position_DayUPLTrade(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DayUPLTrade");
            return rtd;
        }

        /// <summary>
        /// Returns the position Day Unrealized Profit and Loss Total USD
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>DayUPLTUSD</returns>
        [ExcelFunction(Name = "T4.Position.DayUPLTUSD")]
        public static object Position_DayUPLTUSD(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DayUPLTUSD");
            return rtd;
        }

        /// <summary>
        /// Returns the position UPL Previous Day Settle to Held Settle
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>UPLPrevDayHeldSettleSettle</returns>
        [ExcelFunction(Name = "T4.Position.UPLPrevDayHeldSettleSettle")]
        public static object Position_UPLPrevDayHeldSettleSettle(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            // This topic string matches the one used by the account-level
            // UPLPrevDaySettleToHeldSettle function.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "UPLPrevDayHeldSettleSettle");
            return rtd;
        }

        /// <summary>
        /// Returns the position Unrealized Profit and Loss Current Day Held Settle
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>UPLCurDayHeldSettle</returns>
        [ExcelFunction(Name = "T4.Position.UPLCurDayHeldSettle")]
        public static object Position_UPLCurDayHeldSettle(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "UPLCurDayHeldSettle");
            return rtd;
        }

        /// <summary>
        /// Returns the position Unrealized Profit and Loss Total Settle
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>UPLTotalSettle</returns>
        [ExcelFunction(Name = "T4.Position.UPLSettle")]
        public static object Position_UPLSettle(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "UPLTotalSettle");
            return rtd;
        }

        /// <summary>
        /// Returns the position UPL Previous Day Mid Price
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>UPLPrevDayMidPrice</returns>
        [ExcelFunction(Name = "T4.Position.UPLPrevDayMidPrice")]
        public static object Position_UPLPrevDayMidPrice(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            // Of the mid price and theo profit and loss fields, only the mid price ones send the
            // price format. A cell for the same field is a different topic after each PriceDisplay
            // change.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "UPLPrevDayMidPrice", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the position Unrealized Profit and Loss Current Day Mid Price
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>UPLCurDayMidPrice</returns>
        [ExcelFunction(Name = "T4.Position.UPLCurDayMidPrice")]
        public static object Position_UPLCurDayMidPrice(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "UPLCurDayMidPrice", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the position Unrealized Profit and Loss Total Mid Price
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>UPLTotalMidPrice</returns>
        [ExcelFunction(Name = "T4.Position.UPLMidPrice")]
        public static object Position_UPLMidPrice(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "UPLTotalMidPrice", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the position UPL Previous Day Theo
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>UPLPrevDayTheo</returns>
        [ExcelFunction(Name = "T4.Position.UPLPrevDayTheo")]
        public static object Position_UPLPrevDayTheo(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            // No format slot is sent here, unlike the mid price fields just above.
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "UPLPrevDayTheo");
            return rtd;
        }

        /// <summary>
        /// Returns the position Unrealized Profit and Loss Current Day Theo
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>UPLCurDayTheo</returns>
        [ExcelFunction(Name = "T4.Position.UPLCurDayTheo")]
        public static object Position_UPLCurDayTheo(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "UPLCurDayTheo");
            return rtd;
        }

        /// <summary>
        /// Returns the position Unrealized Profit and Loss Total Theo
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>UPLTotalTheo</returns>
        [ExcelFunction(Name = "T4.Position.UPLTheo")]
        public static object Position_UPLTheo(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "UPLTotalTheo");
            return rtd;
        }

        /// <summary>
        /// Returns the position Fees and Commissions
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>FeesAndCommissions</returns>
        [ExcelFunction(Name = "T4.Position.FeesAndCommissions")]
        public static object Position_FeesAndCommissions(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "FeesAndCommissions");
            return rtd;
        }

        /// <summary>
        /// Returns the position TradeDate
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>TradeDate</returns>
        [ExcelFunction(Name = "T4.Position.TradeDate")]
        public static object Position_TradeDate(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "TradeDate");
            return rtd;
        }

        /// <summary>
        /// Returns the position Average Long Price
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>AverageLongPrice</returns>
        [ExcelFunction(Name = "T4.Position.AverageLongPrice")]
        public static object Position_AverageLongPrice(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "AverageLongPrice", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the position Average Short Price
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>AverageShortPrice</returns>
        [ExcelFunction(Name = "T4.Position.AverageShortPrice")]
        public static object Position_AverageShortPrice(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "AverageShortPrice", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the position Day Average Long Price
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>DayAverageLongPrice</returns>
        [ExcelFunction(Name = "T4.Position.DayAverageLongPrice")]
        public static object Position_DayAverageLongPrice(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DayAverageLongPrice", mPriceFormat);
            return rtd;
        }

        /// <summary>
        /// Returns the position Day Average Short Price
        /// </summary>
        /// <param name="accountNumber">The account (Ex.1234567) </param>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="marketID">The market (Ex. GE Z4)</param>
        /// <returns>DayAverageShortPrice</returns>
        [ExcelFunction(Name = "T4.Position.DayAverageShortPrice")]
        public static object Position_DayAverageShortPrice(string accountNumber, string exchangeID, string contractID, string marketID)
        {
            object rtd = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "Position", accountNumber, exchangeID, contractID, marketID, "DayAverageShortPrice", mPriceFormat);
            return rtd;
        }

        #endregion
        #region TT_XLTable
        /// <summary>
        /// Simple list of exchanges IDs and descriptions
        /// </summary>
        /// <returns>Exchanges</returns>
        [ExcelFunction(Name = "T4.ExchangeList")]
        public static object ExchangeList()
        {
            // Until the server has data, this result is not a JSON list, so the deserialisation
            // below throws and the catch returns the waiting text. When the RTD topic later
            // updates, Excel calls this function again and the table replaces the text.
            object result = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "ExchangeList");
            try
            {
                // This empty list is replaced straight away by the deserialised one. If the JSON
                // is the literal null, the variable becomes null and the Count access throws into
                // the catch.
                var exchange = new List<ExchangeInfo>();
                exchange = Newtonsoft.Json.JsonConvert.DeserializeObject<List<ExchangeInfo>>(result.ToString());
                // One extra row holds the header. For example, 3 exchanges give a 4 by 2 array,
                // and an empty JSON list gives just the 1 by 2 header row.
                object[,] exchangeresult = new object[exchange.Count + 1, 2];
                exchangeresult[0, 0] = "ExchangeID";
                exchangeresult[0, 1] = "Description";

                int count = 1;
                // Rows are sorted by ExchangeID with the default string comparer, so the order
                // does not depend on the order the server sent them in. The count starts at 1 so
                // that row 0 stays the header.
                foreach (var item in exchange.OrderBy(x => x.ExchangeID))
                {
                    exchangeresult[count, 0] = item.ExchangeID;
                    exchangeresult[count, 1] = item.Description;
                    count++;
                }

                return exchangeresult;
            }
            catch (Exception)
            {
                // Any failure reaches here, including a null RTD result whose ToString call throws
                // and any bad JSON. A real error is therefore shown the same way as data that has
                // not arrived yet.
                return "Awaiting Exchange List";
            }
        }
        /// <summary>
        /// Simple list of contract IDs and descriptions
        /// </summary>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <returns>Contracts</returns>
        [ExcelFunction(Name = "T4.ContractList")]
        public static object ContractList(string exchangeID)
        {
            // The exchange ID is part of the topic, so each exchange asked for is its own
            // subscription and its own cached list on the server.
            object result = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "ContractList", exchangeID);
            try
            {
                var contract = new List<ContractInfo>();
                contract = Newtonsoft.Json.JsonConvert.DeserializeObject<List<ContractInfo>>(result.ToString());
                object[,] exchangeresult = new object[contract.Count + 1, 2];
                exchangeresult[0, 0] = "ContractID";
                exchangeresult[0, 1] = "Description";

                int count = 1;
                // Sorted by ContractID in the same way as the exchange list.
                foreach (var item in contract.OrderBy(x => x.ContractID))
                {
                    exchangeresult[count, 0] = item.ContractID;
                    exchangeresult[count, 1] = item.Description;
                    count++;
                }

                return exchangeresult;
            }
            catch (Exception)
            {
                // The exchange is echoed in the message so that a cell stuck waiting shows which
                // request it belongs to. A null exchangeID joins as empty text.
                return "Awaiting Contract List  Exchange: " + exchangeID;
            }
        }
        /// <summary>
        /// Simple list of market IDs (like GE Z4) and descriptions
        /// </summary>
        /// <param name="exchangeID">The exchange (Ex. CME)</param>
        /// <param name="contractID">The contract (Ex. GE)</param>
        /// <param name="strategyType">
        /// One of the T4.NET StrategyType values
        /// <para>None</para>
        /// <para>Spread</para>
        /// <para>Crack</para>
        /// <para>Crush</para>
        /// <para>Quantity</para>
        /// <para>Ratio</para>
        /// <para>Triangular</para>
        /// <para>Pack</para>
        /// <para>Bundle</para>
        /// </param>
        /// <returns>Markets</returns>
        [ExcelFunction(Name = "T4.MarketList")]
        public static object MarketList(string exchangeID, string contractID, string strategyType)
        {
            // The exchange, contract and strategy type all form the topic. A null or unmatched
            // strategyType is sent as given, because no check is made here.
            object result = XlCall.RTD("T4RTDExcelDNA.RtdServer", null, "MarketList", exchangeID, contractID, strategyType);
            try
            {
                var market = new List<MarketInfo>();
                market = Newtonsoft.Json.JsonConvert.DeserializeObject<List<MarketInfo>>(result.ToString());
                // The array is sized as market count plus one header row, in the same way as the
                // exchange list.
                object[,] exchangeresult = new object[market.Count + 1, 2];
                exchangeresult[0, 0] = "MarketID";
                exchangeresult[0, 1] = "Description";

                int count = 1;
                // Unlike the exchange and contract lists, the markets are not sorted, so rows keep
                // the order of the server's JSON.
                foreach (var item in market)
                {
                    exchangeresult[count, 0] = item.MarketID;
                    exchangeresult[count, 1] = item.Description;
                    count++;
                }

                return exchangeresult;
            }
            catch (Exception)
            {
                // All three inputs are echoed so that a waiting cell can be traced to its exact
                // topic. A null input is shown as empty text.
                return $"Awaiting Market List  Exchange: {exchangeID}  Contract: {contractID}  StrategyType: {strategyType}";
            }
        }
        #endregion
    }
}
