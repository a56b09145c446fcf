/*
 * Presents a spreader order whose entire state lives in one MsgOrderUpdateD message, which nearly
 * every overridden property reads straight through. CreateSubmit, CreateRevise and CreatePull
 * stage new values in that message and mark what response is pending. UpdateOrder and
 * ProcessOrderTrade fold incoming spreader updates into it and then call OnOrderUpdated.
 * OnOrderUpdated posts the message to the spreader host and appends a history entry.
 * ProcessOrderTradeLeg records leg fills and raises leg fill events, but it neither posts an
 * update nor records history. Every constructor forces the message's TimeType to Day and its
 * ActivationType to None, and gives the order its own history list, which RequestHistory later
 * hands out.
 */
using System;
using DALLEDEX.Api;
using System.Collections.Generic;
using DALLEDEX.APIPlus;
using DALLEDEX.Messages;
using DALLEDEX.T4Spreader.API;

namespace DALLEDEX.T4Spreader.Position
{
    /// <summary>
    /// Order implementation backed by a single update message rather than by separate fields, so
    /// changing a message field changes what the matching property reports.
    /// </summary>
    public class SpreaderOrder : Order
    {
        /// <summary>
        /// Holds every order field the properties return. The staging methods and the update
        /// methods write into this same instance, and OnOrderUpdated posts this instance inside its
        /// multi-message.
        /// </summary>
        private MsgOrderUpdateD mOrderUpdateMessage;
        /// <summary>
        /// The one speed object SubmissionSpeed returns, created once per order and never replaced.
        /// </summary>
        private readonly SpreaderOrderSpeed mOrderSpeed = new SpreaderOrderSpeed();
        private PerformanceTimer mPerformanceTimer;

        /// <summary>
        /// History entries gathered by OnOrderUpdated. Its Count before each Add supplies the
        /// entry's SequenceOrder, and RequestHistory passes the whole list to the history-loaded
        /// event.
        /// </summary>
        private OrderHistoryList mOrderHistory;

        /// <summary>
        /// Copy constructor. When neworderid is true, the copy gets a fresh upper-case GUID as its
        /// UniqueID, so the source and the copy are reported as different orders. When it is false,
        /// both share the source's ID.
        /// </summary>
        public SpreaderOrder(Host host, Account acct, Market mkt, SpreaderOrder order, bool neworderid = false)
            : base(host, acct, mkt, OrderType.Real)
        {
            // A copy of the source order's message, built from its current fields, so the TimeType
            // and ActivationType resets below, and a new UniqueID when one is requested, leave the
            // source order as it was.
            order.Update.Unprepared();
            mOrderUpdateMessage = new MsgOrderUpdateD(order.Update.LatestMessageVersion, order.Update.Bytes);

            // Only the copy's message is changed here, so the source order keeps its UniqueID.
            if (neworderid)
            {
                mOrderUpdateMessage.UniqueID = Guid.NewGuid().ToString().ToUpper();
            }

            // Applied after copying, so whatever time type and activation the source held, the
            // copy always starts as a Day order with no activation.
            mOrderUpdateMessage.TimeType = TimeType.Day;
            mOrderUpdateMessage.ActivationType = ActivationType.None;

            // The history list is never copied from the source, so a copied order starts with an
            // empty history whose first entry will get SequenceOrder 0.
            mOrderHistory = new OrderHistoryList(host, this);
        }

        /// <summary>
        /// Copy constructor that takes the new ID as a string. A null string keeps the source ID. A
        /// string that Guid.TryParse accepts is stored in hyphenated upper-case form, so the same
        /// GUID written in lower case or in braces ends up as one identical ID.
        /// </summary>
        public SpreaderOrder(Host host, Account acct, Market mkt, SpreaderOrder order, string sneworderid = null)
            : base(host, acct, mkt, OrderType.Real)
        {
            // Same copy step as the boolean overload: the message is rebuilt from the source's
            // current bytes before any field on it is altered.
            order.Update.Unprepared();
            mOrderUpdateMessage = new MsgOrderUpdateD(order.Update.LatestMessageVersion, order.Update.Bytes);

            if (sneworderid != null)
            {
                Guid orderid;

                // Parsing and reformatting, rather than storing sneworderid as given, keeps every
                // UniqueID in one canonical GUID text form.
                if (Guid.TryParse(sneworderid, out orderid))
                {
                    mOrderUpdateMessage.UniqueID = orderid.ToString().ToUpper();
                }
                else
                {
                    // At this point UniqueID still reads the ID copied from the source, which is
                    // why the trace can report it as the preserved value.
                    Tracing.WarnTrace("SpreaderOrder.SpreaderOrder(), New OrderID [{0}] for Spreader Order is invalid. Preserving current Order ID [{1}]",
                        sneworderid, UniqueID);
                }
            }

            // Runs whether or not the new ID was accepted, so the copy is a Day order with no
            // activation in every branch.
            mOrderUpdateMessage.TimeType = TimeType.Day;
            mOrderUpdateMessage.ActivationType = ActivationType.None;

            mOrderHistory = new OrderHistoryList(host, this);
        }


        /// <summary>
        /// Builds an order from an existing message or from scratch. With no message, a blank one
        /// is created with a fresh upper-case GUID as its UniqueID.
        /// </summary>
        public SpreaderOrder(Host host, Account acct, Market mkt, MsgOrderUpdateD msg = null)
            : base(host, acct, mkt, OrderType.Real)
        {
            if (msg == null)
            {
                mOrderUpdateMessage = new MsgOrderUpdateD();
                mOrderUpdateMessage.UniqueID = Guid.NewGuid().ToString().ToUpper();
            }
            else
            {
                // The caller's message object is kept by reference, not copied. The TimeType and
                // ActivationType assignments below, and every later staging or update call,
                // therefore change the caller's instance too.
                mOrderUpdateMessage = msg;
            }

            mOrderUpdateMessage.TimeType = TimeType.Day;
            mOrderUpdateMessage.ActivationType = ActivationType.None;

            mOrderHistory = new OrderHistoryList(host, this);
        }

        public MsgOrderUpdateD Update
        {
            get
            {
                return mOrderUpdateMessage;
            }
        }

        public override AccountCode AccountCode
        {
            get
            {
                return mOrderUpdateMessage.AccountCode;
            }
        }

        public override string AccountNumber
        {
            get
            {
                return mOrderUpdateMessage.AccountNumber;
            }
        }

        public override string AccountSvr
        {
            get
            {
                return mOrderUpdateMessage.AccountSvr;
            }
        }

        /// <summary>
        /// A new Activation is built on every read from Market and the message's ActivationType.
        /// The constructors and CreateSubmit set that type to None, and the submitted activation is
        /// kept in ActivationDetails instead.
        /// </summary>
        public override Activation Activation
        {
            get
            {
                return new Activation(Market, mOrderUpdateMessage.ActivationType);
            }
        }

        public override string AppID
        {
            get
            {
                return mOrderUpdateMessage.AppID;
            }
        }

        public override string AppName
        {
            get
            {
                return mOrderUpdateMessage.AppName;
            }
        }

        public override BillingFee BillingFee
        {
            get
            {
                return mOrderUpdateMessage.BillingFee;
            }
        }

        public override BuySell BuySell
        {
            get
            {
                return mOrderUpdateMessage.BuySell;
            }
        }

        public override CTI CTI
        {
            get
            {
                return mOrderUpdateMessage.CTI;
            }
        }

        public override OrderChange Change
        {
            get
            {
                return mOrderUpdateMessage.Change;
            }
        }

        /// <summary>
        /// Returns null whenever HasLimitPrice is false for the current PriceType, even if the
        /// message still holds a limit price. History entries and ActionPrice read this filtered
        /// value, not the raw message field.
        /// </summary>
        public override Price? CurrentLimitPrice
        {
            get
            {
                if (HasLimitPrice(PriceType))
                {
                    return mOrderUpdateMessage.CurrentLimitPrice;
                }
                else
                {
                    return null;
                }
            }
        }

        public override int CurrentMaxShow
        {
            get
            {
                return mOrderUpdateMessage.CurrentMaxShow;
            }
        }

        /// <summary>
        /// Same filtering as CurrentLimitPrice, but driven by HasStopPrice, so a price type without
        /// a stop reports null here.
        /// </summary>
        public override Price? CurrentStopPrice
        {
            get
            {
                if (HasStopPrice(PriceType))
                {
                    return mOrderUpdateMessage.CurrentStopPrice;
                }
                else
                {
                    return null;
                }
            }
        }

        /// <summary>
        /// IsStop picks the stop price; otherwise the limit price is used. The result is null when
        /// the chosen price does not apply to the PriceType, because it goes through the filtered
        /// getters above.
        /// </summary>
        public override Price? ActionPrice
        {
            get
            {
                if (IsStop)
                {
                    return CurrentStopPrice;
                }
                return CurrentLimitPrice;
            }
        }

        public override int CurrentVolume
        {
            get
            {
                return mOrderUpdateMessage.CurrentVolume;
            }
        }

        public override string CustomerReference
        {
            get
            {
                return mOrderUpdateMessage.CustomerReference;
            }
        }

        public override CustOrderHandlingInstType CustOrderHandlingInst
        {
            get
            {
                return mOrderUpdateMessage.CustOrderHandlingInst;
            }
        }

        public override AvgPriceIndicatorType AvgPriceIndicator
        {
            get
            {
                return mOrderUpdateMessage.AvgPriceIndicator;
            }
        }


        public override string AvgPriceGroupID
        {
            get
            {
                return mOrderUpdateMessage.AvgPriceGroupID;
            }
        }
        public override ClearingTradePriceType ClearingTradePriceType
        {
            get
            {
                return mOrderUpdateMessage.ClearingTradePriceType;
            }
        }



        public override string ExchangeID
        {
            get
            {
                return mOrderUpdateMessage.ExchangeID;
            }
        }

        public override string ExchangeLocation
        {
            get
            {
                return mOrderUpdateMessage.ExchangeLocation;
            }
        }

        public override string ExchangeLoginID
        {
            get
            {
                return mOrderUpdateMessage.ExchangeLoginID;
            }
        }

        public override string ExchangeOrderID
        {
            get
            {
                return mOrderUpdateMessage.ExchangeOrderID;
            }
        }

        public override string ExchangeSvr
        {
            get
            {
                return mOrderUpdateMessage.ExchangeSvr;
            }
        }

        public override DateTime ExchangeTime
        {
            get
            {
                return mOrderUpdateMessage.ExchangeTime;
            }
        }

        public override string ExecutingLoginID
        {
            get
            {
                return mOrderUpdateMessage.ExecutingLoginID;
            }
        }

        public override string FirstExchangeTag
        {
            get
            {
                return mOrderUpdateMessage.FirstExchangeTag;
            }
        }

        public override string LastExchangeTag
        {
            get
            {
                return mOrderUpdateMessage.LastExchangeTag;
            }
        }

        public override MasterType MasterType
        {
            get
            {
                return mOrderUpdateMessage.MasterType;
            }
        }

        public override string MemberAllocation
        {
            get
            {
                return mOrderUpdateMessage.MemberAllocation;
            }
        }

        /// <summary>
        /// Filtered like CurrentLimitPrice. CreateRevise compares against the raw message field,
        /// not against this getter.
        /// </summary>
        public override Price? NewLimitPrice
        {
            get
            {
                if (HasLimitPrice(PriceType))
                {
                    return mOrderUpdateMessage.NewLimitPrice;
                }
                else
                {
                    return null;
                }
            }
        }

        public override int NewMaxShow
        {
            get
            {
                return mOrderUpdateMessage.NewMaxShow;
            }
        }

        /// <summary>
        /// Filtered like CurrentStopPrice, through HasStopPrice on the current PriceType.
        /// </summary>
        public override Price? NewStopPrice
        {
            get
            {
                if (HasStopPrice(PriceType))
                {
                    return mOrderUpdateMessage.NewStopPrice;
                }
                else
                {
                    return null;
                }
            }
        }

        public override int NewVolume
        {
            get
            {
                return mOrderUpdateMessage.NewVolume;
            }
        }

        public override string OmnibusAccount
        {
            get
            {
                return mOrderUpdateMessage.OmnibusAccount;
            }
        }

        public override OpenClose OpenClose
        {
            get
            {
                return mOrderUpdateMessage.OpenClose;
            }
        }

        public override OrderLink OrderLink
        {
            get
            {
                return mOrderUpdateMessage.OrderLink;
            }
        }

        public override OrderSource OrderSource
        {
            get
            {
                return mOrderUpdateMessage.OrderSource;
            }
        }

        public override OrderSourceMethod OrderSourceMethod
        {
            get
            {
                return mOrderUpdateMessage.OrderSourceMethod;
            }
        }

        public override string OrdersLinked
        {
            get
            {
                return mOrderUpdateMessage.OrdersLinked;
            }
        }

        public override Origin Origin
        {
            get
            {
                return mOrderUpdateMessage.Origin;
            }
        }

        public override PriceType PriceType
        {
            get
            {
                return mOrderUpdateMessage.PriceType;
            }
        }

        public override PrimaryUserType PrimaryUser
        {
            get
            {
                return mOrderUpdateMessage.PrimaryUser;
            }
        }

        public override ResponsePending ResponsePending
        {
            get
            {
                return mOrderUpdateMessage.ResponsePending;
            }
        }

        public override string RoutingUserID
        {
            get
            {
                return mOrderUpdateMessage.RoutingUserID;
            }
        }

        public override string RoutingUsername
        {
            get
            {
                return mOrderUpdateMessage.RoutingUserName;
            }
        }

        public override string SessionID
        {
            get
            {
                return mOrderUpdateMessage.SessionID;
            }
        }

        public override OrderStatus Status
        {
            get
            {
                return mOrderUpdateMessage.Status;
            }
        }

        public override string StatusDetail
        {
            get
            {
                return mOrderUpdateMessage.StatusDetail;
            }
        }

        /// <summary>
        /// Not taken from the message: the same SpreaderOrderSpeed instance is returned on every
        /// read.
        /// </summary>
        public override OrderSpeed SubmissionSpeed
        {
            get
            {
                return mOrderSpeed;
            }
        }

        public override DateTime SubmitTime
        {
            get
            {
                return mOrderUpdateMessage.SubmitTime;
            }
        }

        public override string Tag
        {
            get
            {
                return mOrderUpdateMessage.Tag;
            }
        }

        /// <summary>
        /// Appends the spread's synthetic ID after a colon when the market is a SpreaderMarket. For
        /// example, UniqueID "U" with SyntheticID "S" gives "U:S". With a null market, or one of
        /// another type, it is just the UniqueID.
        /// </summary>
        public override string TagRelationID
        {
            get
            {
                string relationtag = "";
                if (Market != null)
                {
                    SpreaderMarket sm = Market as SpreaderMarket;
                    if (sm != null)
                    {
                        relationtag = ":" + sm.SpreadDefinition.SyntheticID;
                    }
                }
                return mOrderUpdateMessage.UniqueID + relationtag;
            }
        }

        public override DateTime Time
        {
            get
            {
                return mOrderUpdateMessage.Time;
            }
        }

        public override TimeType TimeType
        {
            get
            {
                return mOrderUpdateMessage.TimeType;
            }
        }

        public override int TotalFillVolume
        {
            get
            {
                return mOrderUpdateMessage.TotalFillVolume;
            }
        }

        public override DateTime TradeDate
        {
            get
            {
                return mOrderUpdateMessage.TradeDate;
            }
        }

        public override string TraderAllocation
        {
            get
            {
                return mOrderUpdateMessage.TraderAllocation;
            }
        }

        public override Price? TrailPrice
        {
            get
            {
                return mOrderUpdateMessage.TrailPrice;
            }
        }

        public override string UniqueID
        {
            get
            {
                return mOrderUpdateMessage.UniqueID;
            }
        }

        public override string UserAddress
        {
            get
            {
                return mOrderUpdateMessage.UserAddress;
            }
        }

        public override string UserID
        {
            get
            {
                return mOrderUpdateMessage.UserID;
            }
        }

        public override string UserSvr
        {
            get
            {
                return mOrderUpdateMessage.UserSvr;
            }
        }

        public override string Username
        {
            get
            {
                return mOrderUpdateMessage.UserName;
            }
        }

        public override int WorkingVolume
        {
            get
            {
                return mOrderUpdateMessage.WorkingVolume;
            }
        }

    
        public override string SMPID
        {
            get { return mOrderUpdateMessage.SMPID; }
        }

        public override string AuthorizedTraderID
        {
            get { return mOrderUpdateMessage.AuthorizedTraderID; }
        }

        public override Dictionary<string, string> InstructionExtra
        {
            get
            {
                    return mOrderUpdateMessage.InstructionExtra;
            }
        }

        public override string ATSRegulatoryID
        {
            get
            {
                return "";
            }
        }

        public override int MaxVolume
        {
            get
            {
                return mOrderUpdateMessage.MaxVolume;
            }
        }

        public override void AddTrade(Price poPrice, int piVolume, string psTradeID)
        {
            // Do Nothing
        }

        public override void UpdateTag(string psTag)
        {
            // Do Nothing
        }

        /// <summary>
        /// The event is raised on a thread-pool thread, possibly after this call returns, so
        /// handlers can't assume they run on the caller's thread. They receive the live list, which
        /// OnOrderUpdated may still be appending to.
        /// </summary>
        public override void RequestHistory()
        {
            System.Threading.ThreadPool.QueueUserWorkItem(state => RaiseHistoryLoaded(mOrderHistory));
        }


        /// <summary>
        /// Applies a status update from the spreader, then posts it and records it in history
        /// through OnOrderUpdated.
        /// </summary>
        public void UpdateOrder(SpreaderOrderUpdate update)
        {
            // Make sure all the top level values in the update message are correct
            mOrderUpdateMessage.Change = update.Change;
            // These fields are overwritten unconditionally, so a null string or default time in
            // the update replaces the value the order held before.
            mOrderUpdateMessage.ExchangeTime = update.ExchangeTime;
            mOrderUpdateMessage.Status = update.Status;
            mOrderUpdateMessage.ResponsePending = update.ResponsePending;
            mOrderUpdateMessage.StatusDetail = update.StatusDetail;
            mOrderUpdateMessage.Time = update.Time;
            mOrderUpdateMessage.WorkingVolume = update.WorkingVolume;
            mOrderUpdateMessage.TotalFillVolume = update.TotalFillVolume;
            mOrderUpdateMessage.ExchangeSvr = update.ExchangeSvr;
            mOrderUpdateMessage.AccountSvr = update.AccountSvr;
            mOrderUpdateMessage.UserSvr = update.UserSvr;
            mOrderUpdateMessage.UserName = update.UserName;
            // The nullable fields are applied only when present, so an update without, say,
            // CurrentVolume keeps the previous volume rather than resetting it to zero.
            if (update.SubmitTime.HasValue) mOrderUpdateMessage.SubmitTime = update.SubmitTime.Value;
            if (update.CurrentLimitPrice.HasValue) mOrderUpdateMessage.CurrentLimitPrice = update.CurrentLimitPrice.Value;
            if (update.CurrentStopPrice.HasValue) mOrderUpdateMessage.CurrentStopPrice = update.CurrentStopPrice.Value;
            if (update.CurrentVolume.HasValue) mOrderUpdateMessage.CurrentVolume = update.CurrentVolume.Value;
            if (update.CurrentMaxShow.HasValue) mOrderUpdateMessage.CurrentMaxShow = update.CurrentMaxShow.Value;

            // Passes on the Change just copied from the update. OnOrderUpdated writes it back into
            // the message before posting.
            OnOrderUpdated(mOrderUpdateMessage.Change);
        }


        /// <summary>
        /// Publishes the current message state twice: once to the host as an order update, and once
        /// as an entry appended to this order's history. Each half has its own try block, so a
        /// failure while posting still lets the history entry be recorded, and the other way round.
        /// Errors are only traced and never reach the caller.
        /// </summary>
        private void OnOrderUpdated(OrderChange change)
        {
            try
            {
                // post update event

                // setup task order change type before sending
                mOrderUpdateMessage.Change = change;

                // The single-order message is wrapped in a multi-order message for this account
                // and market. Historical is false so the update is treated as live, not replayed.
                // Posting is asynchronous, so this method does not wait for the host to handle it.
                var msg = new MsgOrderUpdateMultiD();
                msg.AccountID = mOrderUpdateMessage.AccountID;
                msg.MarketID = mOrderUpdateMessage.MarketID;
                msg.Historical = false;
                msg.List.Add(mOrderUpdateMessage);
                Spreader.SpreaderHost.PostMessage(msg, MessagePost.Asynchronous);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("SpreaderOrder.OnOrderUpdated(), [{0}], Error posting update message to host: {1}", UniqueID, ex);
            }

            // Builds the history entry from this order's properties, not from the raw message. As
            // a result, limit and stop prices are already null where the PriceType has none, and
            // Activation is rebuilt on each read.
            try
            {
                var msg = new DALLEDEX.Messages.MsgOrderHistory2();
                // Market and Account must be set here. If either is null, the exception is caught
                // below and no history entry is added for this update.
                msg.MarketID = Market.MarketID;
                msg.AccountID = Account.AccountID;
                msg.UniqueID = UniqueID;

                var msgItem = new DALLEDEX.Messages.MsgOrderHistoryItem2();
                msg.Add(msgItem);

                msgItem.Time = Time;
                msgItem.ExchangeTime = ExchangeTime;
                msgItem.Change = Change;
                msgItem.Status = Status;
                msgItem.StatusDetail = StatusDetail;
                msgItem.ResponsePending = ResponsePending;
                msgItem.ExchangeOrderID = ExchangeOrderID;
                msgItem.TradeDate = TradeDate;
                msgItem.ExchangeID = ExchangeID;
                msgItem.ExchangeLoginID = ExchangeLoginID;
                msgItem.ExecutingLoginID = ExecutingLoginID;
                msgItem.UserID = UserID;
                msgItem.Username = Username;
                msgItem.UserAddress = UserAddress;
                msgItem.SessionID = SessionID;
                msgItem.AppID = AppID;
                msgItem.AppName = AppName;
                msgItem.PriceType = PriceType;
                msgItem.TimeType = TimeType;
                msgItem.CurrentVolume = CurrentVolume;
                msgItem.CurrentLimitPrice = CurrentLimitPrice;
                msgItem.CurrentStopPrice = CurrentStopPrice;
                msgItem.NewVolume = NewVolume;
                msgItem.NewLimitPrice = NewLimitPrice;
                msgItem.NewStopPrice = NewStopPrice;
                msgItem.Tag = Tag;
                msgItem.TotalFillVolume = TotalFillVolume;
                msgItem.WorkingVolume = WorkingVolume;
                // Read before the Add at the end of this block, so entries are numbered from 0.
                // For example, the third recorded update gets SequenceOrder 2.
                msgItem.SequenceOrder = mOrderHistory.Count;
                msgItem.ExchangeSvr = ExchangeSvr;
                msgItem.AccountSvr = AccountSvr;
                msgItem.UserSvr = UserSvr;
                msgItem.ActivationType = Activation.Type;
                msgItem.ActivationValue = Activation.ToNonJSONFormat();
                msgItem.ActivationDetails = Activation.ToInvariant();
                msgItem.TrailPrice = TrailPrice;
                msgItem.CurrentMaxShow = CurrentMaxShow;
                msgItem.NewMaxShow = NewMaxShow;
                msgItem.BuySell = BuySell;
                msgItem.OpenClose = OpenClose;
                msgItem.AccountNumber = AccountNumber;
                msgItem.CTI = CTI;
                msgItem.Origin = Origin;
                msgItem.AccountCode = AccountCode;
                msgItem.MemberAllocation = MemberAllocation;
                msgItem.TraderAllocation = TraderAllocation;
                msgItem.CustomerReference = CustomerReference;
                // Trail revision values, exchange tags, group and client order tags get fixed zero
                // or empty values here. The history entry therefore does not carry what the
                // message holds for them, and AppType is always recorded as Human.
                msgItem.TrailRevisionInterval = 0;
                msgItem.TrailRevisionChange = 0;
                msgItem.OrderLink = OrderLink;
                msgItem.OrdersLinked = OrdersLinked;
                msgItem.SubmitTime = SubmitTime;
                msgItem.BillingFee = BillingFee;
                msgItem.OmnibusAccount = OmnibusAccount;
                msgItem.FirstExchangeTag = "";
                msgItem.LastExchangeTag = "";
                msgItem.ExecutingGroupID = "";
                msgItem.PrimaryUser = PrimaryUser;
                msgItem.RoutingUserID = RoutingUserID;
                msgItem.RoutingUsername = RoutingUsername;
                msgItem.ExchangeLocation = ExchangeLocation;
                msgItem.OrderSource = OrderSource;
                msgItem.OrderSourceMethod = OrderSourceMethod;
                msgItem.AppType = ApplicationType.Human;
                msgItem.MasterType = MasterType;
                msgItem.TagClOrdID = "";
                msgItem.TagOrigClOrdID = "";
                msgItem.TagRelationID = TagRelationID;
                // Added only after every field is filled. An exception while building the item
                // leaves the history unchanged, with no half-built entry.
                mOrderHistory.Add(new OrderHistoryReal(Host, this, msgItem));
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("SpreaderOrder.OnOrderUpdated(), [{0}], Error updating order history: {1}", UniqueID, ex);
            }
        }

        /// <summary>
        /// Records a fill on the spread order. It copies the update's status fields, adds the trade
        /// to the message and to Trades, and raises the fill event. Only then does it post and
        /// record the update, and finally it raises the generic order-update event. Everything is
        /// in one try block, so an exception at any step skips the steps after it and is only
        /// traced.
        /// </summary>
        public void ProcessOrderTrade(SpreaderOrderUpdate update, Trade trade)
        {
            try
            {
                // Unlike UpdateOrder, the nullable fields of the update (prices, volume, max show,
                // submit time) are ignored here, so they keep their earlier values.
                mOrderUpdateMessage.Change = update.Change;
                mOrderUpdateMessage.ExchangeTime = update.ExchangeTime;
                mOrderUpdateMessage.Status = update.Status;
                mOrderUpdateMessage.ResponsePending = update.ResponsePending;
                mOrderUpdateMessage.StatusDetail = update.StatusDetail;
                mOrderUpdateMessage.Time = update.Time;
                mOrderUpdateMessage.WorkingVolume = update.WorkingVolume;
                mOrderUpdateMessage.TotalFillVolume = update.TotalFillVolume;
                mOrderUpdateMessage.ExchangeSvr = update.ExchangeSvr;
                mOrderUpdateMessage.AccountSvr = update.AccountSvr;
                mOrderUpdateMessage.UserSvr = update.UserSvr;
                mOrderUpdateMessage.UserName = update.UserName;

                // add trade to order message
                var ordertrade = mOrderUpdateMessage.Trades.Add(mOrderUpdateMessage.Trades.Count, trade.Volume, trade.Price, trade.ResidualVolume,
                    trade.Time, trade.ExchangeTradeID, trade.ExchangeTime,
                    trade.ContraTrader, trade.ContraBroker, trade.TradeDate);

                // Update is called right after Add so that the fill event raised next sees the
                // trade collection already refreshed.
                Trades.Add(trade);
                Trades.Update();

                RaiseOrderFill(trade);

                Tracing.InfoTrace("SpreaderOrder.ProcessOrderTrade(), [{0}]", mOrderUpdateMessage.UniqueID);


                // Always posts the update as Filled, overriding whatever Change the incoming
                // update carried, and records it in history with that change.
                OnOrderUpdated(OrderChange.Filled);

                // report as updated
                RaiseOrderUpdate();

            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("SpreaderOrder.ProcessOrderTrade(), [{0}], Error: {1}", mOrderUpdateMessage.UniqueID, ex);
            }
        }

        /// <summary>
        /// Records one leg's fill against this spread order. The server and user fields come from
        /// the leg order, the trade is added to the message's TradeLegs, and a leg fill event is
        /// raised. Status, volumes and history are not touched, and nothing is posted to the host.
        /// </summary>
        public void ProcessOrderTradeLeg(Order order, Trade trade, int legIndex)
        {
            try
            {
                mOrderUpdateMessage.ExchangeSvr = order.ExchangeSvr;
                mOrderUpdateMessage.AccountSvr = order.AccountSvr;
                mOrderUpdateMessage.UserSvr = order.UserSvr;
                mOrderUpdateMessage.UserName = order.Username;

                // add tradeleg
                var ordertradeleg = mOrderUpdateMessage.TradeLegs.Add(mOrderUpdateMessage.TradeLegs.Count, legIndex,
                    trade.Volume, trade.Price, trade.Time,
                    trade.ExchangeTradeID, trade.ExchangeTime,
                    trade.ContraTrader, trade.ContraBroker,
                    trade.ResidualVolume, trade.TradeDate);

                // The leg is looked up by the stored trade leg's LegIndex. An index outside
                // Market.Legs throws, and the catch below only traces it, after the trade leg has
                // already been added to the message but before it reaches Trades.
                MarketLeg marketleg = Market.Legs[ordertradeleg.LegIndex];
                var tradeleg = new TradeLegReal(Spreader.Host, this, marketleg, ordertradeleg);
                Trades.AddLeg(tradeleg);

                RaiseOrderFillLeg(tradeleg);

                Tracing.InfoTrace("SpreaderOrder.ProcessOrderTradeLeg(), [{0}]", mOrderUpdateMessage.UniqueID);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("SpreaderOrder.ProcessOrderTradeLeg(), [{0}], Error: {1}", mOrderUpdateMessage.UniqueID, ex);
            }
        }

        /// <summary>
        /// True only when the order has at least one trade and every trade has Volume -1. For
        /// example, trade volumes [-1, -1] give true, [-1, 5] give false, and no trades at all
        /// gives false.
        /// </summary>
        public bool isOrderBusted()
        {
            if (Trades.Trades.Count > 0)
            {
                foreach (Trade t in Trades.Trades)
                {
                    if (t.Volume != -1)
                        return false;
                }
                return true;
            }

            return false;
        }


        /// <summary>
        /// Stages a new submission in the message from the action and routing details. NewVolume
        /// and WorkingVolume both take the action's Volume, the order is forced to Day, and
        /// ResponsePending is set to New. It always returns true; nothing here checks the action's
        /// values.
        /// </summary>
        public bool CreateSubmit(OrderSubmitAction poAction, OrderSource penOrderSource, OrderSourceMethod penOrderSourceMethod, ApplicationType penAppType, string psATSRegulatoryID)
        {
            mOrderUpdateMessage.MarketID = Market.MarketID;
            mOrderUpdateMessage.ExchangeID = Market.Exchange.ExchangeID;
            mOrderUpdateMessage.AccountID = Account.AccountID;
            mOrderUpdateMessage.NewVolume = poAction.Volume;
            mOrderUpdateMessage.NewLimitPrice = poAction.LimitPrice;
            mOrderUpdateMessage.NewStopPrice = poAction.StopPrice;
            mOrderUpdateMessage.BuySell = poAction.BuySell;
            mOrderUpdateMessage.PriceType = poAction.PriceType;
            mOrderUpdateMessage.TimeType = TimeType.Day;
            mOrderUpdateMessage.OpenClose = poAction.OpenClose;
            mOrderUpdateMessage.Tag = poAction.Tag;
            mOrderUpdateMessage.ResponsePending = ResponsePending.New;
            mOrderUpdateMessage.WorkingVolume = poAction.Volume;
            // Trail fields are written only when the action has a trail price, and then with fixed
            // revision values. Without one, any trail price already in the message is left as it
            // was.
            if (poAction.TrailPrice.HasValue)
            {
                mOrderUpdateMessage.TrailPrice = poAction.TrailPrice;
                mOrderUpdateMessage.TrailRevisionInterval = 10;
                mOrderUpdateMessage.TrailRevisionChange = 1;
            }
            // The message keeps ActivationType None while the action's activation is stored as
            // text in ActivationDetails. When that activation is anything other than None, the
            // status is set to Released, which CreateRevise and CreatePull also accept as a state
            // that can be changed.
            mOrderUpdateMessage.ActivationType = ActivationType.None;
            mOrderUpdateMessage.ActivationDetails = poAction.Activation.ToInvariant();
            mOrderUpdateMessage.NewMaxShow = poAction.MaxShow;
            mOrderUpdateMessage.ExchangeLoginID = poAction.RoutingUserExchangeLoginID;
            mOrderUpdateMessage.ExchangeLocation = poAction.RoutingUserExchangeLocation;
            mOrderUpdateMessage.AccountNumber = poAction.RoutingAccountNumber;
            mOrderUpdateMessage.CTI = poAction.RoutingAccountCTI;
            mOrderUpdateMessage.Origin = poAction.RoutingAccountOrigin;
            mOrderUpdateMessage.AccountCode = poAction.RoutingAccountCode;
            mOrderUpdateMessage.BillingFee = poAction.RoutingAccountBillingFee;
            mOrderUpdateMessage.MemberAllocation = poAction.RoutingAccountMemberAllocation;
            mOrderUpdateMessage.TraderAllocation = poAction.RoutingAccountTraderAllocation;
            mOrderUpdateMessage.CustomerReference = poAction.RoutingAccountCustomerReference;
            mOrderUpdateMessage.OmnibusAccount = poAction.RoutingAccountOmnibusAccount;
            if (poAction.Activation.Type != ActivationType.None)
            {
                mOrderUpdateMessage.Status = OrderStatus.Released;
            }
            if (poAction.PrimaryUser)
            {
                mOrderUpdateMessage.PrimaryUser = PrimaryUserType.Yes;
            }
            else
            {
                mOrderUpdateMessage.PrimaryUser = PrimaryUserType.No;
            }
            // Without a user on the action, the user fields are cleared to empty strings rather
            // than left as they were.
            if (poAction.User != null)
            {
                mOrderUpdateMessage.UserID = poAction.User.UserID;
                mOrderUpdateMessage.UserName = poAction.User.Username;
            }
            else
            {
                mOrderUpdateMessage.UserID = "";
                mOrderUpdateMessage.UserName = "";
            }
            mOrderUpdateMessage.OrderSource = penOrderSource;
            mOrderUpdateMessage.OrderSourceMethod = penOrderSourceMethod;
            mOrderUpdateMessage.AppType = penAppType;
            mOrderUpdateMessage.ATSRegulatoryID = psATSRegulatoryID;


            return true;
        }
        /// <summary>
        /// Stages a revision, and only when the order is working or Released and no earlier
        /// response is pending. Each field is compared with the action, and only the differing ones
        /// are written. It returns true if anything changed, in which case ResponsePending becomes
        /// Revision and later revise or pull requests are refused until it is cleared.
        /// </summary>
        public bool CreateRevise(OrderReviseAction poAction)
        {
            bool bRet = false;

            // Released counts here even when IsWorking is false, so an order held for activation
            // can still be revised.
            if (IsWorking || mOrderUpdateMessage.Status == OrderStatus.Released)
            {
                if (ResponsePending == ResponsePending.None)
                {
                    // change volume?
                    if (mOrderUpdateMessage.NewVolume != poAction.Volume)
                    {
                        mOrderUpdateMessage.NewVolume = poAction.Volume;
                        bRet = true;
                    }

                    // change limit price?
                    if (!(mOrderUpdateMessage.NewLimitPrice.Equals(poAction.LimitPrice)))
                    {
                        mOrderUpdateMessage.NewLimitPrice = poAction.LimitPrice;
                        bRet = true;
                    }

                    // change stop price?
                    if (!(mOrderUpdateMessage.NewStopPrice.Equals(poAction.StopPrice)))
                    {
                        mOrderUpdateMessage.NewStopPrice = poAction.StopPrice;
                        bRet = true;
                    }

                    // change trail price?
                    if (!(mOrderUpdateMessage.TrailPrice.Equals(poAction.TrailPrice)))
                    {
                        mOrderUpdateMessage.TrailPrice = poAction.TrailPrice;
                        bRet = true;
                    }

                    // change activation type?
                    if (poAction.Activation.Type != ActivationType.Unknown)
                    {
                        if (mOrderUpdateMessage.ActivationDetails != poAction.Activation.ToInvariant())
                        {
                            mOrderUpdateMessage.ActivationDetails = poAction.Activation.ToInvariant();
                            bRet = true;
                        }
                    }

                    // change qty show?
                    if (!(mOrderUpdateMessage.NewMaxShow == poAction.MaxShow))
                    {
                        mOrderUpdateMessage.NewMaxShow = poAction.MaxShow;
                        bRet = true;
                    }

                    // if anything we want to change, set what ever is left
                    if (bRet)
                    {
                        if (poAction.User != null)
                        {
                            mOrderUpdateMessage.UserID = poAction.User.UserID;
                            mOrderUpdateMessage.UserName = poAction.User.Username;
                        }
                        else
                        {
                            mOrderUpdateMessage.UserID = "";
                            mOrderUpdateMessage.UserName = "";
                        }
                        mOrderUpdateMessage.ResponsePending = ResponsePending.Revision;
                    }
                    else
                    {
                        Tracing.InfoTrace("SpreaderOrder.CreateRevise(), [{0}], No changes made to order.", UniqueID);
                    }

                }
                else
                {
                    Tracing.InfoTrace("SpreaderOrder.CreateRevise(), [{0}], Still waiting for response [{1}]", UniqueID, ResponsePending);
                }
            }
            else
            {
                Tracing.InfoTrace("SpreaderOrder.CreateRevise(), [{0}], Order not working.", UniqueID);
            }

            return bRet;
        }

        /// <summary>
        /// Stages a cancel under the same gating as CreateRevise, working or Released with nothing
        /// pending. It sets NewVolume to 0, marks ResponsePending as Pull and returns true. Nothing
        /// in the action except the user is read.
        /// </summary>
        public bool CreatePull(OrderReviseAction poAction)
        {
            bool bRet = false;

            if (IsWorking || mOrderUpdateMessage.Status == OrderStatus.Released)
            {
                if (ResponsePending == ResponsePending.None)
                {
                    // kill volume
                    mOrderUpdateMessage.NewVolume = 0;

                    if (poAction.User != null)
                    {
                        mOrderUpdateMessage.UserID = poAction.User.UserID;
                        mOrderUpdateMessage.UserName = poAction.User.Username;
                    }
                    else
                    {
                        mOrderUpdateMessage.UserID = "";
                        mOrderUpdateMessage.UserName = "";
                    }

                    bRet = true;
                    // Setting Pull here makes any further revise or pull return false until a
                    // response clears the pending flag.
                    mOrderUpdateMessage.ResponsePending = ResponsePending.Pull;
                }
                else
                {
                    Tracing.InfoTrace("SpreaderOrder.CreatePull(), [{0}], Still waiting for response [{1}]", UniqueID, ResponsePending);
                }
            }
            else
            {
                Tracing.InfoTrace("SpreaderOrder.CreatePull(), [{0}], Order not working.", UniqueID);
            }

            return bRet;
        }

        public MsgOrderSubmission2.Order AddSubmissionOrder(MsgOrderSubmission2 poMessage, ActivationType penActivation = ActivationType.Unknown)
        {
            mPerformanceTimer = new PerformanceTimer(true);

            return null;
        }

        public MsgOrderRevision2.Order AddRevisionOrder(MsgOrderRevision2 poMessage)
        {

            return null;
        }

        public MsgOrderPull2.Order AddPullOrder(MsgOrderPull2 poMessage)
        {
            return null;
        }

        private MsgOrderStatusRequest.Order AddStatusRequestOrder(MsgOrderStatusRequest poMessage)
        {
            return null;
        }
    }
}
