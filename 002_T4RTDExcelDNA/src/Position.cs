/*
 * Keeps the latest position figures for one account in one market and feeds them to the RTD topics
 * that display them. Topics join through TryAddTopic and leave through RemoveTopic, which together
 * track whether any of them is subscribed. ProcessPositionUpdate copies each MsgRTDPositionUpdate
 * into the fields once its market is resolved. It then asks every registered topic to pull its
 * value through the properties, several of which derive net, worst-case, combined profit and
 * average prices. Whether details have arrived decides if a topic lacking a value is told it is
 * empty or invalid, and Dispose detaches from the server and stops update processing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DALLEDEX;
using DALLEDEX.Messages;

namespace T4RTDExcelDNA
{
    class Position : IDisposable
    {
        private Account moAccount;
        private Market moMarket;
        private RtdServer moRTDServer;
        /// <summary>
        /// Registered topics keyed by TopicID; adding a topic with an ID already present replaces
        /// the earlier one, and every entry is offered new data after each accepted update.
        /// </summary>
        private Dictionary<int, TopicPosition> moTopicList = new Dictionary<int, TopicPosition>();

        /// <summary>
        /// Turns true with the first update that gets past the market lookup and is not reset in
        /// this class; until then topics that cannot produce a value are given an empty value
        /// rather than an invalid-field result.
        /// </summary>
        bool mblnProcessedDetails = false;
        /// <summary>
        /// True while at least one registered topic has Subscribe set; TryAddTopic only ever raises
        /// it, and RemoveTopic recomputes it from the topics left.
        /// </summary>
        bool mblnSubscribed = false;
        /// <summary>
        /// Set by Dispose(true) and checked by ProcessPositionUpdate, which then drops every later
        /// message.
        /// </summary>
        bool mbDisposed = false;


        private Price? moAverageOpenPrice = null;
        private int miBuys = 0;
        private int miSells = 0;
        private int miDayBuys = 0;
        private int miDaySells = 0;
        private int miWorkingBuys = 0;
        private int miWorkingSells = 0;
        private decimal? mdecUPL = null;
        private decimal? mdecRPL = null;

        private decimal? mdecUPLT = null;
        private decimal moOvernightUPL = 0;
        private Price? moTotalBuyFillPrice = null;
        private Price? moTotalSellFillPrice = null;
        private Price? moDayTotalBuyFillPrice = null;
        private Price? moDayTotalSellFillPrice = null;
        private Price? moTotalOpenPrice = null;
        private int miTotalOpenVolume = 0;
        private Price? moTotalOvernightPrice = null;
        private int miOvernightPosition;

        private decimal mdecMargin;
        private decimal mdecPrevMargin;
        private decimal mdecMP;
        private decimal mdecPremium;

        decimal? mdecUPLUSD = null;
        decimal? mdecUPLTUSD = null;
        decimal? mdecDayRPL = null;
        decimal? mdecDayRPLUSD = null;
        decimal? mdecDayUPL = null;
        decimal? mdecDayUPLUSD = null;
        decimal? mdecDayUPLT = null;
        decimal? mdecDayUPLTUSD = null;

        decimal? mdecUPLPrevDayHeldSettleSettle = null;
        decimal? mdecUPLCurDayHeldSettle = null;
        decimal? mdecUPLPrevDayMidPrice = null;
        decimal? mdecUPLCurDayMidPrice = null;
        decimal? mdecUPLPrevDayTheo = null;
        decimal? mdecUPLCurDayTheo = null;
        decimal mdecFeesAndCommissions;
        DateTime mdtTradeDate;

        public event EventHandler<TopicUpdateEventArgs> TopicUpdate;

        /// <summary>
        /// Constructor
        /// </summary>
        internal Position(RtdServer rtdserver, Account account)
        {
            moRTDServer = rtdserver;
            moAccount = account;

            // These handlers keep a reference from the server to this position until Dispose
            // removes them.
            moRTDServer.ConnectionVerified += new EventHandler(moRTDServer_ConnectionVerified);
            moRTDServer.Disconnected += new RtdServer.DisconnectedEventHandler(moRTDServer_Disconnected);
        }


        /// <summary>
        /// the RTD Server has disconnected
        /// </summary>
        void moRTDServer_Disconnected(string reason)
        {
            
        }

        /// <summary>
        /// the connection has been verified
        /// </summary>
        void moRTDServer_ConnectionVerified(object sender, EventArgs e)
        {
        }

        public bool ProcessedDetails => mblnProcessedDetails;

        public bool Subscribe => mblnSubscribed;


        #region Public Methods
        /// <summary>
        /// Try adding the topic to our Topic List for this Open Position
        /// </summary>
        public bool TryAddTopic(TopicPosition oTopic)
        {
            // Returns false only for a null topic; any other topic is stored and answered at once,
            // so the cell need not wait for the next position update before showing something.
            bool blnUpdate = false;
            if (oTopic != null)
            {
                // keep track if any of our topics is subscribed
                if (oTopic.Subscribe)
                {
                    mblnSubscribed = true;
                }
               

                // Indexer assignment rather than Add, so re-adding an ID overwrites the entry
                // instead of throwing.
                moTopicList[oTopic.TopicID] = oTopic;

                // try raising a new value event, we would have to wait for 
                // OnTopicUpdate in the RTD to do it, if we have the data, then we need
                // to give it to this topic right away
                if (!oTopic.TryRaiseNewValue(this))
                {
                    // Before any update has been processed the topic gets an empty value, meaning
                    // data is still pending; once details exist, a failed pull means the topic
                    // asks for something this position cannot give, so it gets an invalid-field
                    // result.
                    if (!ProcessedDetails)
                    {
                        oTopic.RaiseEmptyValue();
                    }
                    else
                    {
                        oTopic.RaiseInvalidField();
                    }
                }

                blnUpdate = true;
            }
            return blnUpdate;
        }

        /// <summary>
        /// Remove the topic from our list
        /// </summary>
        /// <param name="topicid"></param>
        public bool RemoveTopic(int topicid)
        {
            // Returns false when the ID is not registered, leaving the subscribed flag untouched.
            bool blnUpdate = false;
            TopicPosition topic;
            if (moTopicList.TryGetValue(topicid, out topic))
            {
                moTopicList.Remove(topicid);
                // The flag is rebuilt from scratch: cleared, then set again if any remaining topic
                // is subscribed, stopping at the first one found. With no topics left it stays
                // false.
                mblnSubscribed = false;
                foreach (TopicPosition t in moTopicList.Values)
                {
                    if (t.Subscribe)
                    {
                        mblnSubscribed = true;
                        break;
                    }
                }
                blnUpdate = true;
            }

            return blnUpdate;
        }


        internal int TopicCount => moTopicList.Count;

        #endregion

        #region Private methods

        /// <summary>
        /// handle the position update message
        /// </summary>
        internal void ProcessPositionUpdate(DALLEDEX.Messages.Message poMessage)
        {
            // A message of another type casts to null and is ignored, as is any message after
            // disposal.
            MsgRTDPositionUpdate oUpdate = poMessage as MsgRTDPositionUpdate;
            if (!mbDisposed)
            {
                if (oUpdate != null)
                {
                    //Get Market from MarketData if not already done
                    if (moMarket == null)
                    {
                        // The market is looked up once and cached; if the lookup fails, the whole
                        // update is discarded and the lookup is retried with the next message, so
                        // no field changes and no topic is notified until the market is known.
                        moRTDServer.MarketData.TryGetT4Market(oUpdate.MarketID, out moMarket);
                    }

                    //If Market != null
                    if (moMarket != null)
                    {
                        //First Update position data
                        miBuys = oUpdate.Buys;
                        miSells = oUpdate.Sells;
                        miDayBuys = oUpdate.DayBuys;
                        miDaySells = oUpdate.DaySells;
                        miWorkingBuys = oUpdate.WorkingBuys;
                        miWorkingSells = oUpdate.WorkingSells;
                        mdecUPL = oUpdate.UPL;
                        mdecRPL = oUpdate.RPL;
                        mdecUPLT = oUpdate.UPLT;
                        moOvernightUPL = oUpdate.OvernightUPL;
                        miTotalOpenVolume = oUpdate.TotalOpenVolume;
                        moTotalOvernightPrice = oUpdate.TotalOvernightPrice;
                        miOvernightPosition = oUpdate.OvernightPosition;
                        mdecMargin = oUpdate.Margin;
                        mdecPrevMargin = oUpdate.PrevMargin;
                        mdecMP = oUpdate.MP;
                        mdecPremium = oUpdate.Premium;
                        mdecUPLUSD = oUpdate.UPLUSD;
                        mdecUPLTUSD = oUpdate.UPLTUSD;
                        mdecDayRPL = oUpdate.DayRPL;
                        mdecDayRPLUSD = oUpdate.DayRPLUSD;
                        mdecDayUPL = oUpdate.DayUPL;
                        mdecDayUPLUSD = oUpdate.DayUPLUSD;
                        mdecDayUPLT = oUpdate.DayUPLT;
                        mdecDayUPLTUSD = oUpdate.DayUPLTUSD;

                        mdecUPLPrevDayHeldSettleSettle = oUpdate.UPLPrevDayHeldSettleSettle;
                        mdecUPLCurDayHeldSettle = oUpdate.UPLCurDayHeldSettle;
                        mdecUPLPrevDayMidPrice = oUpdate.UPLPrevDayMidPrice;
                        mdecUPLCurDayMidPrice = oUpdate.UPLCurDayMidPrice;
                        mdecUPLPrevDayTheo = oUpdate.UPLPrevDayTheo;
                        mdecUPLCurDayTheo = oUpdate.UPLCurDayTheo;
                        mdecFeesAndCommissions = oUpdate.FeesAndCommissions;
                        mdtTradeDate = oUpdate.TradeDate;

                        moTotalBuyFillPrice = oUpdate.TotalBuyFillPrice;
                        moTotalSellFillPrice = oUpdate.TotalSellFillPrice;
                        moDayTotalBuyFillPrice = oUpdate.DayTotalBuyFillPrice;
                        moDayTotalSellFillPrice = oUpdate.DayTotalSellFillPrice;
                        moTotalOpenPrice = oUpdate.TotalOpenPrice;
                        moAverageOpenPrice = oUpdate.AverageOpenPrice;

                        // Captured before the flag is set, so blnFirst is true only for the first
                        // accepted update.
                        bool blnFirst = !mblnProcessedDetails;

                        // we successfully received details, set this flag to true
                        mblnProcessedDetails = true;

                        // ok got the data, we should be able to update all of our topics
                        foreach (TopicPosition topic in moTopicList.Values)
                        {
                            // if we don't have anything to update, and this is the
                            // first batch of data, then we need to tell our
                            // dependant topics that we got nothing
                            if (!topic.TryRaiseNewValue(this))
                            {
                                // Only the first batch sends empty values; on later batches a
                                // topic that cannot produce a value keeps whatever it showed
                                // before.
                                if (blnFirst)
                                {
                                    topic.RaiseEmptyValue();
                                }
                            }
                        }

                    }                   
                }
            }
        }

        #endregion

        #region Position Properties

        public Account Account => moAccount;

        public Market Market => moMarket;

        #region Price Details
        public Price? AverageOpenPrice => moAverageOpenPrice;

        #endregion


        #region Position VOlume Details
        public int Buys => miBuys;

        public int Sells => miSells;

        public int DayBuys => miDayBuys;

        public int DaySells => miDaySells;

        public int WorkingBuys => miWorkingBuys;

        public int WorkingSells => miWorkingSells;

        #endregion



        public int Net => Buys - Sells;

        public int DayNet => DayBuys - DaySells;

        /// <summary>
        /// Position carried in from before today. Example: Buys 10 and Sells 4 give Net 6; DayBuys
        /// 3 and DaySells 1 give DayNet 2; PrevNet is 6 - 2 = 4.
        /// </summary>
        public int PrevNet => Net - DayNet;


        /// <summary>
        /// Largest position size reachable if working orders fill on one side only: all working
        /// buys added to Net, or all working sells taken away, as a magnitude. Example: Net 3,
        /// WorkingBuys 2, WorkingSells 10 gives Max(5, |3 - 10| = 7) = 7.
        /// </summary>
        public int Worst => Math.Max(this.Net + this.WorkingBuys, Math.Abs(this.Net - this.WorkingSells));




        #region UPL and RPL Details
        public decimal? UPL => mdecUPL;

        public decimal? RPL => mdecRPL;

        public decimal? UPLTrade => mdecUPLT;

        public decimal OvernightUPL => moOvernightUPL;

        public decimal? PL
        {
            get
            {
                // A missing side is treated as absent rather than making the total null; only both
                // missing gives null. Example: RPL 100 and UPL -30 give 70; RPL null and UPL -30
                // give -30. PLTrade, DayPL and DayPLTrade follow the same pattern with their own
                // inputs.
                if (RPL == null)
                {
                    return UPL;
                }
                else if (UPL == null)
                {
                    return RPL;
                }
                else
                {
                    return RPL + UPL;
                }

            }
        }

        public decimal? PLTrade
        {
            get
            {
                if (RPL == null)
                {
                    return UPLTrade;
                }
                else if (UPLTrade == null)
                {
                    return RPL;
                }
                else
                {
                    return RPL + UPLTrade;
                }
                    
            }
        }

        public decimal? DayPL
        {
            get
            {
                if (DayRPL == null)
                {
                    return DayUPL;
                }
                else if (DayUPL == null)
                {
                    return DayRPL;
                }
                else
                {
                    return DayRPL + DayUPL;
                }
            }
        }

        public decimal? DayPLTrade
        {
            get
            {
                if (DayRPL == null)
                {
                    return DayUPLTrade;
                }
                else if (DayUPLTrade == null)
                {
                    return DayRPL;
                }
                else
                {
                    return DayRPL + DayUPLTrade;
                }
             }
        }

        internal decimal? UPLUSD => mdecUPLUSD;

        internal decimal? UPLTUSD => mdecUPLTUSD;

        internal decimal? DayRPL => mdecDayRPL;

        internal decimal? DayRPLUSD => mdecDayRPLUSD;

        internal decimal? DayUPL => mdecDayUPL;

        internal decimal? DayUPLUSD => mdecDayUPLUSD;

        internal decimal? DayUPLTrade => mdecDayUPLT;
        internal decimal? DayUPLTUSD => mdecDayUPLTUSD;
        #endregion


        #region UPP Breakdown
        public decimal? UPLPrevDayHeldSettleSettle => mdecUPLPrevDayHeldSettleSettle;

        public decimal? UPLCurDayHeldSettle => mdecUPLCurDayHeldSettle;

        /// <summary>
        /// Uses lifted decimal? addition, so unlike PL the total is null as soon as either part is
        /// null; the same holds for UPLTotalMidPrice and UPLTotalTheo.
        /// </summary>
        public decimal? UPLTotalSettle => UPLCurDayHeldSettle + UPLPrevDayHeldSettleSettle;

        public decimal? UPLPrevDayMidPrice => mdecUPLPrevDayMidPrice;

        public decimal? UPLCurDayMidPrice => mdecUPLCurDayMidPrice;

        public decimal? UPLTotalMidPrice => UPLCurDayMidPrice + UPLPrevDayMidPrice;

        public decimal? UPLPrevDayTheo => mdecUPLPrevDayTheo;

        public decimal? UPLCurDayTheo => mdecUPLCurDayTheo;

        public decimal? UPLTotalTheo => UPLCurDayTheo + UPLPrevDayTheo;
        #endregion

        public decimal FeesAndCommissions => mdecFeesAndCommissions;

        public DateTime TradeDate => mdtTradeDate;

        #region Average Open Prices

        //via TotalBuyFillPrice/TotalSellFillPrice
        public Price? AverageLongPrice => (Buys>0 && TotalBuyFillPrice.HasValue) ? (TotalBuyFillPrice.Value / Buys):null;

        /// <summary>
        /// These averages divide a summed fill price by its fill count, guarded so a zero count or
        /// a missing total gives null instead of dividing by zero. Example: TotalSellFillPrice 450
        /// over Sells 3 gives 150; Sells 0 gives null. The long and day versions use their matching
        /// totals and counts.
        /// </summary>
        public Price? AverageShortPrice => (Sells>0 && TotalSellFillPrice.HasValue) ? (TotalSellFillPrice.Value/Sells): null;

        public Price? DayAverageLongPrice => (DayBuys > 0 && DayTotalBuyFillPrice.HasValue) ? (DayTotalBuyFillPrice.Value/ DayBuys) : null;

        public Price? DayAverageShortPrice => (DaySells>0 && DayTotalSellFillPrice.HasValue) ? (DayTotalSellFillPrice.Value/DaySells):null;

        #endregion

        public Price? TotalBuyFillPrice => moTotalBuyFillPrice;

        public Price? TotalSellFillPrice => moTotalSellFillPrice;

        public Price? DayTotalBuyFillPrice => moDayTotalBuyFillPrice;

        public Price? DayTotalSellFillPrice => moDayTotalSellFillPrice;

        public Price? TotalOpenPrice => moTotalOpenPrice;

        public int TotalOpenVolume => miTotalOpenVolume;

        public Price? TotalOvernightPrice => moTotalOvernightPrice;

        public int OvernightPosition => miOvernightPosition;

        public decimal Margin => mdecMargin;

        public decimal PrevMargin => mdecPrevMargin;

        public decimal MP => mdecMP;

        public decimal Premium => mdecPremium;

        #endregion

        #region IDisposable Support
        /// <summary>
        /// Guards against running the cleanup twice; separate from mbDisposed, which is what update
        /// processing checks.
        /// </summary>
        private bool disposedValue = false; //To detect redundant calls

        /// <summary>
        /// Only the disposing path detaches the server events and marks the position disposed;
        /// disposedValue is set on either path so a second call does nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                if (disposing)
                {
                    if (moRTDServer != null)
                    {
                        moRTDServer.ConnectionVerified -= moRTDServer_ConnectionVerified;
                        moRTDServer.Disconnected -= moRTDServer_Disconnected;
                    }
                    // From here on ProcessPositionUpdate leaves the stored values and topics
                    // unchanged.
                    mbDisposed = true;
                }

                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
