/*
 * Turns a spread definition into a synthetic contract whose legs are real contracts loaded from
 * host market data, and publishes the spread markets built from those legs. InitializeContract
 * loads the legs, picks a shared currency and enables the contract. UpdateContract compares the
 * old and new definitions and either fully reinitializes or just swaps the definition. Each path
 * then calls RequestMarketList, which queues OnCreateMarkets on the thread pool. OnCreateMarkets
 * rebuilds markets with MarketBuilder while holding the mCreatedMarkets lock, and posts the new
 * markets plus disabled copies of any that dropped out to the spreader host in one message.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

using DALLEDEX;
using DALLEDEX.APIPlus;
using DALLEDEX.Messages;

using DALLEDEX.T4Spreader;

using DALLEDEX.T4Spreader.API;
using DALLEDEX.T4Spreader.Defintion;
using DALLEDEX.T4Spreader.Position;

namespace DALLEDEX.T4Spreader.API
{
	/// <summary>
	/// Represents an T4 custom strategies contract
	/// </summary>
	/// <example>
	/// <code>T4.APIPlus.ContractSynthetic</code>
	/// </example>
	/// <seealso cref="ContractSynthetic">ContractSynthetic Class</seealso>
	public class SpreaderContract : ContractSynthetic
	{
		// Contract field variables
		private readonly String mContractID;
		/// <summary>
		/// Copied from the definition's Description whenever the definition is replaced, except in
		/// the minimal-change branch of UpdateContract; InternalDescription returns it.
		/// </summary>
		private String mDescription;
		/// <summary>
		/// Becomes true only in PostInitContract after every leg contract has loaded;
		/// InitializeContract resets it to false first, and Dispose clears it.
		/// </summary>
		private Boolean mEnabled;

		/// <summary>
		/// Stays null until InitializeContract runs; Enabled, DisableContract and UpdateContract
		/// all dereference it, so the contract must be initialized before they are used.
		/// </summary>
		private SpreadDefinition mSpreadDefinition = null;
		/// <summary>
		/// Cleared and refilled in leg order by InitializeContract; LegContracts hands out this
		/// same list rather than a copy.
		/// </summary>
		private List<Contract> mUnderlyingContracts = new List<Contract>();
		/// <summary>
		/// Passed by ref to MarketBuilder.BuildMarkets, which may fill or replace it, so
		/// GetUnderlyingMarket sees whatever the latest build left here.
		/// </summary>
		private Dictionary<string, LegMarket> mUnderlyingMarkets = new Dictionary<string, LegMarket>();
		/// <summary>
		/// Detail messages of the markets last built and posted; OnCreateMarkets also locks on this
		/// list while it rebuilds.
		/// </summary>
		private List<MsgMarketDetails> mCreatedMarkets = new List<MsgMarketDetails>();
		/// <summary>
		/// One list reused across calls; every read of CreatedSpreadMarkets empties and refills it.
		/// </summary>
		private List<SpreaderMarket> mCreatedSpreadMarkets = new List<SpreaderMarket>();

#region MarketDataEditor tracing
		private MarketDataEditor SpreaderContractTracer = new MarketDataEditor("Custom Strategies Contract", "SPREADER:");
#endregion

		// Leg contract field data
		private String mCurrency = "";
		/// <summary>
		/// Along with the alternate time and the exception string, passed to TradeDate the first
		/// time that property is read; this class never assigns these fields again.
		/// </summary>
		private DateTime mDayChangeTime = new DateTime(1900, 1, 1, 18, 0, 0);
		private DateTime mDayChangeTimeAlt = new DateTime(1900, 1, 1, 19, 30, 0);
		private String mDayChangeTimeExceptions = "Sat=N;Sun=N";
		/// <summary>
		/// Built lazily by the TradeDate getter and then kept for every later read.
		/// </summary>
		private TradeDate mTradeDate = null;
		private String mTradingSchedule = "";

		// Yield
		private int mYieldBasis = 0;
		/// <summary>
		/// None of the yield fields is assigned again in this class, so every Yield getter returns
		/// 0.
		/// </summary>
		private double mYieldParValue = 0;
		private double mYieldPaymentsPerYear = 0;
		private double mYieldRate = 0;
		private double mYieldRedemption = 0;
		private int mYieldValueDenominator = 0;
		private int mYieldYears = 0;

		/// <summary>
		/// Set when a leg contract cannot be found; while it is set, OnCreateMarkets builds
		/// nothing.
		/// </summary>
		private Boolean mIsFailed = false;
		/// <summary>
		/// Once set, OnCreateMarkets skips the build, but its finally block still posts a message
		/// that carries no markets.
		/// </summary>
		private Boolean mDisposed = false;

		/// <summary>
		/// Constructor for SpreaderContract object.
		/// </summary>
		/// <param name="host">Host host object.</param>
		/// <param name="exchange">SmartC exchange associated with this contract.</param>
		/// <param name="contractid">Contract ID of Custom Strategies contract.</param>
		internal SpreaderContract(Host host, Exchange exchange, String contractid)
			: base(host, exchange, MarketType.Outright)
		{
			// Assigned before Init() runs, so the ContractID override already returns the right
			// value if anything reached from Init reads it.
			this.mContractID = contractid;
			this.Init();
		}

		/// <summary>
		/// Frees resources owned by this SpreaderContract object.
		/// </summary>
		public override void Dispose()
		{
			// The base class is disposed first; the flags are cleared afterwards, so a rebuild
			// that is already queued finds mDisposed set and skips building.
			base.Dispose();
			try
			{
				mEnabled = false;
				this.mDisposed = true;
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("SpreaderContract.Dispose(), Error: {0}", ex);
			}
		}

		/// <summary>
		/// Delegate that signals to the host that a leg of the Custom Strategies contract has been updated.
		/// </summary>
		/// <param name="sender">Sending object</param>
		/// <param name="def">Updated spread definition.</param>
		public delegate void ContractLegUpdated(object sender, SpreadDefinition def);
		/// <summary>
		/// Same signature as ContractLegUpdated; UpdateContract raises it only in the MarketDetails
		/// branch.
		/// </summary>
		public delegate void ContractUpdated(object sender, SpreadDefinition def);
		/// <summary>
		/// Event that signals to the host that a leg of the Custom Strategies contract has been updated.
		/// </summary>
		public event ContractLegUpdated RaiseContractLegUpdated;
		/// <summary>
		/// Event that signals to the host that the Custom Strategies contract has been updated.
		/// </summary>
		public event ContractUpdated RaiseContractUpdated;

		/// <summary>
		/// Gets internal SpreadDefinition object.
		/// </summary>
		public SpreadDefinition SpreadDefinition
		{
			get 
			{
				return this.mSpreadDefinition;
			}
		}

		/// <summary>
		/// Gets internal synthetic markets used for Custom Strategies.
		/// </summary>
		public List<MsgMarketDetails> CreatedMarkets
		{
			get 
			{
				// Returns the live list, which OnCreateMarkets clears and refills under its lock;
				// callers that enumerate it can see it change.
				return this.mCreatedMarkets;
			}
		}

		/// <summary>
		/// Gets internal synthetic markets used for Custom Strategies.
		/// </summary>
		public List<SpreaderMarket> CreatedSpreadMarkets
		{
			get
			{
				// Each read creates a fresh SpreaderMarket for every stored detail. If
				// construction fails, CreateMarket returns null and that null is added, so the
				// list can contain null entries.
				mCreatedSpreadMarkets.Clear();

				foreach (MsgMarketDetails msg in this.CreatedMarkets)
				{
					mCreatedSpreadMarkets.Add((SpreaderMarket)this.CreateMarket(msg));
				}

				return mCreatedSpreadMarkets;
			}
		}

		/// <summary>
		/// Gets the internal collection of underlying leg contracts.
		/// </summary>
		/// <remarks>
		/// Note, this is the internal SpreadDefinition collection of Contract objects. This array 
		/// is rebuilt anytime the contract definition is updated Use
		/// with EXTREME caution as the collection is volitile and may change quickly.
		/// 
		/// Use this to gather data on a leg by leg basis for this contract.
		/// </remarks>
		public List<Contract> LegContracts
		{
			get 
			{
				return this.mUnderlyingContracts;
			}
		}

		/// <summary>
		/// Gets the internal collection of underlying leg contracts.
		/// </summary>
		/// <remarks>
		/// Note, this is the internal SpreadDefinition collection of Contract objects. This array 
		/// is rebuilt anytime the contract definition is updated The returned Contract 
		/// object can be directly used to create markets,
		/// and access all of the underlying data on the leg.
		/// 
		/// Use EXTREME caution as this collection is volitile and may change quickly.
		/// </remarks>
		public Contract GetLegContract(String exchgid, String contractid)
		{
			// Linear search that returns the first leg matching both exchange and contract id, or
			// null when there is none.
			foreach (Contract contract in mUnderlyingContracts)
			{
				if ((contract.ExchangeID == exchgid) && (contract.ContractID == contractid))
				{
					return contract;
				}
			}
			return null;
		}

		/// <summary>
		/// Gets the underlying market based on the synthetic market id
		/// </summary>
		public LegMarket GetUnderlyingMarket(String marketid)
		{
			LegMarket mLegMarket = null;
			if (mUnderlyingMarkets.TryGetValue(marketid, out mLegMarket))
			{
				return mLegMarket;
			}
			return null;
		}

		/// <summary>
		/// Withdraws the created markets by posting them again marked disabled, then empties the list.
		/// mEnabled is left as it is; Enabled still reads false because the definition is now
		/// disabled.
		/// </summary>
		internal void DisableContract()
		{
			Tracing.InfoTrace("SpreaderContract.DisableContract(), [{0}], Disabling contract.", mContractID);
			// Turning the definition off makes Enabled read false, whatever mEnabled holds.
			this.mSpreadDefinition.Enabled = false;

			if (mCreatedMarkets.Count > 0)
			{
				MsgMarketDetailsMulti mdDetailsMulti = new MsgMarketDetailsMulti();

				mdDetailsMulti.FilterID = "";
				mdDetailsMulti.ExchangeID = this.ExchangeID;
				mdDetailsMulti.ContractID = this.ContractID;
				mdDetailsMulti.Expired = false;

				foreach (MsgMarketDetails msgCreatedMarket in mCreatedMarkets)
				{
					// Each market is flagged Disabled and Unprepared, then all of them go to the
					// host in a single multi message.
					msgCreatedMarket.Disabled = true;
					msgCreatedMarket.Unprepared();
				}
				mdDetailsMulti.AddRange(mCreatedMarkets);

				Spreader.SpreaderHost.PostMessage(mdDetailsMulti, MessagePost.Asynchronous);
				// Cleared after posting, so a later DisableContract with no rebuild in between
				// posts nothing.
				this.mCreatedMarkets.Clear();
			}

			SpreaderContractTracer.Label("Disabled: " + mSpreadDefinition.ToString());

			Tracing.Trace("SpreaderContract.DisableContract(), [{0}], Raising ContractUpdate event", mContractID);
			RaiseUpdate();
		}

		internal void UpdateContract(SpreadDefinition newdef)
		{
			// The result is a set of flags. The branches below test them in priority order:
			// Markets first, then MarketDefinition or Execution, then MarketDetails, then anything
			// else.
			SpreadChange msgChange = SpreadChangeAttribute.CompareForChange(mSpreadDefinition, newdef);

			Tracing.InfoTrace("SpreaderContract.UpdateContract(), [{0}], Updating contract. Change: {1}", ContractID, msgChange);
			SpreaderContractTracer.Label("Contract Updating. New Def [" + newdef.ToString() + "] Change [" + msgChange.ToString() + "]");
			SpreaderContractTracer.Label("Contract Updating. Old Def [" + this.mSpreadDefinition.ToString() + "] Change [" + msgChange.ToString() + "]");

			Spreader.SpreaderHost.PostMessage(SpreaderContractTracer.LabelWithNotification("Contract Updating. Definition [" + newdef.ToString() + "] Change [" + msgChange.ToString() + "]", ""), MessagePost.Asynchronous);

			// InitializeContract replaces the definition and raises an update through
			// PostInitContract. If a leg is missing, it returns false with newdef already stored
			// and mIsFailed set, so no market list is requested.
			if ((msgChange & SpreadChange.Markets) == SpreadChange.Markets)
			{
				// Big changes. Reinit.
				if (this.InitializeContract(newdef))
				{
					this.mDescription = this.mSpreadDefinition.Description;

					// Queues OnCreateMarkets on the thread pool, so the markets are rebuilt after
					// this method returns.
					this.RequestMarketList(false);

					SpreaderContractTracer.Label("Contract Updated. SpreadChange.Markets [" + mSpreadDefinition.ToString() + "]");
				}
			}
			else if (((msgChange & SpreadChange.MarketDefinition) == SpreadChange.MarketDefinition) || ((msgChange & SpreadChange.Execution) == SpreadChange.Execution))
			{
				// Smaller change in the definition. Just update.
				mSpreadDefinition = newdef;
				this.mDescription = this.mSpreadDefinition.Description;

				RequestMarketList(false);
				// Raised only when a handler is attached; the labels and the position refresh
				// below run either way.
				if (this.RaiseContractLegUpdated != null)
				{
					RaiseContractLegUpdated(this, newdef);
					SpreaderContractTracer.Label("Contract Updated. Leg Updated Event. SpreadChange.MarketDefinition [" + mSpreadDefinition.ToString() + "]");
				}
				SpreaderContractTracer.Label("Contract Updated. SpreadChange.MarketDefinition [" + mSpreadDefinition.ToString() + "]");

				// Runs on the caller's thread and sleeps for each matching position, so this call
				// can take a noticeable time.
				this.OnUpdatePositions(this.ContractID);
				RaiseUpdate();
			}
			else if ((msgChange & SpreadChange.MarketDetails) == SpreadChange.MarketDetails)
			{
				mSpreadDefinition = newdef;
				this.mDescription = this.mSpreadDefinition.Description;

				RequestMarketList(false);
				if (this.RaiseContractUpdated != null)
				{
					this.RaiseContractUpdated(this, newdef);
					SpreaderContractTracer.Label("Contract Updated Event. SpreadChange.MarketDetails [" + this.mSpreadDefinition.ToString() + "]");
				}

				SpreaderContractTracer.Label("Contract Updated. SpreadChange.MarketDetails [" + this.mSpreadDefinition.ToString() + "]");

				this.OnUpdatePositions(this.ContractID);
				RaiseUpdate();
			}
			else
			{
				// For any other change, only the definition is swapped and markets are rebuilt; no
				// description update, events or position refresh.
				mSpreadDefinition = newdef;
				RequestMarketList(false);

				SpreaderContractTracer.Label("Contract Updated. At a Minimum. Change [" + msgChange.ToString() + "] [" + mSpreadDefinition.ToString() + "]");
			}

			// Runs after every branch, including a failed reinitialization.
			Spreader.GetCurrentAccountOpenPositions(true, true, false);
		}

		internal Boolean InitializeContract(SpreadDefinition spreaddef)
		{
			Tracing.InfoTrace("SpreaderContract.InitializeContract(), [{0}], Initializing contract with spreader defintion: {1}", ContractID, spreaddef);

			// Cleared before the definition is loaded, so a failed load leaves only the legs found
			// before the missing one.
			this.mUnderlyingContracts.Clear();

			this.mIsFailed = false;
			this.mSpreadDefinition = spreaddef;
			this.mDescription = this.mSpreadDefinition.Description;
			this.mEnabled = false;

			Dictionary<String, String> legs = new Dictionary<String, String>();

			foreach (SpreadLegDefinition legdef in this.mSpreadDefinition.Legs)
			{
				if (!legs.ContainsKey(String.Format("{0}-{1}", legdef.ExchangeID, legdef.ContractID)))
				{
					// Resolved through host market data. A null result aborts the whole load and
					// returns false before PostInitContract, so mEnabled stays false and no update
					// event is raised.
					Contract contract = Host.MarketData.GetContract(legdef.ExchangeID, legdef.ContractID);

					if (contract != null)
					{
						// Add contract to the list.
						mUnderlyingContracts.Add(contract);
						Tracing.InfoTrace("SpreaderContract.InitializeContract(), [{0}], Underlying contract '{1}' loaded into Custom Strategies contract.", ContractID, contract.ContractID);
					}
					else
					{
						mIsFailed = true;
						Tracing.WarnTrace("SpreaderContract.InitializeContract(), [{0}], Failed to load underlying contract for strategy [{1}], ExchangeID: {2}, ContractID: {3}", ContractID, this.mSpreadDefinition.Description, legdef.ExchangeID, legdef.ContractID);
						return false;
					}
				}
			}

			if (this.mUnderlyingContracts.Count > 0)
			{
				Boolean isCurrencyConstant = true;
				// Compares every leg with the first. For example, legs in USD, USD and EUR break
				// at index 2 and leave mCurrency unchanged; when it was never set, that is the
				// empty string.
				for (int idx = 1; idx < this.mUnderlyingContracts.Count; idx++)
				{
					if (this.mUnderlyingContracts[0].Currency != this.mUnderlyingContracts[idx].Currency)
					{
						isCurrencyConstant = false;
						break;
					}
				}
				if (isCurrencyConstant)
				{
					this.mCurrency = this.mUnderlyingContracts[0].Currency;
				}
			}

			// Only reached after every leg has loaded, so PostInitContract enables the contract
			// and raises the update event.
			PostInitContract();
			SpreaderContractTracer.Label("Initialized: " + this.mSpreadDefinition.ToString());

			return true;
		}

		private void PostInitContract()
		{
			if (mIsFailed)
			{
				Tracing.WarnTrace("SpraederContract.PostInitContract(), [{0}], Loading underlying contracts failed. No further initialization can take place.", ContractID);
				RaiseUpdate();
				return;
			}

			// From here, Enabled returns true for as long as the definition itself stays enabled.
			mEnabled = true;

			Tracing.InfoTrace("SpreaderContract.PostInitContract(), [{0}], Completed loading underlying contracts.", ContractID);

			RaiseUpdate();
		}
		
		public override IChartDataRequest BeginRequestChartData(DateTime pdtStartDate, DateTime pdtEndDate, DateTime pdtStartTime, DateTime pdtEndTime, ChartDataType penDataType, ChartDataRequestApplication penRequestingapp, IChartDataRequest.ChartDataCompleteEventHandler poCallback)
		{
			// The request object is returned at once; the batch request runs on a thread-pool
			// thread and reports through poCallback.
			SpreaderChartDataBatchRequest req = new SpreaderChartDataBatchRequest(this, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime, penRequestingapp, poCallback);
			ThreadPool.QueueUserWorkItem(state => req.ProcessRequest());
			return req;
		}

		public override IChartDataRequest BeginRequestChartData(DateTime pdtStartDate, DateTime pdtEndDate, ChartDataType penDataType, ChartDataRequestApplication penRequestingApp, IChartDataRequest.ChartDataCompleteEventHandler poCallback)
		{
			SpreaderChartDataBatchRequest req = new SpreaderChartDataBatchRequest(this, penDataType, pdtStartDate, pdtEndDate, penRequestingApp, poCallback);
			ThreadPool.QueueUserWorkItem(state => req.ProcessRequest());
			return req;
		}
		
		public override CategoryType Category
		{
			get {return CategoryType.Undefined;}
		}

		public override string ContractID
		{
			get { return mContractID; }
		}

		public override ContractType ContractType
		{
			get { return ContractType.Synthetic; }
		}

		public override string Currency
		{
			get { return this.mCurrency; }
		}

		/// <summary>
		/// Returns the related T4.APIPlus.Currency Object
		/// </summary>
		public override DALLEDEX.APIPlus.Currency GetCurrency()
		{
			// Looks up the shared leg currency; when the legs differ, the code passed is the
			// previous value or the empty string.
			return Host.CurrencyData.GetCurrency(this.Currency);
		}

		// TradeDate for this contract
		public override TradeDate TradeDate
		{
			get
			{
				if (mTradeDate == null) mTradeDate = new TradeDate(mDayChangeTime, mDayChangeTimeExceptions, mDayChangeTimeAlt);
				return mTradeDate;
			}
		}
		public override string InternalDescription
		{
			get { return mDescription; }
		}

		public override bool Enabled
		{
			// True only after a successful initialization and while the current definition is
			// enabled; DisableContract ends it by disabling the definition.
			get { return mEnabled && mSpreadDefinition.Enabled; }
		}
		protected override void RequestMarketList(bool pbRetry)
		{
			Tracing.InfoTrace("SpreaderContract.RequestMarketList(), [{0}]", ContractID);
			// pbRetry is not used; every call queues a full rebuild on the thread pool.
			ThreadPool.QueueUserWorkItem(OnCreateMarkets);
		}
		protected override void RequestExpiredOutrightMarketList(bool pbRetry)
		{
			Tracing.InfoTrace("SpreaderContract.RequestExpiredMarketList(), [{0}]", ContractID);
			// The queued handler always posts an expired list with no markets in it.
			ThreadPool.QueueUserWorkItem(OnCreateExpiredMarkets);
		}

		public override ContractRelationList Relations
		{
			get
			{
				// A new relation list is built on every read.
				return new ContractRelationList(Host, this);
			}
		}

		// yield data (if available) for this contract
		public override int YieldBasis
		{
			get { return mYieldBasis; }
		}
		public override double YieldParValue
		{
			get { return mYieldParValue; }
		}
		public override double YieldPaymentsPerYear
		{
			get { return mYieldPaymentsPerYear; }
		}
		public override double YieldRate
		{
			get { return mYieldRate; }
		}
		public override double YieldRedemption
		{
			get { return mYieldRedemption; }
		}
		public override int YieldValueDenominator
		{
			get { return mYieldValueDenominator; }
		}
		public override int YieldYears
		{
			get { return mYieldYears; }
		}

		protected override String TradingScheduleData
		{
			get { return mTradingSchedule; }
		}

		/// <summary>
		/// The margin and margin-percentage members all report empty or null values for this
		/// synthetic contract.
		/// </summary>
		public override PercentOrNumber MarginMaintToInit    { get {return PercentOrNumber.Empty;} }
		public override PercentOrNumber MarginVolScan        { get {return PercentOrNumber.Empty;} }
		public override PercentOrNumber MarginSOM            { get {return PercentOrNumber.Empty;} }
		public override PercentOrNumber MarginInitialSpec    { get {return PercentOrNumber.Empty;} }
		public override PercentOrNumber MarginMaintenanceSpec{ get {return PercentOrNumber.Empty;} }
		public override PercentOrNumber MarginInitialHedge    { get {return PercentOrNumber.Empty;} }
		public override PercentOrNumber MarginMaintenanceHedge{ get {return PercentOrNumber.Empty;} }
        
		public override double? MarginMaintenanceToInitialPercentageHedge{get{return null;}}
		public override double? MarginMaintenanceToInitialPercentageSpec{get{return null;}}

		public override ContractDetails Details
		{
			get
			{
				// A new, default ContractDetails is returned on every read.
				ContractDetails lRet = new ContractDetails();
				return lRet;
			}
		}

		/// <summary>
		/// Creates the specified Custom Strategies market.
		/// </summary>
		/// <param name="details">An MsgMarketDetails message for the Custom Strategies market to create.</param>
		/// <returns>New SpreaderMarket object.</returns>
		public override Market CreateMarket(MsgMarketDetails details)
		{
			try
			{
				// Any exception thrown by the SpreaderMarket constructor is traced and turned into
				// a null result.
				SpreaderMarket spreaderMarket = new SpreaderMarket(Host, this, details);

				return spreaderMarket;
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("SpreaderContract.CreateMarket(), [{0}], Error creating Custom Strategies market: {1}", ContractID, ex);
				return null;
			}
		}

		/// <summary>
		/// Creates the specified Custom Strategy Market.
		/// </summary>
		/// <param name="psMarketID">Exchange-defined identifier for the market.</param>
		public Market CreateMarket(String psMarketID)
		{
			try
			{
				// A null id returns null without building anything.
				if (psMarketID != null)
				{
					MsgMarketDetails details = null;
					bool blFound = false;
					// Searches the markets already posted first. Only when the id is not found
					// there are markets rebuilt, and that fresh build is neither stored in
					// mCreatedMarkets nor posted.
					foreach (MsgMarketDetails detail in this.CreatedMarkets)
					{
						if (detail.MarketID == psMarketID)
						{
							details = detail; blFound = true; break;
						}
					}

					if (blFound)
					{
						return this.CreateMarket(details);
					}

					MarketBuilder builder = new MarketBuilder(this);
					SpreadDefinitionValidationResult validateResult = SpreadDefinitionValidationResult.None;

					// The builder can still replace mUnderlyingMarkets through the ref argument,
					// even though these results are discarded.
					MsgMarketDetails[] mds = builder.BuildMarkets(ref mUnderlyingMarkets, ref validateResult);

					foreach (MsgMarketDetails detail in mds)
					{
						if (detail.MarketID == psMarketID)
						{
							details = detail; blFound = true; break;
						}
					}

					if (blFound)
					{
						return this.CreateMarket(details);
					}
				}

				return null;
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("SpreaderContract.CreateMarket(), [{0}], Error creating Custom Strategies market for [{1}]. Exception: {2} ", ContractID, psMarketID, ex);
				return null;
			}
		}
        
		/// <summary>
		/// Rebuilds list of markets created for Custom Strategies and posts to Host.
		/// </summary>
		public Int32 CreateMarketList()
		{
			// Runs the rebuild on the caller's thread, unlike RequestMarketList, and returns the
			// number of markets kept.
			OnCreateMarkets(null);
			return this.CreatedMarkets.Count;
		}

		private void OnCreateMarkets(Object state)
		{
			/* 
			 * If a spread is enabled, need to create all enabled markets and disable all other markets previously created.
			 */
			MsgMarketDetailsMulti mdDetailsMulti = new MsgMarketDetailsMulti();
			
			mdDetailsMulti.FilterID = "";
			mdDetailsMulti.ExchangeID = this.ExchangeID;
			mdDetailsMulti.ContractID = this.ContractID;
			mdDetailsMulti.Expired = false;

			// Keyed by MarketID, so when the stored list holds duplicates only the first detail is
			// kept.
			Dictionary<String, MsgMarketDetails> previousMarkets = new Dictionary<String, MsgMarketDetails>();

			MsgMarketDetails[] tempCreatedMarkets;
			// The snapshot, the Clear and Add calls and the market build below all run under the
			// lock.
			lock (this.mCreatedMarkets)
			{
				// Snapshot taken before the list is cleared; previousMarkets decides which old
				// markets must be posted as disabled.
				tempCreatedMarkets = this.mCreatedMarkets.ToArray();
				foreach (MsgMarketDetails msgCreatedMarket in tempCreatedMarkets)
				{
					if (!previousMarkets.ContainsKey(msgCreatedMarket.MarketID))
					{
						SpreaderContractTracer.Label("Previous Market: ExchangeID [" + msgCreatedMarket.ExchangeID + "] ContractID [" + msgCreatedMarket.ContractID + "]  MarketID [" + msgCreatedMarket.MarketID + "]");

						previousMarkets.Add(msgCreatedMarket.MarketID, msgCreatedMarket);
					}
				}

				// Cleared before the build. If the build is skipped, fails or throws, the list
				// stays empty, but the message is still posted in finally.
				this.mCreatedMarkets.Clear();

				try
				{
					if (!mDisposed)
					{
						if (mIsFailed)
						{
							Tracing.WarnTrace("SpreaderContract.OnCreateMarkets(), [{0}], Unable to create markets for failed Custom Strategies contract. One or more underlying contracts is not available.", ContractID);
							// The return still runs the finally block, so the host gets a message
							// with no markets, and the old markets are not posted as disabled.
							return;
						}

						Tracing.InfoTrace("SpreaderContract.OnCreateMarkets(), [{0}], Creating Custom Strategies markets...", ContractID);

						SpreaderContractTracer.Label("Spread Market Creation for Contract: [" + this.ExchangeID + "] ContractID [" + this.ContractID + "]  Desc [" + this.Display.Description(true) + "] Market Generation Mode [" + mSpreadDefinition.MarketGeneration.ToString() + "]");

						MarketBuilder builder = new MarketBuilder(this);
						SpreadDefinitionValidationResult validateResult = SpreadDefinitionValidationResult.None;

						MsgMarketDetails[] mds = builder.BuildMarkets(ref this.mUnderlyingMarkets, ref validateResult);

						Tracing.InfoTrace("SpreaderContract.OnCreateMarkets(), [{0}], Created {1} Custom Strategies market(s).", ContractID, mds.Length);

						mdDetailsMulti.AddRange(mds);

						// Example: previous markets A and B, built markets B and C.
						// mCreatedMarkets ends as B and C, previousMarkets keeps only A, and the
						// posted message carries B and C plus A marked disabled.
						if (mds.Length != 0)
						{
							SpreaderContractTracer.Label("Market Build Success for Spread Contract: [" + this.ExchangeID + "] ContractID [" + this.ContractID + "]  Desc [" + this.Display.Description(true) + "]");

							foreach (MsgMarketDetails msgCreatedMarket in mds)
							{
								SpreaderContractTracer.Label("Spread Market Created: ExchangeID [" + msgCreatedMarket.ExchangeID + "] ContractID [" + msgCreatedMarket.ContractID + "]  MarketID [" + msgCreatedMarket.MarketID + "]");

								for (int idx = 0; idx < msgCreatedMarket.Legs.Count; idx++)
								{
									SpreaderContractTracer.Label("Leg Market : MarketID [" + msgCreatedMarket.MarketID + "] LegMarketID [" + msgCreatedMarket.Legs[idx].MarketID + "]");
								}

								this.mCreatedMarkets.Add(msgCreatedMarket);
								if (previousMarkets.ContainsKey(msgCreatedMarket.MarketID))
								{
									SpreaderContractTracer.Label("Previous Spread Market Removed: ExchangeID [" + msgCreatedMarket.ExchangeID + "] ContractID [" + msgCreatedMarket.ContractID + "]  MarketID [" + msgCreatedMarket.MarketID + "]");
									previousMarkets.Remove(msgCreatedMarket.MarketID);
								}
							}
						}
						else
						{
							SpreaderContractTracer.Label("Market Build Failure for Spread Contract: [" + this.ExchangeID + "] ContractID [" + this.ContractID + "]  Desc [" + this.Display.Description(true) + "]");
							// The failure reason is traced only when the builder reported a
							// validation result.
							if (validateResult != SpreadDefinitionValidationResult.None)
							{
								SpreaderContractTracer.Label("Market Build Failure Description for : [" + this.ExchangeID + "] ContractID [" + this.ContractID + "]  FailDescription [" + mSpreadDefinition.Validate + "]");
							}
						}

						// Disable previous ones
						foreach (MsgMarketDetails msgCreatedMarket in previousMarkets.Values)
						{
							msgCreatedMarket.Disabled = true;
							msgCreatedMarket.Unprepared();
							SpreaderContractTracer.Label("Previous Spread Market Disabled: ExchangeID [" + msgCreatedMarket.ExchangeID + "] ContractID [" + msgCreatedMarket.ContractID + "]  MarketID [" + msgCreatedMarket.MarketID + "]");
							mdDetailsMulti.Add(msgCreatedMarket);
						}
					}
				}
				catch (Exception ex)
				{
					SpreaderContractTracer.Label("Exception Creating Markets: ExchangeID [" + this.ExchangeID + "] ContractID [" + this.ContractID + "]  Text [" + ex + "]", "Error");
					Tracing.ErrorTrace("SpreaderContract.OnCreateMarkets(), [{0}], Error creating Custom Strategies markets: {1}", ContractID, ex);
				}
				finally
				{
					// Posted asynchronously whether the build succeeded, was skipped or threw.
					Spreader.SpreaderHost.PostMessage(mdDetailsMulti, MessagePost.Asynchronous);
				}
			}
		}

		private void OnCreateExpiredMarkets(Object state)
		{
			// Raise the event with no expired markets.
			MsgMarketDetailsMulti mtkMarketDetails = new MsgMarketDetailsMulti();

			mtkMarketDetails.FilterID = "";
			mtkMarketDetails.ExchangeID = this.ExchangeID;
			mtkMarketDetails.ContractID = this.ContractID;
			// Marked Expired with no markets added, so the host is always told there are no
			// expired markets.
			mtkMarketDetails.Expired = true;

			SpreaderContractTracer.Label("Expired Markets Created: ContractID [" + this.ContractID + "] ExchangeID [" + this.ExchangeID + "]");

			Spreader.SpreaderHost.PostMessage(mtkMarketDetails, MessagePost.Asynchronous);
		}

		private void OnUpdatePositions(String psContractID)
		{
			// Only the count of this result is used, to skip the account scan when there are no
			// open positions.
			Dictionary<String, Int32> dctContracts = Spreader.GetCurrentAccountOpenPositions(false, true, false);
			// Iterate through the account positions to find those matching the specified contract ID.
			if (dctContracts.Count > 0)
			{
				Account acc = Spreader.GetCurrentAccount();

				if (acc != null)
				{
					foreach (DALLEDEX.APIPlus.Position position in acc.Positions)
					{
						// Each position in the current account whose contract id matches gets an
						// update event and a 200 ms pause on this thread. Implied positions are
						// then reinitialized through SpreaderPosition.InitPosition(false).
						if (position.Market.Contract.ContractID == psContractID)
						{
							position.RaisePositionUpdate();
							Thread.Sleep(200);

							if (position.IsImplied)
							{
								(position as DALLEDEX.T4Spreader.Position.SpreaderPosition).InitPosition(false);
							}
						}
					}
				}
			}
		}
	}
}
