/*
 * Tracks one market, identified by its exchange, contract and market IDs. It stores the market's
 * reference details and the latest depth, trade, settlement and high/low snapshots taken from
 * server messages, and offers each new snapshot to every registered TopicMarket. Messages enter
 * through Message, which routes each type to a handler that replaces the matching snapshot as a
 * whole and then notifies the topics. TryAddTopic and RemoveTopic keep the topic dictionary, send
 * a details request at most once per connection and recompute the depth subscription. The server's
 * connection events reset and resend both, and Dispose detaches from those events.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using DALLEDEX;
using DALLEDEX.Messages;

namespace T4RTDExcelDNA
{
    internal class Market : Price.IMarketConversion, IDisposable
    {
        /// <summary>
        /// Set only by Dispose(true). Every Process handler checks it first and returns, so
        /// messages that arrive after disposal change nothing.
        /// </summary>
        private bool mbDisposed = false;
        public event EventHandler<TopicUpdateEventArgs> TopicUpdate;
        /// <summary>
        /// Registered topics keyed by TopicID; registering the same ID again replaces the earlier
        /// topic. Every snapshot handler iterates all values, and the count reaching zero in
        /// RemoveTopic triggers the market remove message.
        /// </summary>
        private Dictionary<int, TopicMarket> moTopicList = new Dictionary<int, TopicMarket>();

        /// <summary>
        /// Makes RequestMarketDetails send at most one request per connection. The Disconnected
        /// handler clears it, so the next verified connection asks again.
        /// </summary>
        private bool mblnDetailsRequested = false;

        string msCurrency = string.Empty;
        string msMarketID = string.Empty;
        int miExpiryDate = 0;
        string msPriceCode = string.Empty;
        int miDecimals = 0;
        int miOrderTypes = 0;
        ContractType menContractType = 0;
        StrategyType menStrategyType = 0;
        private bool mbEnabled = false;
        private RtdServer moRTDServer;
        private string msVTT = string.Empty;
        private int miYieldYears = 0;
        private double mdblYieldPaymentsPerYear = 0;
        private decimal mdecPointValue = 0.0M;

        /// <summary>
        /// Buffer and levels from the depth subscription sent most recently. UpdateSubscription
        /// compares the topics' merged needs against these and sends only when they differ or a
        /// resend is forced.
        /// </summary>
        protected DepthBuffer menDepthBuffer = DepthBuffer.None;
        protected bool mbTradeFeed = false;
        protected DepthLevels menDepthLevels = default;

        /// <summary>
        /// Built from the details only when they carry a VTT string or a minimum cab price;
        /// otherwise null.
        /// </summary>
        private VPT moVPT = null;
        private string msExchangeDescription;
        private string msContractDescription;
        private string msMarketDescription;
        private string msMarketShortDescription;
        private string msExchangeID;
        private string msContractID;
        private DateTime mdLastTradingDate;
        private Price moMinPriceIncrement;
        private int miRealDecimals;
        private int miDisplayDecimals;
        private int miClearingDecimals;
        private Price? moMinCabPrice;
        private Price? moStrikePrice;
        private double mdblYieldParValue;
        private double mdblYieldRate;
        private double mdblYieldRedemption;
        private int miYieldValueDenominator;
        private int miYieldBasis;
        private MarketDepth moDepth;
        private MarketTrade moTrade;
        /// <summary>
        /// True once either details message has been applied. A disconnect does not reset it, so
        /// stored details stay readable afterwards.
        /// </summary>
        private bool mblnProcessedDetails;
        private int miIdent = 0;
        private bool mblnProcessedIdent = false;
        private Settlement moSettlement;
        private HighLow moHighLow;

        public int Ident
        {
            get { return miIdent; }
        }

        public bool ProcessedDetails
        {
            get { return mblnProcessedDetails; }
        }

        public RtdServer RTDServer
        {
            get { return moRTDServer; }
        }

        public MarketDepth Depth()
        {
            return moDepth;
        }

        public MarketTrade Trade()
        {
            return moTrade;
        }

        public HighLow HighLow()
        {
            return moHighLow;
        }

        public Settlement Settlement()
        {
            return moSettlement;
        }

        public DepthBuffer DepthBuffer
        {
            get { return menDepthBuffer; }
        }

        public DepthLevels DepthLevels
        {
            get { return menDepthLevels; }
        }

        public string ExchangeDescription
        {
            get { return msExchangeDescription; }
        }
        public string ContractDescription
        {
            get { return msContractDescription; }
        }
        public string MarketDescription
        {
            get { return msMarketDescription; }
        }
        public string MarketShortDescription
        {
            get { return msMarketShortDescription; }
        }
       
        public string Currency
        {
            get { return msCurrency; }
        }
        public int ExpiryDate
        {
            get { return miExpiryDate; }
        }
        public DateTime LastTradingDate
        {
            get { return mdLastTradingDate; }
        }
        public int OrderTypes
        {
            get { return miOrderTypes; }
        }
        public ContractType ContractType
        {
            get { return menContractType; }
        }
        public StrategyType StrategyType
        {
            get { return menStrategyType; }
        }
        public int DisplayDecimals
        {
            get { return miDisplayDecimals; }
        }
        public bool Enabled
        {
            get { return mbEnabled; }
        }
        public Price? StrikePrice
        {
            get { return moStrikePrice; }
        }
        /// <summary>
        /// Works on the decimal text of ExpiryDate: 1500 ends in "00" and gives false, while 1507
        /// gives true. Before any details arrive ExpiryDate is 0, whose text "0" does not end in
        /// "00", so the market reads as daily.
        /// </summary>
        public bool IsDaily => 
            !ExpiryDate.ToString().EndsWith("00");

        public string ExchangeID
        {
            get { return msExchangeID; }
        }

        public string ContractID
        {
            get { return msContractID; }
        }

        public void SetIdent(int ident)
        {
            miIdent = ident;
        }
        /// <summary>
        /// Starts with empty depth, trade, high/low and settlement snapshots, so the getters return
        /// objects before any message arrives. Also attaches to the server's connection events,
        /// which Dispose detaches again.
        /// </summary>
        public Market(RtdServer rtdserver, string exchangeid, string contractid, string marketid)
        {
            moRTDServer = rtdserver;
            msExchangeID = exchangeid;
            msContractID = contractid;
            msMarketID = marketid;
            moDepth = new MarketDepth(RTDServer, this);
            moTrade = new MarketTrade(RTDServer, this);
            moHighLow = new HighLow(RTDServer, this);
            moSettlement = new Settlement(RTDServer, this);
            moRTDServer.ConnectionVerified += moRTDServer_ConnectionVerified;
            moRTDServer.Disconnected += moRTDServer_Disconnected;
        }

        /// <summary>
        /// Wraps the batch of updates, keyed by int, in TopicUpdateEventArgs. The null-conditional
        /// call skips raising when no handler is attached.
        /// </summary>
        protected void RaiseTopicUpdate(Dictionary<int, UpdateData> updates)
        {
            TopicUpdate?.Invoke(this, new TopicUpdateEventArgs(updates));
        }

        /// <summary>
        /// Routes a server message to its handler by MessageType. Types not listed fall to default
        /// and are ignored.
        /// </summary>
        internal void Message(Message poMessage)
        {
            switch (poMessage.MessageType)
            {
                case MessageType.RTDMarketDetails:
                    ProcessDetails(poMessage);
                    break;
                case MessageType.RTDMarketDetails2:
                    ProcessDetails2(poMessage);
                    break;
                case MessageType.RTDMarketDetailsResponse:
                    ProcessMarketDetailsResponse(poMessage);
                    break;
                case MessageType.RTDMarketDepth:
                    ProcessDepth(poMessage);
                    break;
                case MessageType.RTDMarketSettlement:
                    ProcessSettlement(poMessage);
                    break;
                case MessageType.RTDMarketHighLow:
                    ProcessHighLow(poMessage);
                    break;
                case MessageType.RTDSnapshot:
                    // A snapshot bundles several market messages, and each one is fed back through
                    // Message, so a snapshot is handled exactly as if its parts arrived one by
                    // one. The explicit cast throws InvalidCastException if the object is not an
                    // MsgMarketSnapshotD.
                    foreach(MsgMarketBase Submessage in (MsgMarketSnapshotD)poMessage)
                    {
                        Message(Submessage);
                    }
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// One depth message carries both the order book and the trade data, so both snapshots are
        /// rebuilt from it and offered to every topic. Each topic's TryRaiseNewValue decides
        /// whether that snapshot is one it uses.
        /// </summary>
        protected void ProcessDepth(Message poMessage)
        {
            if (mbDisposed || moDepth == null)
            {
                return;
            }
            MsgRTDMarketDepth loDepth = (MsgRTDMarketDepth)poMessage;
            // Read before the replacement so the old and new modes can be compared and a change
            // logged to the console.
            MarketMode OriginalMode = moDepth.Mode;
            moDepth = new MarketDepth(RTDServer, this, loDepth);
            moTrade = new MarketTrade(RTDServer, this, loDepth);
            foreach (TopicMarket loTopic in moTopicList.Values)
            {
                loTopic.TryRaiseNewValue(moDepth);
                loTopic.TryRaiseNewValue(moTrade);
            }
            if (OriginalMode != moDepth.Mode)
            {
                Console.WriteLine($"Market::ProcessDepth Mode changed from {OriginalMode} to {moDepth.Mode}");
            }
        }

        /// <summary>
        /// Replaces the settlement snapshot with one built from the message and offers it to every
        /// topic; the message is cast explicitly, so another type throws.
        /// </summary>
        protected void ProcessSettlement(Message poMessage)
        {
            if (mbDisposed || moSettlement == null)
            {
                return;
            }
            MsgRTDMarketSettlement loSettlement = (MsgRTDMarketSettlement)poMessage;
            moSettlement = new Settlement(RTDServer, this, loSettlement);
            foreach (TopicMarket loTopic in moTopicList.Values)
            {
                loTopic.TryRaiseNewValue(moSettlement);
            }
        }

        /// <summary>
        /// Same pattern for high/low: the snapshot is replaced as a whole, then offered to every
        /// topic.
        /// </summary>
        protected void ProcessHighLow(Message poMessage)
        {
            if (mbDisposed || moHighLow == null)
            {
                return;
            }
            MsgRTDMarketHighLow loDepth = (MsgRTDMarketHighLow)poMessage;
            moHighLow = new HighLow(RTDServer, this, loDepth);
            foreach (TopicMarket loTopic in moTopicList.Values)
            {
                loTopic.TryRaiseNewValue(moHighLow);
            }
        }

        /// <summary>
        /// This message stores no fields. It makes topics re-read the details already held; while
        /// there are none (a market the front-end does not find), the cells show its text.
        /// </summary>
        private void ProcessMarketDetailsResponse(Message poMessage)
        {
            MsgRTDMarketDetailsResponse loDetails = poMessage as MsgRTDMarketDetailsResponse;
            if (mbDisposed || loDetails == null)
            {
                return;
            }
            foreach (TopicMarket loTopic in moTopicList.Values)
            {
                // A topic that does not take the market object itself gets the response text only
                // while no details message has been processed. Once details exist, such a topic
                // receives nothing here.
                if (!loTopic.TryRaiseNewValue(this) && !mblnProcessedDetails)
                {
                    loTopic.RaiseNewValue(new UpdateData(loTopic.TopicID, string.Format("Exchange={0} Contract={1} Market={2} {3}", loDetails.ExchangeID, loDetails.ContractID, loDetails.MarketID, loDetails.Text)));
                }
            }
        }

        /// <summary>
        /// Copies every field of the details message into this market, rebuilds or clears the VPT,
        /// marks the details as processed and offers this market to every topic. A message of
        /// another type, or one that arrives after disposal, is ignored. Any exception is logged
        /// with the market ID and swallowed; fields copied before the failure stay and the topics
        /// are not notified.
        /// </summary>
        private void ProcessDetails(Message poMessage)
        {
            try
            {
                MsgRTDMarketDetails loDetails = poMessage as MsgRTDMarketDetails;
                if (mbDisposed || loDetails == null)
                {
                    return;
                }

                // The VPT needs either a VTT string or a minimum cab price. With neither, the
                // previous VPT is dropped, so it never outlives the details it came from.
                if (string.IsNullOrEmpty(loDetails.VTT) == false || loDetails.MinCabPrice.HasValue == true)
                {
                    moVPT = new VPT(loDetails.VTT, loDetails.MarketID, loDetails.MinCabPrice, loDetails.MinPriceIncrement);
                }
                else
                {
                    moVPT = null;
                }
                msExchangeDescription = loDetails.ExchangeDescription;
                msContractDescription = loDetails.ContractDescription;
                msMarketDescription = loDetails.MarketDescription;
                msMarketShortDescription = loDetails.MarketShortDescription;
                msCurrency = loDetails.Currency;
                miExpiryDate = loDetails.ExpiryDate;           
                mdLastTradingDate = loDetails.LastTradingDate;                
                msPriceCode = loDetails.PriceCode;
                miDecimals = loDetails.Decimals;
                moMinPriceIncrement = loDetails.MinPriceIncrement;
                miOrderTypes = loDetails.OrderTypes;
                menContractType = loDetails.ContractType;
                menStrategyType = loDetails.StrategyType;
                miRealDecimals = loDetails.RealDecimals;
                miDisplayDecimals = loDetails.DisplayDecimals;
                miClearingDecimals = loDetails.ClearingDecimals;
                mbEnabled = loDetails.Enabled;
                msVTT = loDetails.VTT;
                moMinCabPrice = loDetails.MinCabPrice;
                moStrikePrice = loDetails.StrikePrice;
                miYieldYears = loDetails.YieldYears;
                mdblYieldParValue = loDetails.YieldParValue;
                mdblYieldRate = loDetails.YieldRate;
                miYieldValueDenominator = loDetails.YieldValueDenominator;
                mdblYieldRedemption = loDetails.YieldRedemption;
                mdblYieldPaymentsPerYear = loDetails.YieldPaymentsPerYear;
                miYieldBasis = loDetails.YieldBasis;
                mdecPointValue = loDetails.PointValue;
                // Set before the loop below, so topics that read ProcessedDetails during
                // TryRaiseNewValue already see true.
                mblnProcessedDetails = true;

                Tracing.InfoTrace($"Market::ProcessDetails Market: {loDetails.MarketDescription}, [{loDetails.MarketID}]");
                foreach (TopicMarket loTopic in moTopicList.Values)
                {
                    loTopic.TryRaiseNewValue(this);
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace($"Market::ProcessDetails [{MarketID}] Error: {e}");
            }
        }

        /// <summary>
        /// Same processing as ProcessDetails for the second details message type, which carries the
        /// same set of fields. Both handlers write the same members, so whichever message arrives
        /// last wins.
        /// </summary>
        private void ProcessDetails2(Message poMessage)
        {
            try
            {
                MsgRTDMarketDetails2 loDetails = poMessage as MsgRTDMarketDetails2;
                if (mbDisposed || loDetails == null)
                {
                    return;
                }

                if (string.IsNullOrEmpty(loDetails.VTT) == false || loDetails.MinCabPrice.HasValue == true)
                {
                    moVPT = new VPT(loDetails.VTT, loDetails.MarketID, loDetails.MinCabPrice, loDetails.MinPriceIncrement);
                }
                else
                {
                    moVPT = null;
                }
                msExchangeDescription = loDetails.ExchangeDescription;
                msContractDescription = loDetails.ContractDescription;
                msMarketDescription = loDetails.MarketDescription;
                msMarketShortDescription = loDetails.MarketShortDescription;
                msCurrency = loDetails.Currency;
                miExpiryDate = loDetails.ExpiryDate;
                mdLastTradingDate = loDetails.LastTradingDate;
                msPriceCode = loDetails.PriceCode;
                miDecimals = loDetails.Decimals;
                moMinPriceIncrement = loDetails.MinPriceIncrement;
                miOrderTypes = loDetails.OrderTypes;
                menContractType = loDetails.ContractType;
                menStrategyType = loDetails.StrategyType;
                miRealDecimals = loDetails.RealDecimals;
                miDisplayDecimals = loDetails.DisplayDecimals;
                miClearingDecimals = loDetails.ClearingDecimals;
                mbEnabled = loDetails.Enabled;
                msVTT = loDetails.VTT;
                moMinCabPrice = loDetails.MinCabPrice;
                moStrikePrice = loDetails.StrikePrice;
                miYieldYears = loDetails.YieldYears;
                mdblYieldParValue = loDetails.YieldParValue;
                mdblYieldRate = loDetails.YieldRate;
                miYieldValueDenominator = loDetails.YieldValueDenominator;
                mdblYieldRedemption = loDetails.YieldRedemption;
                mdblYieldPaymentsPerYear = loDetails.YieldPaymentsPerYear;
                miYieldBasis = loDetails.YieldBasis;
                mdecPointValue = loDetails.PointValue;
                mblnProcessedDetails = true;

                Tracing.InfoTrace($"Market::ProcessDetails2 Market: {loDetails.MarketDescription}, [{loDetails.MarketID}]");
                foreach (TopicMarket loTopic in moTopicList.Values)
                {
                    loTopic.TryRaiseNewValue(this);
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace($"Market::ProcessDetails2 [{MarketID}] Error: {e}");
            }
        }

        public int ClearingDecimals
        {
            get { return miClearingDecimals; }
        }
        public int Decimals
        {
            get { return miDecimals; }
        }
        public string MarketID
        {
            get { return msMarketID; }
        }
        public Price MinPriceIncrement
        {
            get { return moMinPriceIncrement; }
        }
        public decimal PointValue
        {
            get { return mdecPointValue; }
        }
        public string PriceCode
        {
            get { return msPriceCode; }
        }
        public int RealDecimals
        {
            get { return miRealDecimals; }
        }
        public VPT VPT
        {
            get { return moVPT; }
        }

        public Price? MinCabPrice
        {
            get { return moMinCabPrice; }
        }

        public int YieldBasis
        {
            get { return miYieldBasis; }
        }

        public double YieldParValue
        {
            get { return mdblYieldParValue; }
        }

        public double YieldPaymentsPerYear
        {
            get { return mdblYieldPaymentsPerYear; }
        }

        public double YieldRate
        {
            get { return mdblYieldRate; }
        }

        public double YieldRedemption
        {
            get { return mdblYieldRedemption; }
        }

        public int YieldValueDenominator
        {
            get { return miYieldValueDenominator; }
        }

        public int YieldYears
        {
            get { return miYieldYears; }
        }

        /// <summary>
        /// Registers a topic and immediately offers it every current snapshot. A null topic returns
        /// false and changes nothing; any other topic returns true.
        /// </summary>
        public bool TryAddTopic(TopicMarket oTopic)
        {
            bool blnResult = false;
            if (oTopic != null)
            {
                moTopicList[oTopic.TopicID] = oTopic;
                // While disconnected nothing is sent. The ConnectionVerified handler sends the
                // request and the subscription once the connection is confirmed.
                if (RTDServer.IsConnected)
                {
                    RequestMarketDetails();
                    UpdateSubscription();
                }
                // The non-short-circuit | calls TryRaiseNewValue for all five snapshots even after
                // one succeeds, so the topic gets every value it can take. Only when none accepts
                // is the field reported as invalid.
                if (!(oTopic.TryRaiseNewValue(this) | oTopic.TryRaiseNewValue(Depth()) | oTopic.TryRaiseNewValue(Trade()) | oTopic.TryRaiseNewValue(Settlement()) | oTopic.TryRaiseNewValue(HighLow())))
                {
                    oTopic.RaiseInvalidField();
                }
                blnResult = true;
            }

            return blnResult;
        }

        /// <summary>
        /// Returns true only when a request was actually sent. Later calls return false until a
        /// disconnect clears the flag.
        /// </summary>
        private bool RequestMarketDetails()
        {
            bool blnResult = false;
            if (mblnDetailsRequested == false)
            {
                mblnDetailsRequested = true;
                MsgRTDMarketDetailsRequest loRequest = new MsgRTDMarketDetailsRequest(ExchangeID, ContractID, MarketID);
                moRTDServer.SendMessage(loRequest);
                blnResult = true;
            }
            return blnResult;
        }

        /// <summary>
        /// Merges what all topics need. Levels become Ten if any topic asks for Ten, otherwise One.
        /// The buffer comes from the last topic, in enumeration order, whose buffer is not None.
        /// For example, topics asking One/None and Ten/B yield Ten and B, and no topics yield One
        /// and None. The merged pair is stored and sent only when it differs from the last pair
        /// sent or force is true.
        /// </summary>
        private void UpdateSubscription(bool force = false)
        {
            DepthLevels loDepthLevel = DepthLevels.One;
            DepthBuffer loDepthBuffer = DepthBuffer.None;
            foreach (TopicMarket loMarket in moTopicList.Values)
            {
                if (loMarket.DepthLevels == DepthLevels.Ten)
                {
                    loDepthLevel = DepthLevels.Ten;
                }
                if (loMarket.DepthBuffer != DepthBuffer.None)
                {
                    loDepthBuffer = loMarket.DepthBuffer;
                }
            }
            if (force == true || menDepthBuffer != loDepthBuffer || menDepthLevels != loDepthLevel)
            {
                menDepthBuffer = loDepthBuffer;
                menDepthLevels = loDepthLevel;
                moRTDServer.SendMessage(new MsgRTDMarketDepthSubscribe(ExchangeID, ContractID, MarketID, menDepthBuffer, menDepthLevels));
            }
        }


        /// <summary>
        /// Removes a topic and shrinks the subscription to what the other topics still need. If it
        /// was the last topic, a market remove message is sent. An unknown ID returns false and
        /// sends nothing.
        /// </summary>
        public bool RemoveTopic(int topicID)
        {
            bool blnResult = false;
            if (moTopicList.TryGetValue(topicID, out TopicMarket oTopic) == true)
            {
                moTopicList.Remove(topicID);
                UpdateSubscription();
                if (moTopicList.Count == 0)
                {
                    moRTDServer.SendMessage(new MsgRTDMarketRemove(ExchangeID, ContractID, MarketID));
                }
                blnResult = true;
            }
            return blnResult;
        }

        /// <summary>
        /// Clears the request flag so the details are asked for again on the next verified
        /// connection, and sets every topic to an empty value.
        /// </summary>
        private void moRTDServer_Disconnected(string reason)
        {
            mblnDetailsRequested = false;
            foreach (TopicMarket loTopic in moTopicList.Values)
            {
                loTopic.RaiseEmptyValue();
            }
        }

        /// <summary>
        /// Sends the details request if none has gone out on this connection. Then resends the
        /// depth subscription with force, even when buffer and levels match the last ones sent.
        /// </summary>
        private void moRTDServer_ConnectionVerified(object sender, EventArgs e)
        {
            RequestMarketDetails();
            UpdateSubscription(true);
        }

        /// <summary>
        /// Drops all topics and recomputes the subscription, which becomes One and None. Unlike
        /// RemoveTopic, it sends no market remove message.
        /// </summary>
        public void ClearTopics()
        {
            moTopicList.Clear();
            UpdateSubscription();
        }

        #region IDisposable Support
        /// <summary>
        /// Guards against repeated Dispose calls. It is set on any call, while mbDisposed is set
        /// only when disposing is true.
        /// </summary>
        private bool disposedValue = false;

        /// <summary>
        /// Uruchom zadania w celu wyczyszczenia zasobów zarządzanych.
        /// </summary>
        /// <param name="disposing">Określa, czy zasoby zarządzane mają być czyszczone.</param>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    // Removes this market's handlers from the server, so connection events no
                    // longer reach it.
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

        /// <summary>
        /// Wykonaj zadania zdefiniowane przez aplikację związane z uwalnianiem lub resetowaniem zasobów niezarządzanych.
        /// </summary>
        public void Dispose()
        {
            // Nie zmieniaj tego kodu. Umieść kod czyszczący w metodzie Dispose(bool disposing), zdefiniowanej powyżej.
            Dispose(true);
            // Tells the runtime not to run finalization for this instance.
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
