/*
 * Keeps the live state of one trading account for Excel RTD topics. Server messages for details,
 * update and notify are copied into fields, and every registered TopicAccount is then asked to
 * re-raise its value from this object. Position messages and position topics are routed to
 * Position objects keyed by market ID, which are created on first use. Talking to the server
 * depends on two flags: a details request is sent once per connection, and a subscribe message is
 * sent only when the combined subscription need changes or when the connection is re-verified.
 * Dispose unhooks the server events and sets mbDisposed, which the Process methods check before
 * using the message.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using DALLEDEX;
using DALLEDEX.Messages;

namespace T4RTDExcelDNA
{
	/// <summary>
	/// Holds account-level topics directly and position topics through Position objects, so topic
	/// IDs can live in either place.
	/// </summary>
	internal class Account : IDisposable
	{
		/// <summary>
		/// Raised by ProcessAccountNotify with a map of topic ID to UpdateData, and only when that
		/// map is non-empty.
		/// </summary>
		public event EventHandler<TopicUpdateEventArgs>? TopicUpdate;

		/// <summary>
		/// Becomes true with the first details message and never goes back to false, so TryAddTopic
		/// can tell "not loaded yet" from "field not available".
		/// </summary>
		public bool ProcessedDetails
		{
			get { return mblnProcessedDetails; }
		}

		public string AccountID
		{
			get { return msAccountID; }
		}

		public string Name
		{
			get { return msName; }
		}

		public string AccountNumber
		{
			get { return msNumber; }
		}

		public string Firm
		{
			get { return msFirm; }
		}

		public double LossLimit
		{
			get { return mdLossLimit; }
		}

		public double LossLimitPC
		{
			get { return mdLossLimitPercent; }
		}

		public double Margin
		{
			get { return mdMargin; }
		}

		public decimal? WorkingDelta
		{
			get { return mdWorkingDelta; }
		}

		public decimal? FilledDelta
		{
			get { return mdFilledDelta; }
		}

		/// <summary>
		/// Adding two decimal? values gives null if either is null, so the branches return
		/// whichever side is known. For example, filled 5 and working -2 gives 3, filled null and
		/// working 4 gives 4, and both null gives null.
		/// </summary>
		public decimal? Delta
		{
			get
			{
				if (FilledDelta != null && WorkingDelta != null)
				{
					return FilledDelta + WorkingDelta;
				}
				else if (FilledDelta != null)
				{
					return FilledDelta;
				}
				else if (WorkingDelta != null)
				{
					return WorkingDelta;
				}

				return null;
			}
		}

		public int MaxPosition
		{
			get { return miMaxPosition; }
		}

		public double MinBalance
		{
			get { return mdMinBalance; }
		}

		public double Balance
		{
			get { return mdBalance; }
		}

		public double Cash
		{
			get { return mdCash; }
		}

		public double NetEquity
		{
			get { return mdNetEquity; }
		}

		public double FeesAndCommissions
		{
			get { return mdFeesAndCommissions; }
		}

		public double Premium
		{
			get { return mdPremium; }
		}

		public double OvernightUPL
		{
			get { return mdOvernightUPL; }
		}

		public double RPL
		{
			get { return mdRPL; }
		}

		public double PL
		{
			get { return mdPL; }
		}

		public double UPL
		{
			get { return mdUPL; }
		}

		public AccountStatus Status
		{
			get { return meStatus; }
		}

		public int WarningThresholdLossLimit
		{
			get { return miWarningThresholdLL; }
		}

		public int WarningThresholdMargin
		{
			get { return miWarningThresholdMargin; }
		}

		public int WarningThresholdPL
		{
			get { return miWarningThresholdPL; }
		}

		public decimal ImportedNetLiq
		{
			get { return mdImportedNetLiq; }
		}

		public DateTime ImportedNetLiqDate
		{
			get { return mdtImportedNetLiqDate; }
		}

		public decimal PrevImportedNetLiq
		{
			get { return mdPrevImportedNetLiq; }
		}

		public DateTime PrevImportedNetLiqDate
		{
			get { return mdtPrevImportedNetLiqDate; }
		}

		public int WarningMargin
		{
			get { return miWarningMargin; }
		}

		public int WarningPL
		{
			get { return miWarningPL; }
		}

		public int WarningLL
		{
			get { return miWarningLL; }
		}

		public string WarningSummary
		{
			get { return msWarningSummary; }
		}

		public int WarningWorst
		{
			get { return miWarningWorst; }
		}

		/// <summary>
		/// Reads the same field as WarningThresholdLossLimit, so the two properties always agree.
		/// </summary>
		public int WarningThresholdLL
		{
			get { return miWarningThresholdLL; }
		}

		public int WarningThresholdWorst
		{
			get { return miWarningThresholdWorst; }
		}

		public int TotalWorkingOrders
		{
			get { return miTotalWorkingOrders; }
		}

		public int TotalWorkingQuantity
		{
			get { return miTotalWorkingQuantity; }
		}

		public int TotalDayBuys
		{
			get { return miTotalDayBuys; }
		}

		public int TotalDaySells
		{
			get { return miTotalDaySells; }
		}

		public AccountMode Mode
		{
			get { return meMode; }
		}

		public double SettlementPL
		{
			get { return mdSettlementPL; }
		}

		public string PLPercent
		{
			get { return msPLPercent; }
		}

		public double NetSettlementPL
		{
			get { return mdNetSettlementPL; }
		}

		public double NetPL
		{
			get { return mdNetPL; }
		}

		public double DayPL
		{
			get { return mdDayPL; }
		}

		public decimal NetLiq
		{
			get { return mdNetLiq; }
		}

		public decimal? NetEquitySettle
		{
			get { return mdNetEquitySettle; }
		}

		public decimal? NetEquityMidPoint
		{
			get { return mdNetEquityMidPoint; }
		}

		public decimal? NetEquityTheo
		{
			get { return mdNetEquityTheo; }
		}

		public decimal? UPLPrevDayHeldSettleSettle
		{
			get { return mdUPLPrevDayHeldSettleSettle; }
		}

		public decimal? UPLCurDayHeldSettle
		{
			get { return mdUPLCurDayHeldSettle; }
		}

		public decimal? UPLTotalSettle
		{
			get { return mdUPLTotalSettle; }
		}

		public decimal? UPLPrevDayMidPrice
		{
			get { return mdUPLPrevDayMidPrice; }
		}

		public decimal? UPLCurDayMidPrice
		{
			get { return mdUPLCurDayMidPrice; }
		}

		public decimal? UPLTotalMidPrice
		{
			get { return mdUPLTotalMidPrice; }
		}

		public decimal? UPLPrevDayTheo
		{
			get { return mdUPLPrevDayTheo; }
		}

		public decimal? UPLCurDayTheo
		{
			get { return mdUPLCurDayTheo; }
		}

		public decimal? UPLTotalTheo
		{
			get { return mdUPLTotalTheo; }
		}

		public string LastNotification
		{
			get { return msLastNotification; }
		}

		public bool LastImportant
		{
			get { return mbLastImportant; }
		}

		public bool LastDetailsRequestComplete
		{
			get { return mbLastDetailsRequestComplete; }
		}

		public string LastDetailsRequestResponse
		{
			get { return msLastDetailsRequestResponse; }
		}

		#region "IDisposible"
		// To detect redundant calls
		private bool mbDisposed = false;
		#endregion "IDisposible"

		#region "Data Elements"
		/// <summary>
		/// Account-level topics keyed by topic ID; adding a topic with an existing ID replaces the
		/// old entry.
		/// </summary>
		private Dictionary<int, TopicAccount> moTopicList = new Dictionary<int, TopicAccount>();
		/// <summary>
		/// Limits RequestAccountDetails to one request per connection; the Disconnected handler
		/// clears it.
		/// </summary>
		private bool mblnDetailsRequested = false;

		/// <summary>
		/// Positions keyed by market ID; both ProcessPositionUpdate and TryAddTopic(TopicPosition)
		/// create entries when needed.
		/// </summary>
		private ConcurrentDictionary<string, Position> moPositionList = new ConcurrentDictionary<string, Position>();

		/// <summary>
		/// Stays empty until a server message supplies it, yet RequestAccountDetails sends it and
		/// ProcessPositionUpdate compares against it.
		/// </summary>
		private string msAccountID = "";
		private string msName = "";
		private string msNumber = "";
		private string msFirm = "";
		private string msWarningSummary = "";
		private bool mblnProcessedDetails = false;
		private string msLastDetailsRequestResponse;
		private RtdServer moRTDServer;
		/// <summary>
		/// Set to true by a details message and to false by a details response, so it shows which
		/// of the two arrived last.
		/// </summary>
		private bool mbLastDetailsRequestComplete;
		private double mdBalance;
		private double mdMargin;
		private decimal? mdWorkingDelta;
		private decimal? mdFilledDelta;
		private double mdPL;
		private double mdOvernightUPL;
		private double mdRPL;
		private double mdUPL;
		private AccountStatus meStatus;
		private double mdCash;
		private double mdNetEquity;
		private double mdMinBalance;
		private double mdLossLimitPercent;
		private double mdLossLimit;
		private int miWarningMargin;
		private int miWarningPL;
		private int miWarningLL;
		private int miWarningWorst;
		private int miWarningThresholdMargin;
		private int miWarningThresholdPL;
		private int miWarningThresholdLL;
		private int miWarningThresholdWorst;
		private int miTotalWorkingOrders;
		private int miTotalWorkingQuantity;
		private int miTotalDayBuys;
		private int miTotalDaySells;
		private AccountMode meMode;
		private int miMaxPosition;
		private double mdPremium;
		private double mdSettlementPL;
		private string msPLPercent;
		private double mdFeesAndCommissions;
		private double mdNetSettlementPL;
		private double mdNetPL;
		private double mdDayPL;
		private decimal mdNetLiq;
		private decimal mdImportedNetLiq;
		private DateTime mdtImportedNetLiqDate;
		private decimal mdPrevImportedNetLiq;
		private DateTime mdtPrevImportedNetLiqDate;
		private decimal? mdNetEquitySettle;
		private decimal? mdNetEquityMidPoint;
		private decimal? mdNetEquityTheo;
		private decimal? mdUPLPrevDayHeldSettleSettle;
		private decimal? mdUPLCurDayHeldSettle;
		private decimal? mdUPLTotalSettle;
		private decimal? mdUPLPrevDayMidPrice;
		private decimal? mdUPLCurDayMidPrice;
		private decimal? mdUPLTotalMidPrice;
		private decimal? mdUPLPrevDayTheo;
		private decimal? mdUPLCurDayTheo;
		private decimal? mdUPLTotalTheo;
		private string msLastNotification;
		private bool mbLastImportant;
		/// <summary>
		/// The subscription state last sent to the server; UpdateSubscription compares against it
		/// to avoid resending the same state.
		/// </summary>
		private bool mbSubscribe;

		#endregion "Data Elements"

		#region "Constructor"
		/// <summary>Account constructor</summary>
		/// <param name="rtdserver">RTD server we are connection over</param>
		/// <param name="accountnumber">Account number for this instance</param>
		internal Account(RtdServer rtdserver, string accountnumber)
		{
			try
			{
				// The server is stored before the event hookups, and Dispose later removes those
				// same handlers.
				this.moRTDServer = rtdserver;
				this.msNumber = accountnumber;
				this.moRTDServer.ConnectionVerified += this.moRTDServer_ConnectionVerified;
				this.moRTDServer.Disconnected += this.moRTDServer_Disconnected;
			}
			catch (Exception err)
			{
				// The error is only traced, so if a hookup failed the object is still returned but
				// may never receive connection events.
				Tracing.ErrorTrace($"Account::New Error: {err}");
			}
		}
		#endregion "Constructor"

		#region "Methods"
		internal void ProcessAccountDetails(Message poMessage)
		{
			// Any other message type, or any message after disposal, is ignored.
			if (!mbDisposed && poMessage is MsgRTDAccountDetails oMsg)
			{
				//Since we have a good response we can flip this off now.
				mbLastDetailsRequestComplete = true;
				// An earlier error text is cleared because a full details message supersedes it.
				msLastDetailsRequestResponse = "";

				//Update account details
				this.msAccountID = oMsg.AccountID;
				this.msName = oMsg.Name;
				// The server's account number replaces the one given to the constructor.
				this.msNumber = oMsg.AccountNumber;
				this.miWarningThresholdMargin = oMsg.WarningThresholdMargin;
				this.miWarningThresholdPL = oMsg.WarningThresholdPL;
				this.miWarningThresholdLL = oMsg.WarningThresholdLossLimit;
				this.miWarningThresholdWorst = oMsg.WarningThresholdWorst;
				this.meMode = oMsg.Mode;
				this.msFirm = oMsg.Firm;
				this.miMaxPosition = oMsg.MaxPosition;

				Trace.WriteLine("Account::ProcessAccountDetails Name=" + msName);

				// Captured before the flag is set, so only the first details message is treated as
				// the first update.
				bool blnFirstUpdate = !mblnProcessedDetails;
				this.mblnProcessedDetails = true;
				Trace.WriteLine("ProcessAccountDetails Account: " + oMsg.AccountNumber);

				//Loop through all the different topics and update their details
				foreach (TopicAccount x in this.moTopicList.Values)
				{
					// A topic that cannot produce a value gets an empty value only on the first
					// details message; later messages leave such topics unchanged.
					if (!x.TryRaiseNewValue(this) && blnFirstUpdate)
					{
						x.RaiseEmptyValue();
					}
				}
			}
		}

		internal void ProcessAccountDetailsResponse(Message poMessage)
		{
			// The as cast yields null for any other message type, and the check below then skips
			// the update.
			MsgRTDAccountDetailsResponse? oMsg = poMessage as MsgRTDAccountDetailsResponse;

			//Force a revalidation if we get a new error.
			this.mbLastDetailsRequestComplete = false;

			if (!mbDisposed && oMsg != null)
			{
				//Update account id/number if its not already set
				this.msAccountID = oMsg.AccountID;
				this.msNumber = oMsg.AccountNumber;
				// Topics read this text through LastDetailsRequestResponse when they are re-raised
				// below.
				this.msLastDetailsRequestResponse = oMsg.Text;
				foreach (TopicAccount x in this.moTopicList.Values)
				{
					x.TryRaiseNewValue(this);
				}
			}
		}

		internal void ProcessAccountUpdate(Message poMessage)
		{
			// A wrong message type gives null here.
			MsgRTDAccountUpdate? oMsg = poMessage as MsgRTDAccountUpdate;
			Trace.WriteLine("ProcessAccountUpdate Account: " + oMsg.AccountNumber);
			// Field copying and topic refresh happen only for a live object and a matching message
			// type.
			if (!mbDisposed && oMsg != null)
			{
				//Copy in the new fields
				this.msAccountID = oMsg.AccountID;
				this.mdBalance = oMsg.Balance;
				this.mdMargin = oMsg.Margin;
				this.mdWorkingDelta = oMsg.WorkingDelta;
				this.mdFilledDelta = oMsg.FilledDelta;
				this.mdPL = oMsg.PL;
				this.mdOvernightUPL = oMsg.OvernightUPL;
				this.mdRPL = oMsg.RPL;
				this.mdUPL = oMsg.UPL;
				this.meStatus = oMsg.Status;
				this.mdCash = oMsg.Cash;
				this.mdNetEquity = oMsg.NetEquity;
				this.mdMinBalance = oMsg.MinBalance;
				this.mdLossLimitPercent = oMsg.LossLimitPC;
				this.mdLossLimit = oMsg.LossLimit;
				this.miWarningMargin = oMsg.WarningMargin;
				this.miWarningPL = oMsg.WarningPL;
				this.miWarningLL = oMsg.WarningLL;
				this.msWarningSummary = oMsg.WarningSummary;
				this.miWarningWorst = oMsg.WarningWorst;
				this.miTotalWorkingOrders = oMsg.TotalWorkingOrders;
				this.miTotalWorkingQuantity = oMsg.TotalWorkingQuantity;
				this.miTotalDayBuys = oMsg.TotalDayBuys;
				this.miTotalDaySells = oMsg.TotalDaySells;
				this.mdPremium = oMsg.Premium;

				this.mdSettlementPL = oMsg.SettlementPL;
				this.msPLPercent = oMsg.PLPercent;
				this.mdFeesAndCommissions = oMsg.FeesAndCommissions;
				this.mdNetSettlementPL = oMsg.NetSettlementPL;
				this.mdNetPL = oMsg.NetPL;
				this.mdDayPL = oMsg.DayPL;
				this.mdNetLiq = oMsg.NetLiq;
				this.mdImportedNetLiq = oMsg.ImportedNetLiq;
				this.mdtImportedNetLiqDate = oMsg.ImportedNetLiqDate;
				this.mdPrevImportedNetLiq = oMsg.PrevImportedNetLiq;
				this.mdtPrevImportedNetLiqDate = oMsg.PrevImportedNetLiqDate;
				this.mdNetEquitySettle = oMsg.NetEquitySettle;
				this.mdNetEquityMidPoint = oMsg.NetEquityMidPoint;
				this.mdNetEquityTheo = oMsg.NetEquityTheo;

				this.mdUPLPrevDayHeldSettleSettle = oMsg.UPLPrevDayHeldSettleSettle;
				this.mdUPLCurDayHeldSettle = oMsg.UPLCurDayHeldSettle;
				this.mdUPLTotalSettle = oMsg.UPLTotalSettle;

				this.mdUPLPrevDayMidPrice = oMsg.UPLPrevDayMidPrice;
				this.mdUPLCurDayMidPrice = oMsg.UPLCurDayMidPrice;
				this.mdUPLTotalMidPrice = oMsg.UPLTotalMidPrice;

				this.mdUPLPrevDayTheo = oMsg.UPLPrevDayTheo;
				this.mdUPLCurDayTheo = oMsg.UPLCurDayTheo;
				this.mdUPLTotalTheo = oMsg.UPLTotalTheo;

				//Loop through all the different topics and update their details
				foreach (TopicAccount x in this.moTopicList.Values)
				{
					// Each topic decides for itself whether this update gives it a new value.
					x.TryRaiseNewValue(this);
				}
			}
		}

		internal void ProcessAccountNotify(Message poMessage)
		{
			if (!mbDisposed && poMessage is MsgRTDAccountNotify oMsg)
			{
				//Update account id/number if its not already set
				this.msAccountID = oMsg.AccountID;
				this.msNumber = oMsg.AccountNumber;

				// The text and importance flag are overwritten by each notification, so only the
				// most recent one is exposed.
				this.msLastNotification = oMsg.Text;
				this.mbLastImportant = oMsg.Important;

				//An array of updates for each topic
				Dictionary<int, UpdateData> updateList = new();

				//Loop through all the different topics and update their details
				foreach (TopicAccount x in this.moTopicList.Values)
				{
					x.TryRaiseNewValue(this);
				}

				if (updateList.Count > 0)
				{
					TopicUpdate?.Invoke(this, new TopicUpdateEventArgs(updateList));
				}
			}
		}

		internal void ProcessPositionUpdate(Message poMessage)
		{
			if (!mbDisposed && poMessage is MsgRTDPositionUpdate oMsg)
			{
				// Updates for other account IDs are dropped, so positions start arriving only once
				// msAccountID matches the server's ID.
				if (oMsg.AccountID == this.AccountID)
				{
					// The Position is created on the first update for a market and reused after
					// that.
					if (!this.moPositionList.TryGetValue(oMsg.MarketID, out Position? position))
					{
						position = new Position(moRTDServer, this);
						moPositionList[oMsg.MarketID] = position;
					}

					position.ProcessPositionUpdate(oMsg);
				}
			}
		}

		/// <summary>Try add a new topic to us</summary>
		/// <param name="oTopic">Topic to add</param>
		/// <returns>True if added</returns>
		public bool TryAddTopic(TopicAccount oTopic)
		{
			// A null topic returns false without any side effects.
			bool added = false;

			if (oTopic != null)
			{
				this.moTopicList[oTopic.TopicID] = oTopic;

				// When the server is not connected, the ConnectionVerified handler sends the
				// request and subscription later.
				if (this.moRTDServer.IsConnected)
				{
					this.RequestAccountDetails();
					this.UpdateSubscription();
				}

				//Raise all the events.

				if (!oTopic.TryRaiseNewValue(this))
				{
					if (!this.ProcessedDetails)
					{
						oTopic.RaiseEmptyValue();
					}
					else
					{
						oTopic.RaiseInvalidField();
					}
				}

				added = true;
			}

			return added;
		}

		/// <summary>Try add a new topic to us</summary>
		/// <param name="oTopic">Topic to add</param>
		/// <returns>True if added</returns>
		public bool TryAddTopic(TopicPosition oTopic)
		{
			bool added = false;

			// A topic for a different account number is rejected with false and creates no
			// Position.
			if (oTopic != null)
			{
				//Update subscription
				if (oTopic.AccountNumber == AccountNumber)
				{
					// The Position is created before the connection check, so UpdateSubscription
					// already counts it.
					if (!moPositionList.TryGetValue(oTopic.MarketID, out Position? position))
					{
						position = new(moRTDServer, this);
						moPositionList[oTopic.MarketID] = position;
					}

					if (this.moRTDServer.IsConnected)
					{
						this.RequestAccountDetails();
						this.UpdateSubscription();
					}

					// The result comes from the Position, so a rejection there makes the whole add
					// return false.
					added = position.TryAddTopic(oTopic);
				}
			}

			return added;
		}

		/// <summary>Request details for this account</summary>
		/// <returns>True if something was sent</returns>
		private bool RequestAccountDetails()
		{
			// Returns false when a request has already been sent since the last disconnect.
			bool requested = false;
			if (!this.mblnDetailsRequested)
			{
				this.mblnDetailsRequested = true;
				// Sends the current AccountID, which may still be empty before any server message
				// has set it.
				MsgRTDAccountDetailsRequest msg = new(AccountID, AccountNumber);
				this.moRTDServer.SendMessage(msg);
				requested = true;
			}

			return requested;
		}

		/// <summary>
		/// Subscribes when any Position or account topic reports Subscribe. For example, if
		/// mbSubscribe is false and one topic needs data, a subscribe=true message is sent; when
		/// that topic is removed, a subscribe=false message follows.
		/// </summary>
		private void UpdateSubscription(bool force = false)
		{
			bool subscribe = false;

			// Positions are checked first and the loop stops at the first match, so the account
			// topics are scanned only if no position needs a subscription.
			foreach (Position x in this.moPositionList.Values)
			{
				if (x.Subscribe)
				{
					subscribe = true;
					break;
				}
			}

			if (!subscribe)
			{
				foreach (TopicAccount x in moTopicList.Values)
				{
					if (x.Subscribe)
					{
						subscribe = true;
						break;
					}
				}
			}

			// force resends the current state even when it has not changed.
			if (force || mbSubscribe != subscribe)
			{
				mbSubscribe = subscribe;
				moRTDServer.SendMessage(new MsgRTDAccountSubscribe(AccountID, AccountNumber, mbSubscribe));
			}
		}

		/// <summary>Remove the given topic ID</summary>
		/// <param name="topicid">Topic ID to remove</param>
		/// <returns>True if we found the topicid</returns>
		public bool RemoveTopic(int topicid)
		{
			// Account topics are searched first, then each Position until one reports that it
			// removed the ID.
			bool removed = false;

			if (this.moTopicList.TryGetValue(topicid, out TopicAccount? topic))
			{
				this.moTopicList.Remove(topicid);
				removed = true;
			}
			else
			{
				foreach (Position x in this.moPositionList.Values)
				{
					if (x.RemoveTopic(topicid))
					{
						removed = true;
						break;
					}
				}
			}

			// Runs whether or not the ID was found, so the subscription state is re-evaluated
			// after every removal call.
			this.UpdateSubscription();

			return removed;
		}

		/// <summary>
		/// Counts only account-level topics; topics held by Positions are not included.
		/// </summary>
		internal int TopicCount
		{
			get { return this.moTopicList.Count; }
		}
		#endregion "Methods"

		#region "Events"
		/// <summary>
		/// After a (re)connection, the details request can be sent again because Disconnected
		/// cleared the flag, and the subscription is resent with force.
		/// </summary>
		private void moRTDServer_ConnectionVerified(object?sender, EventArgs e)
		{
			this.RequestAccountDetails();
			this.UpdateSubscription(true);
		}

		private void moRTDServer_Disconnected(string reason)
		{
			// Clearing this allows the next ConnectionVerified to send a fresh details request.
			this.mblnDetailsRequested = false;
		}
		#endregion "Events"

		#region "IDisposable"
		// To detect redundant calls
		private bool disposedValue;

		/// <summary>
		/// disposedValue makes repeated calls do nothing, and mbDisposed is what the Process
		/// methods check.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (!disposedValue)
			{
				if (disposing)
				{
					// Unhooking the handlers stops this account from sending requests after it is
					// disposed.
					if (this.moRTDServer != null)
					{
						this.moRTDServer.ConnectionVerified -= this.moRTDServer_ConnectionVerified;
						this.moRTDServer.Disconnected -= this.moRTDServer_Disconnected;
					}
					this.mbDisposed = true;
				}

				disposedValue = true;
			}
		}

		public void Dispose()
		{
			// The managed cleanup runs and the finalizer is suppressed.
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}
		#endregion "IDisposable"
	}
}
