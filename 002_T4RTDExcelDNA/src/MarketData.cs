/*
 * Routes real-time market messages from an RtdServer to per-market objects, and turns catalog
 * replies into JSON for Excel RTD topics. TryAddTopic registers market topics and exchange,
 * contract and market list topics, and sends the matching request when connected; TryRemoveTopic
 * undoes that registration. Message dispatches server messages by type. Detail and ident messages
 * find or create a Market and index it by ident and market ID, while depth, settlement and
 * high/low messages reach only markets already indexed. List replies are serialized with Json.NET
 * into the waiting topics, and ConnectionVerified re-sends every active list request.
 */
using ExcelDna.Integration;
using ExcelDna.Integration.Rtd;
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX;
using static T4RTDExcelDNA.MarketData;
using ExchangeID = System.String;
using ContractID = System.String;
using MarketID = System.String;
using static System.Net.Mime.MediaTypeNames;
using System.Xml.Linq;
using DALLEDEX.Messages;

/////////////////////////////////////////////////////////////////////////////////////////////////////
//
// MarketData.cs - This is the traders wire service.  Market Attributes remain cached on the server as 
// aggregates are computed.  Updates to market attributes are sent to connected clients. 
//
/////////////////////////////////////////////////////////////////////////////////////////////////////
namespace T4RTDExcelDNA
{
    //**************************************************************************************************
    //
    // MarketData Class
    //   This is the entry point for real-time market updates.  Create one of these and attach all events
    //   you want to process.  
    //
    class MarketData : IDisposable
    {
        /// <summary>
        /// The server connection this object subscribes to in the constructor and unsubscribes from
        /// in Dispose. All outgoing requests go through it, and the request paths check its
        /// IsConnected before sending.
        /// </summary>
        private RtdServer moRTDServer = null;

        // Topics and Markets require a Tuple<ExchangeID, ContractID, MarketID> as a unique topic/market key for lookup.

        Dictionary<int, TopicMarket> moTopicsByID = new Dictionary<int, TopicMarket>();

        /// <summary>
        /// Tuple overrides Equals and GetHashCode by value, so a freshly built
        /// Tuple.Create(exchange, contract, market) finds the stored entry. The string parts
        /// compare case-sensitively, so "abc" and "ABC" are different markets. Entries are added
        /// only by TryAddMarket. The moTopicsByID map above links an Excel topic ID to its market
        /// topic, which lets TryRemoveTopic find the market from the ID alone.
        /// </summary>
        ConcurrentDictionary<Tuple<ExchangeID, ContractID, MarketID>, Market> moMarkets = new();

        // These dictionaries allow quicker access to individual markets when we don't yet know ExcID and ContractID
        ConcurrentDictionary<int, Market> moT4DefinedMarketsByIdent = new();
        /// <summary>
        /// Both the ident index and the ID index are filled only by the details, details2 and ident
        /// handlers. Depth, settlement and high/low messages look the market up here, ident first,
        /// and are dropped if neither index has it. An ident of zero or less is never stored as a
        /// key.
        /// </summary>
        ConcurrentDictionary<MarketID, Market> moT4DefinedMarketsByID = new();

        // Currently, RTDClient requests one exchange list and that covers all exhanges we are likely to see.  

        TopicExchangeList moExchangeListTopic = null;

        // Currently, RTDClient requests one contract list and that covers all contracts we are likely to see.  
        TopicContractList moContractListAllTopic = null;
        // The full list's contracts by exchange: the front-end answers "%" with one list an exchange.
        Dictionary<ExchangeID, List<ContractInfo>> moContractListAll = new Dictionary<ExchangeID, List<ContractInfo>>();

        // Save all Contract List topics in response to requests
        Dictionary<ExchangeID, TopicContractList> moContractListTopics = new Dictionary<ExchangeID, TopicContractList>();
        /// <summary>
        /// Reverse index of moContractListTopics by Excel topic ID, so TryRemoveTopic can recover
        /// the exchange key from the topic ID alone. TryAddTopic writes both maps together and
        /// TryRemoveTopic removes from both.
        /// </summary>
        Dictionary<int, TopicContractList> moContractListTopicsByTopicID = new Dictionary<int, TopicContractList>();

        // Save all Market List topics 
        Dictionary<Tuple<ExchangeID, ContractID, StrategyType>, TopicMarketList> moMarketListTopics = new Dictionary<Tuple<ExchangeID, ContractID, StrategyType>, TopicMarketList>();
        /// <summary>
        /// Same pairing for market lists, keyed by exchange, contract and strategy type. Because
        /// the Tuple key compares by value, the handlers can rebuild it from message fields.
        /// </summary>
        Dictionary<int, TopicMarketList> moMarketListTopicsByTopicID = new Dictionary<int, TopicMarketList>();

        ////////////////////////////////////////////////////////////////////
        //
        // MarketData Constructor
        //
        internal MarketData(RtdServer rtdserver) : base()
        {
            // These subscriptions let ConnectionVerified replay list requests after a reconnect;
            // Dispose detaches both handlers.
            moRTDServer = rtdserver;
            moRTDServer.ConnectionVerified += moRTDServer_ConnectionVerified;
            moRTDServer.Disconnected += moRTDServer_Disconnected;
        }

        /// <summary>
        /// OnTopicUpdate passes each market's event through unchanged, so the event is raised with
        /// the originating Market as sender.
        /// </summary>
        public event EventHandler<TopicUpdateEventArgs> TopicUpdate = null;

        public RtdServer RTDServer
        {
            get { return moRTDServer; }
        }


        /// <summary>
        /// Looks up by market ID alone, which works only after a details, details2 or ident message
        /// has indexed the market. A market created only from a topic request is not in this index.
        /// </summary>
        internal bool TryGetT4Market(MarketID marketid, out Market market)
        {
            return moT4DefinedMarketsByID.TryGetValue(marketid, out market);
        }


        /// <summary>
        /// Needs all three IDs to match exactly; any difference in case or spacing misses the
        /// entry.
        /// </summary>
        internal bool TryGetMarket(ExchangeID exchangeid, ContractID contractid, MarketID marketid, out Market market)
        {
            Tuple<ExchangeID, ContractID, MarketID> tuple = Tuple.Create(exchangeid, contractid, marketid);

            return moMarkets.TryGetValue(tuple, out market);
        }


        // This function only adds markets.  Market topics are added in Market.AddTopic() 
        private bool TryAddMarket(ExchangeID exchangeid, ContractID contractid, MarketID marketid, out Market market)
        {
            bool bAdded = false;
            market = null;

            // Blank or whitespace IDs create no market: market stays null and false is returned,
            // so callers using the TryGet-or-TryAdd pattern skip the message or topic. Example:
            // exchange "E", contract "" and market "M" create nothing.
            if (!string.IsNullOrWhiteSpace(exchangeid) && !string.IsNullOrWhiteSpace(contractid) && !string.IsNullOrWhiteSpace(marketid))
            {
                Tuple<ExchangeID, ContractID, MarketID> tuple = Tuple.Create(exchangeid, contractid, marketid);

                // Always remove an existing market and create a new one - it may have different settlement levels, trading status, etc.
                Market oldmarket;
                // Removing first detaches any old market's TopicUpdate handler, so a replaced
                // market no longer forwards updates. The new market is wired to OnTopicUpdate
                // before it is stored, so its updates are forwarded as soon as other code can find
                // it.
                TryRemoveMarket(tuple, out oldmarket);

                market = new Market(moRTDServer, exchangeid, contractid, marketid);
                market.TopicUpdate += OnTopicUpdate;
                moMarkets[tuple] = market;

                bAdded = true;
            }

            return bAdded;
        }

        /// <summary>
        /// Returns false with a null market when the tuple is null or absent. On success the
        /// removed market has already been detached from TopicUpdate.
        /// </summary>
        private bool TryRemoveMarket(Tuple<ExchangeID, ContractID, MarketID> tuple, out Market market)
        {
            if (tuple != null && moMarkets.TryRemove(tuple, out market))
            {
                market.TopicUpdate -= OnTopicUpdate;
                return true;
            }
            else
            {
                market = null;
                return false;
            }
        }

        //
        // Handle client requests for high-level catalog/reference data

        private void OnExchangeSelectionChanged(string exchangeID)
        {
            MsgRTDContractListRequest message = new MsgRTDContractListRequest(exchangeID);

            moRTDServer.SendMessage(message);
        }

        private void OnContractSelectionChanged(string exchangeID, string contractID, StrategyType strategyType)
        {
            MsgRTDMarketListRequest message = new MsgRTDMarketListRequest(exchangeID, contractID, strategyType);

            moRTDServer.SendMessage(message);
        }

        private void moRTDServer_Disconnected(string reason)
        {
        }

        private void moRTDServer_ConnectionVerified(object sender, EventArgs e)
        {
            // Replays requests after a (re)connection. If an exchange list topic exists, both the
            // exchange list and the "%" all-contracts list are re-requested. The full contract
            // list topic triggers "%" on its own only when there is no exchange list topic.
            // Per-exchange contract lists and market lists are then re-requested, one message per
            // registered topic, and the replies arrive through Message.
            if (moExchangeListTopic != null) //  We had the exchange list active earlier
            {
                if (moRTDServer.IsConnected)
                {
                    // Re-obtain the exchange list
                    MsgRTDExchangeListRequest message1 = new MsgRTDExchangeListRequest();
                    moRTDServer.SendMessage(message1);

                    // Re-obtain all contracts for all exchanges
                    MsgRTDContractListRequest message2 = new MsgRTDContractListRequest("%");
                    moRTDServer.SendMessage(message2);
                }
            }
            else if (moContractListAllTopic != null && moRTDServer.IsConnected) // We had the full contract list active earlier
            {
                moRTDServer.SendMessage(new MsgRTDContractListRequest("%"));
            }

            if (moRTDServer.IsConnected) // We had contract lists active earlier
            {
                // Re-obtain contract lists
                foreach (TopicContractList topic in moContractListTopics.Values)
                {
                    // One request per exchange, since moContractListTopics holds at most one topic
                    // per ExchangeID.
                    MsgRTDContractListRequest message = new MsgRTDContractListRequest(topic.ExchangeID);

                    moRTDServer.SendMessage(message);
                }
            }

            if (moRTDServer.IsConnected) // We had market lists active earlier
            {
                // Re-obtain market lists
                foreach (TopicMarketList topic in moMarketListTopics.Values)
                {
                    MsgRTDMarketListRequest message = new MsgRTDMarketListRequest(topic.ExchangeID, topic.ContractID, topic.StrategyType);

                    moRTDServer.SendMessage(message);
                }
            }

        }
        //
        // End handle client requests for high-level catalog/reference data
        //**************************************************************************************************

        //**************************************************************************************************
        // Begin create/remove topics

        // The topic data structure is updated.  Then we create the topic for the appropriate market, if that market exists.  But it doesn't create new markets.  
        private bool AddTopic(Topic oTopic)
        {
            bool bAdded = false;  // Tracks whether topic was potentially added to a list even if it was not newly created.

            // Only TopicMarket instances are handled; any other Topic leaves bAdded false and is
            // not recorded.
            TopicMarket topicMarket = oTopic as TopicMarket;

            if (topicMarket != null)
            {
                // The ID is recorded before the market lookup. TryRemoveTopic can therefore find
                // the topic even when blank IDs kept any market from being created, in which case
                // it returns false.
                moTopicsByID[oTopic.TopicID] = topicMarket;

                Market market = null;
                // Finds the existing market or creates a new one whose data arrives later through
                // Message; the result then depends on Market.TryAddTopic.
                if (TryGetMarket(topicMarket.ExchangeID, topicMarket.ContractID, topicMarket.MarketID, out market)
                    || TryAddMarket(topicMarket.ExchangeID, topicMarket.ContractID, topicMarket.MarketID, out market))
                {
                    if (market.TryAddTopic(topicMarket))
                    {
                        bAdded = true;
                    }
                }
            }


            return bAdded;
        }

        internal bool TryRemoveTopic(int topicid)
        {
            // Topic kinds are checked in a fixed order: market topics, then the exchange list, the
            // full contract list, single-exchange contract lists and market lists. The first match
            // wins, and an unknown ID returns false.
            bool bRemoved = false;
            TopicMarket topicMarket = null;

            if (moTopicsByID.TryGetValue(topicid, out topicMarket))
            {
                // Only the topic is detached; the market stays in moMarkets and both indexes. True
                // is returned only if the market was found.
                moTopicsByID.Remove(topicid);

                Market market = null;
                if (TryGetMarket(topicMarket.ExchangeID, topicMarket.ContractID, topicMarket.MarketID, out market))
                {
                    market.RemoveTopic(topicMarket.TopicID);
                    bRemoved = true;
                }
            }
            else if (moExchangeListTopic != null && moExchangeListTopic.TopicID == topicid)
            {
                moExchangeListTopic = null;
                bRemoved = true;
            }
            else if (moContractListAllTopic != null && moContractListAllTopic.TopicID == topicid)
            {
                moContractListAllTopic = null;
                // With the cache cleared, a later ContractListAll topic rebuilds its list only
                // from replies received after it is created.
                moContractListAll.Clear();
                bRemoved = true;
            }
            else
            {
                TopicContractList topicContractList = null;
                if (moContractListTopicsByTopicID.TryGetValue(topicid, out topicContractList))
                {
                    // Once both maps drop the topic, a later reply for this exchange finds no
                    // topic here and is used only if the full contract list topic exists.
                    moContractListTopics.Remove(topicContractList.ExchangeID);
                    moContractListTopicsByTopicID.Remove(topicid);
                    bRemoved = true;

                }
                else
                {
                    TopicMarketList topicMarketList = null;
                    if (moMarketListTopicsByTopicID.TryGetValue(topicid, out topicMarketList))
                    {
                        // A freshly built Tuple matches the stored key by value.
                        moMarketListTopics.Remove(new Tuple<ExchangeID, ContractID, StrategyType>(topicMarketList.ExchangeID, topicMarketList.ContractID, topicMarketList.StrategyType));
                        moMarketListTopicsByTopicID.Remove(topicid);
                        bRemoved = true;
                    }
                }
            }

            return bRemoved;
        }

        // End create/remove topics
        //**************************************************************************************************

        //**************************************************************************************************
        // Handle server updates

        private void OnTopicUpdate(Object sender, TopicUpdateEventArgs e)
        {
            // Passes the market's sender through unchanged so subscribers see which Market raised
            // the update.
            TopicUpdate?.Invoke(sender, e);
        }

        //
        // Process new messages from server - these are forwarded to the market object that currently manages the requested topic.
        //
        internal void Message(DALLEDEX.Messages.Message poMessage)
        {
            // Any exception from a handler is traced and swallowed, so one bad message does not
            // stop later ones from being processed.
            try
            {
                switch (poMessage.MessageType)
                {
                    case DALLEDEX.Messages.MessageType.msgRTDMarketDetails:

                        ProcessMarketDetails(poMessage);
                        break;

                    case DALLEDEX.Messages.MessageType.msgRTDMarketDetails2:

                        ProcessMarketDetails2(poMessage);
                        break;

                    case DALLEDEX.Messages.MessageType.msgRTDMarketDetailsResponse:

                        ProcessMarketDetailsResponse(poMessage);
                        break;

                    case DALLEDEX.Messages.MessageType.msgRTDMarketDepth:

                        ProcessMarketDepth(poMessage);
                        break;

                    case DALLEDEX.Messages.MessageType.msgRTDMarketIdent:

                        ProcessMarketIdent(poMessage);
                        break;

                    case DALLEDEX.Messages.MessageType.msgRTDMarketSettlement:
                        ProcessMarketSettlement(poMessage);
                        break;

                    case DALLEDEX.Messages.MessageType.msgRTDMarketHighLow:

                        ProcessMarketHighLow(poMessage);
                        break;

                    case DALLEDEX.Messages.MessageType.msgRTDExchangeList:
                        ProcessExchangeList(poMessage);
                        break;

                    case DALLEDEX.Messages.MessageType.msgRTDContractList:
                        ProcessContractList(poMessage);
                        break;

                    case DALLEDEX.Messages.MessageType.msgRTDMarketList:
                        ProcessMarketList(poMessage);
                        break;

                    default:
                        // Unknown message types are traced and otherwise ignored.
                        Tracing.ErrorTrace($"MarketData::Message Unexpected MessageType: {poMessage.MessageType}");
                        break;
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace($"MarketData::Message Error: {ex}");
            }
        }

        private void ProcessMarketDetailsResponse(DALLEDEX.Messages.Message poMessage)
        {
            MsgRTDMarketDetailsResponse poMsgMarketDetailsResponse = poMessage as MsgRTDMarketDetailsResponse;

            if (poMsgMarketDetailsResponse != null)
            {
                Market market;
                // Creates the market if needed but, unlike the details handlers, does not touch
                // the ident or market ID indexes.
                if (TryGetMarket(poMsgMarketDetailsResponse.ExchangeID, poMsgMarketDetailsResponse.ContractID, poMsgMarketDetailsResponse.MarketID, out market)
                    || TryAddMarket(poMsgMarketDetailsResponse.ExchangeID, poMsgMarketDetailsResponse.ContractID, poMsgMarketDetailsResponse.MarketID, out market))
                {
                    market.Message(poMessage);
                }
            }

        }

        private void ProcessMarketDetails(DALLEDEX.Messages.Message poMessage)
        {
            MsgRTDMarketDetails poMsgMarketDetails = poMessage as MsgRTDMarketDetails;

            if (poMsgMarketDetails != null)
            {
                Market market;
                if (TryGetMarket(poMsgMarketDetails.ExchangeID, poMsgMarketDetails.ContractID, poMsgMarketDetails.MarketID, out market)
                    || TryAddMarket(poMsgMarketDetails.ExchangeID, poMsgMarketDetails.ContractID, poMsgMarketDetails.MarketID, out market))
                {
                    // Re-indexes by ident. The market previously stored under this MarketID loses
                    // its ident entry, then the current market is stored under its own ident if
                    // that is positive. Ident is read before market.Message handles this message,
                    // so it reflects earlier state such as SetIdent in ProcessMarketIdent.
                    // Example: M was under ident 17 and now holds 23, so key 17 is removed and 23
                    // maps to M. TryRemove on a missing key simply returns false.
                    if (moT4DefinedMarketsByID.TryGetValue(market.MarketID, out Market prevmkt))
                    {
                        moT4DefinedMarketsByIdent.TryRemove(prevmkt.Ident, out Market removedMarket);
                    }

                    if (market.Ident > 0)
                    {
                        moT4DefinedMarketsByIdent[market.Ident] = market;
                    }

                    moT4DefinedMarketsByID[market.MarketID] = market;

                    market.Message(poMessage);
                }
            }
        }


        private void ProcessMarketDetails2(DALLEDEX.Messages.Message poMessage)
        {
            MsgRTDMarketDetails2 poMsgMarketDetails2 = poMessage as MsgRTDMarketDetails2;

            if (poMsgMarketDetails2 != null)
            {
                Market market;
                if (TryGetMarket(poMsgMarketDetails2.ExchangeID, poMsgMarketDetails2.ContractID, poMsgMarketDetails2.MarketID, out market)
                    || TryAddMarket(poMsgMarketDetails2.ExchangeID, poMsgMarketDetails2.ContractID, poMsgMarketDetails2.MarketID, out market))
                {
                    // Same indexing steps as ProcessMarketDetails; only the message handed to the
                    // market differs.
                    if (moT4DefinedMarketsByID.TryGetValue(market.MarketID, out Market prevmkt))
                    {
                        moT4DefinedMarketsByIdent.TryRemove(prevmkt.Ident, out Market removedMarket);
                    }

                    if (market.Ident > 0)
                    {
                        moT4DefinedMarketsByIdent[market.Ident] = market;
                    }

                    moT4DefinedMarketsByID[market.MarketID] = market;

                    market.Message(poMessage);
                }
            }
        }

        private void ProcessMarketSettlement(DALLEDEX.Messages.Message poMessage)
        {
            MsgRTDMarketSettlement poMsgMarketSettlement = poMessage as MsgRTDMarketSettlement;

            if (poMsgMarketSettlement != null)
            {
                // See if we already have the message by identifier. 
                Market market;
                // Ident lookup comes first. MarketID is tried only when the ident is unknown and
                // the ID is non-null; && binds tighter than ||, and the null check matters because
                // ConcurrentDictionary throws on a null key. A settlement for a market not yet
                // indexed is dropped, not queued.
                if (moT4DefinedMarketsByIdent.TryGetValue(poMsgMarketSettlement.MarketIdent, out market) ||
                    poMsgMarketSettlement.MarketID != null && moT4DefinedMarketsByID.TryGetValue(poMsgMarketSettlement.MarketID, out market))
                {
                    market.Message(poMessage);
                }
            }
        }

        private void ProcessMarketHighLow(DALLEDEX.Messages.Message poMessage)
        {
            // Has its own try, so a failure is traced under this method's name instead of reaching
            // the generic catch in Message.
            try
            {
                MsgRTDMarketHighLow poMsgMarketHighLow = poMessage as MsgRTDMarketHighLow;

                if (poMsgMarketHighLow != null)
                {
                    // See if we already have the message by identifier.
                    Market market;
                    // Same ident-then-ID lookup as settlement. The high/low values reach the
                    // market only through market.Message.
                    if (moT4DefinedMarketsByIdent.TryGetValue(poMsgMarketHighLow.MarketIdent, out market) ||
                        poMsgMarketHighLow.MarketID != null && moT4DefinedMarketsByID.TryGetValue(poMsgMarketHighLow.MarketID, out market))
                    {
                        market.Message(poMessage);
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace($"MarketData::ProcessMarketHighLow Error: {ex}");
            }
        }

        private void ProcessMarketIdent(DALLEDEX.Messages.Message poMessage)
        {
            MsgRTDMarketIdent poMsgMarketIdent = poMessage as MsgRTDMarketIdent;

            if (poMsgMarketIdent != null)
            {
                // See if we already have the message by identifier.
                Market market;
                if (TryGetMarket(poMsgMarketIdent.ExchangeID, poMsgMarketIdent.ContractID, poMsgMarketIdent.MarketID, out market)
                    || TryAddMarket(poMsgMarketIdent.ExchangeID, poMsgMarketIdent.ContractID, poMsgMarketIdent.MarketID, out market))
                {
                    // An ident of zero or less is not stored, but the market is still indexed by
                    // MarketID below, so later messages carrying that ID can find it.
                    if (poMsgMarketIdent.MarketIdent > 0)
                    {
                        // Adding to moT4DefinedMarketsByIdent now that we have the ident.
                        market.SetIdent(poMsgMarketIdent.MarketIdent);
                        moT4DefinedMarketsByIdent[poMsgMarketIdent.MarketIdent] = market;
                    }


                    // The indexer assignment overwrites any earlier entry, so repeated ident
                    // messages for the same ID are harmless.
                    moT4DefinedMarketsByID[poMsgMarketIdent.MarketID] = market;  // May already be there.
                }
            }
        }

        private void ProcessMarketDepth(DALLEDEX.Messages.Message poMessage)
        {
            MsgRTDMarketDepth poMsgMarketDepth = poMessage as MsgRTDMarketDepth;

            if (poMsgMarketDepth != null)
            {

                // See if we already have the message by identifier.
                Market market;

                // Depth has no creation path: updates for markets not yet indexed by ident or ID
                // are dropped.
                if (moT4DefinedMarketsByIdent.TryGetValue(poMsgMarketDepth.MarketIdent, out market) ||
                    poMsgMarketDepth.MarketID != null && moT4DefinedMarketsByID.TryGetValue(poMsgMarketDepth.MarketID, out market))
                {
                    market.Message(poMessage);
                }
            }
        }


        private void ProcessExchangeList(DALLEDEX.Messages.Message poMessage)
        {
            MsgRTDExchangeList poMsgExchangeList = poMessage as MsgRTDExchangeList;

            if (poMsgExchangeList != null)
            {
                // First convert the message to a JSON list for the exchange list topic
                if (moExchangeListTopic != null)
                {
                    // Runs only while an exchange list topic exists; otherwise the reply is
                    // discarded. Json.NET serializes ExchangeInfo's public fields, so each entry
                    // becomes an object with ExchangeID and Description.
                    List<ExchangeInfo> exchangeList = new List<ExchangeInfo>();

                    foreach (var exchange in poMsgExchangeList)
                    {
                        exchangeList.Add(new ExchangeInfo(exchange.ExchangeID, exchange.Description));
                    }

                    // Formatting.None produces single-line JSON such as
                    // [{"ExchangeID":"A","Description":"d"}], delivered to Excel as one string
                    // value.
                    string jsonList = JsonConvert.SerializeObject(exchangeList, Formatting.None);


                    // The whole list is pushed as one value, replacing the "Awaiting Exchange
                    // List" placeholder set in TryAddTopic.
                    UpdateData updateExchangeList = new UpdateData(moExchangeListTopic.TopicID, jsonList);
                    moExchangeListTopic.RaiseNewValue(updateExchangeList);
                }

            }
        }

        private void ProcessContractList(DALLEDEX.Messages.Message poMessage)
        {
            MsgRTDContractList poMsgContractList= poMessage as MsgRTDContractList;
            if (poMsgContractList == null)
                return;
            
            TopicContractList topicContractList = null;    // We got a message.  Do we still have an active topic?
            
            // A topic registered under the exact ExchangeID of the reply receives it, and the full
            // contract list topic gathers every exchange's list. Other replies are dropped. A null
            // ExchangeID makes this lookup throw, which Message traces.
            moContractListTopics.TryGetValue(poMsgContractList.ExchangeID, out topicContractList);
            if (topicContractList != null || moContractListAllTopic != null)
            {
                // First convert the message to a JSON list for the contract list topic
                List<ContractInfo> contractList = new List<ContractInfo>();

                // Each contract takes its ExchangeID from the message header, not from the entry.
                foreach (var contract in poMsgContractList)
                {
                    contractList.Add(new ContractInfo(poMsgContractList.ExchangeID, contract.ContractID, contract.Description));
                }

                string jsonList = JsonConvert.SerializeObject(contractList, Formatting.None);


                if (topicContractList != null)
                {
                    UpdateData updateContractList = new UpdateData(topicContractList.TopicID, jsonList);
                    topicContractList.RaiseNewValue(updateContractList);
                }

                if (moContractListAllTopic != null)
                {
                    // Each reply replaces that exchange's entry, then the whole cache is flattened
                    // and re-sent. Example: replies for A with 2 contracts and B with 3 give 5
                    // items; a new reply for A with 1 contract then gives 4.
                    moContractListAll[poMsgContractList.ExchangeID] = contractList;
                    jsonList = JsonConvert.SerializeObject(moContractListAll.Values.SelectMany(x => x).ToList(), Formatting.None);
                    moContractListAllTopic.RaiseNewValue(new UpdateData(moContractListAllTopic.TopicID, jsonList));
                }
            }
        }

        private void ProcessMarketList(DALLEDEX.Messages.Message poMessage)
        {
            MsgRTDMarketList poMsgMarketList = poMessage as MsgRTDMarketList;

            if (poMsgMarketList != null)
            {
                // First convert the message to a JSON list for the market list topic
                TopicMarketList topicMarketList = null;    // We got a message.  Do we still have an active topic?
                // A reply is used only if its exchange, contract and strategy type all match a
                // registered topic; any other reply is dropped.
                if (moMarketListTopics.TryGetValue(new Tuple<ExchangeID, ContractID, StrategyType>(poMsgMarketList.ExchangeID, poMsgMarketList.ContractID, poMsgMarketList.StrategyType), out topicMarketList))
                {
                    List<MarketInfo> marketList = new List<MarketInfo>();

                    foreach (var market in poMsgMarketList)
                    {
                        // Exchange and contract come from the message header; each entry supplies
                        // only its MarketID and Description.
                        marketList.Add(new MarketInfo(poMsgMarketList.ExchangeID, poMsgMarketList.ContractID, market.MarketID, market.Description));
                    }

                    string jsonList = JsonConvert.SerializeObject(marketList, Formatting.None);

                    UpdateData updateMarketList = new UpdateData(topicMarketList.TopicID, jsonList);
                    topicMarketList.RaiseNewValue(updateMarketList);
                }
            }
        }
        // End handle server updates
        //**************************************************************************************************

        //**************************************************************************************************
        // User API

        public bool TryAddTopic(ExcelDna.Integration.Rtd.ExcelRtdServer.Topic excelTopic, Array strings, out Topic topic)
        {
            bool bAdded = false;  // Track whether topic was newly created.

            topic = null;

            // The first array element selects the topic kind, and the switch on it is
            // case-sensitive. A null or empty array, or a kind other than the five names below,
            // returns false with topic null.
            if (strings != null && strings.Length > 0)
            {
                Topic newTopic = null;
                UpdateData initialData = null;

                string msgType = strings.GetValue(0).ToString();

                switch (strings.GetValue(0).ToString())
                {
                    default: // Returns flow to here if no topic is created

                        topic = null;  
                        break;

                    case "Market":
                        // bAdded and topic follow TopicMarket.TryCreateTopic; AddTopic then
                        // attaches the topic to an existing or new market.
                        if (TopicMarket.TryCreateTopic(excelTopic, strings, out newTopic))
                        {
                            AddTopic(newTopic);
                            topic = newTopic;
                            bAdded = true;
                        }

                        break;


                    case "ExchangeList":
                        // Only one exchange list topic is allowed, so a second request while one
                        // exists returns false with topic null. The placeholder text shows until
                        // ProcessExchangeList delivers JSON. If the server is not connected,
                        // ConnectionVerified sends the request later.
                        if (moExchangeListTopic == null && TopicExchangeList.TryCreateTopic(excelTopic, strings, out newTopic))
                        {
                            moExchangeListTopic = (TopicExchangeList)newTopic;
                            topic = newTopic;
                            newTopic.RaiseNewValue(new UpdateData(newTopic.TopicID, "Awaiting Exchange List"));
                            bAdded = true;

                            if (moRTDServer.IsConnected)
                            {
                                MsgRTDExchangeListRequest message = new MsgRTDExchangeListRequest();

                                moRTDServer.SendMessage(message);
                            }

                        }
                        break;

                    case "ContractListAll":
                        // Same single-instance rule for the full contract list. "%" asks for all
                        // exchanges, and the per-exchange replies accumulate in moContractListAll.
                        if (moContractListAllTopic == null && TopicContractList.TryCreateTopic(excelTopic, strings, out newTopic))
                        {
                            moContractListAllTopic = (TopicContractList)newTopic;
                            topic = newTopic;
                            newTopic.RaiseNewValue(new UpdateData(newTopic.TopicID, "Awaiting Full Contract List:"));
                            bAdded = true;

                            if (moRTDServer.IsConnected)
                            {
                                MsgRTDContractListRequest message = new MsgRTDContractListRequest("%");

                                moRTDServer.SendMessage(message);
                            }
                        }
                        break;

                    case "ContractList":
                        if (TopicContractList.TryCreateTopic(excelTopic, strings, out newTopic))
                        {
                            TopicContractList topicContractList = newTopic as TopicContractList;

                            topic = newTopic;
                            newTopic.RaiseNewValue(new UpdateData(newTopic.TopicID, "Awaiting Contract List ExchangeID: " + topicContractList.ExchangeID));

                            TopicContractList existingTopicContractList = null;

                            // At most one topic per ExchangeID is registered. A second request for
                            // the same exchange still returns a topic showing the placeholder
                            // text, but it is not stored, bAdded stays false, and
                            // ProcessContractList never updates it.
                            if (!moContractListTopics.TryGetValue(topicContractList.ExchangeID, out existingTopicContractList))
                            {
                                moContractListTopics[topicContractList.ExchangeID] = topicContractList;
                                moContractListTopicsByTopicID[topic.TopicID] = topicContractList;
                                bAdded = true;

                                if (moRTDServer.IsConnected)
                                {
                                    MsgRTDContractListRequest message = new MsgRTDContractListRequest(topicContractList.ExchangeID);

                                    moRTDServer.SendMessage(message);
                                }
                            }
                        }

                        break;

                    case "MarketList":
                        if (TopicMarketList.TryCreateTopic(excelTopic, strings, out newTopic))
                        {
                            TopicMarketList topicMarketList = newTopic as TopicMarketList;

                            topic = newTopic;
                            newTopic.RaiseNewValue(new UpdateData(newTopic.TopicID, $"Awaiting Market List  ExchangeID: {topicMarketList.ExchangeID}  ContractID: {topicMarketList.ContractID}  StrategyType: {topicMarketList.StrategyType}"));

                            TopicMarketList existingTopicMarketList = null;

                            // Duplicates are handled as for ContractList, with the key made of
                            // exchange, contract and strategy type.
                            if (!moMarketListTopics.TryGetValue(new Tuple<ExchangeID, ContractID, StrategyType>(topicMarketList.ExchangeID, topicMarketList.ContractID, topicMarketList.StrategyType), out existingTopicMarketList))
                            {
                                moMarketListTopics[new Tuple<ExchangeID, ContractID, StrategyType>(topicMarketList.ExchangeID, topicMarketList.ContractID, topicMarketList.StrategyType)] = topicMarketList;
                                moMarketListTopicsByTopicID[topic.TopicID] = topicMarketList;
                                bAdded = true;

                                if (moRTDServer.IsConnected)
                                {
                                    MsgRTDMarketListRequest message = new MsgRTDMarketListRequest(topicMarketList.ExchangeID, topicMarketList.ContractID, topicMarketList.StrategyType);

                                    moRTDServer.SendMessage(message);
                                }
                            }
                        }
                        break;
                }


            }
            return bAdded;
        }

        #region IDisposable Support
        private bool disposedValue = false;
        private bool mbDisposed = false;

        protected virtual void Dispose(bool disposing)
        {
            // disposedValue makes repeated calls no-ops. With disposing true, the two server event
            // handlers are detached so the server no longer calls into this object.
            if (!disposedValue)
            {
                if (disposing)
                {

                    if (moRTDServer != null)
                    {
                        moRTDServer.ConnectionVerified -= moRTDServer_ConnectionVerified;
                        moRTDServer.Disconnected -= moRTDServer_Disconnected;

                    }

                    mbDisposed = true;
                }

                disposedValue = true;
            }
        }

        // This code added to correctly implement the disposable pattern.
        public void Dispose()
        {
            // Do not change this code.  Put cleanup code in Dispose(bool disposing) above.
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }

    //**************************************************************************************************
    //
    // References to JSON Topic Classes to be converted to JSON included JsonConvert function
    //

    internal class AccountInfo
    {
        /// <summary>
        /// Json.NET serializes public fields, so these fields become JSON properties with the same
        /// names. The constructor always overwrites the "" defaults, so a null argument serializes
        /// as null.
        /// </summary>
        public string AccountID = "";

        public string Account = "";

        public AccountInfo(string accountID, string account)
        {
            AccountID = accountID;
            Account = account;
        }
    }

    internal class ContractInfo
    {
        /// <summary>
        /// ProcessContractList builds one of these per contract, and these field names become the
        /// keys in contract list topic values.
        /// </summary>
        public string ExchangeID = "";
        public string ContractID = "";
        public string Description = "";

        public ContractInfo(string exchangeID, string contractID, string description)
        {
            ExchangeID = exchangeID;
            ContractID = contractID;
            Description = description;
        }

    }

    internal class ExchangeInfo
    {
        /// <summary>
        /// ProcessExchangeList serializes these into exchange list topic values.
        /// </summary>
        public string ExchangeID = "";
        public string Description = "";

        public ExchangeInfo(string exchangeID, string description)
        {
            ExchangeID = exchangeID;
            Description = description;
        }

        public override string ToString()
        {
            // Example: ExchangeID "X" and Description "Desc" give "(X) Desc". The JSON output does
            // not use this method.
            return "(" + ExchangeID + ") " + Description;
        }
    }
}
