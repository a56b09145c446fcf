/*
 * Groups a contract's markets by strategy type once the contract's market list is complete, then
 * answers queries for spread, outright and leg markets from those groups. LoadMarkets records the
 * requested strategy types, attaches to the list's completion event, and runs the handler at once
 * if the list is already complete. The handler drops disabled and expired markets, groups the
 * rest, marks loading complete, raises MarketLoadComplete and subscribes the contract for quotes
 * and trades. Clear undoes the grouping and the subscription. The contract, strategy filter and
 * groups are shared state, guarded by mSyncLock in the load, clear, spread and outright methods.
 */
using System;
using System.Collections.Generic;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
    /// <summary>
    /// Market manager.
    /// </summary>
    internal sealed class MarketManager
    {
        /// <summary>
        /// Markets load complete event.
        /// </summary>
        public event EventHandler MarketLoadComplete;
        
        /// <summary>
        /// Null until LoadMarkets runs and again after Clear; IsComplete reads false while it is
        /// null.
        /// </summary>
        Contract mContract = null;
        /// <summary>
        /// Used as a set, with each strategy type as both key and value; if AllStrategy is present,
        /// every strategy is admitted.
        /// </summary>
        Dictionary<StrategyType, StrategyType> mSupportedStrategyTypes = new Dictionary<StrategyType, StrategyType>();
        MarketList mContractMarkets = null;
        /// <summary>
        /// Markets grouped by strategy type, with None stored as Outright; only the completion
        /// handler fills it.
        /// </summary>
        Dictionary<StrategyType, List<Market>> mSpreadMarkets =
            new Dictionary<StrategyType, List<Market>>();

        Boolean mIsComplete = false;
        Object mSyncLock = new Object();

        /// <summary>
        /// Market manager object initializer.
        /// </summary>
        public MarketManager()
        {
        }
        /// <summary>
        /// Contract the manager is coordinating for.
        /// </summary>
        public Contract Contract
        {
            get { return mContract; }
        }
        /// <summary>
        /// Is markets load complete?.
        /// </summary>
        public Boolean IsComplete
        {
            // Also requires a contract, so right after Clear this reads false.
            get { return mContract != null && mIsComplete; }
        }
        /// <summary>
        /// Clear.
        /// </summary>
        public void Clear()
        {
            // Removes the subscription handler and unsubscribes before dropping the contract.
            // mContractMarkets and any completion handler on it are left in place, and that
            // handler returns early for a list whose contract no longer matches.
            lock (mSyncLock)
            {
                mIsComplete = false;
                mSpreadMarkets.Clear();
                mSupportedStrategyTypes.Clear();
                if (mContract != null)
                {
                    mContract.ContractSubscriptionNeeded -= new Contract.ContractSubscriptionNeededEventHandler(mContract_ContractSubscriptionNeeded);
                    mContract.Unsubscribe();
                }
                mContract = null;
            }
        }

        /// <summary>
        /// Load markets for the specified contract.
        /// </summary>
        /// <param name="contract"></param>
        /// <param name="supportedStrategies"></param>
        public void LoadMarkets(Contract contract, StrategyType[] supportedStrategies)
        {
            lock (mSyncLock)
            {
                // For the same contract, earlier strategies are kept and the new strategies are
                // added to them; the markets are grouped again when the list completes.
                if (contract != mContract)
                    Clear();

                // Duplicate entries in the array collapse, because the type is both key and value.
                foreach (var strat in supportedStrategies)
                    mSupportedStrategyTypes[strat] = strat;

                mContract = contract;
                mContractMarkets = mContract.Markets;
                // Attached on every call, including repeated calls for the same contract; each run
                // of the handler removes one attachment.
                mContractMarkets.MarketListComplete += new MarketList.MarketListCompleteEventHandler(mContractMarkets_MarketListComplete);

                // Load might already be complete by the time the
                // event gets registered. Manually invoke when this occurs.
                if (mContractMarkets.Complete)
                    mContractMarkets_MarketListComplete(mContractMarkets);
            }
        }

        /// <summary>
        /// Get collection of strategy types defined by the loaded markets.
        /// </summary>
        /// <returns></returns>
        public IDictionary<StrategyType, StrategyType> GetStrategyTypes()
        {
            // Builds a new dictionary on each call; it lists only types that have at least one
            // loaded market, which can be fewer than the types requested.
            Dictionary<StrategyType, StrategyType> retval = new Dictionary<StrategyType, StrategyType>();
            foreach (StrategyType typ in mSpreadMarkets.Keys)
            {
                retval[typ] = typ;
            }
            return retval;
        }

        /// <summary>
        /// Get the leg markets of the spreads of the specified strategy types.
        /// </summary>
        /// <param name="strategyTypes"></param>
        /// <returns></returns>
        public IList<Market> GetLegMarkets(params StrategyType[] strategyTypes)
        {
            // Before loading completes, an empty read-only list is returned instead of null.
            if (IsComplete == false)
            {
                Tracing.ErrorTrace("MarketManager.GetLegMarkets(), [{0}], Market load is not complete.", mContract != null ? mContract.ContractID : String.Empty);
                return new List<Market>().AsReadOnly();
            }
            // Keyed by MarketID, so a leg shared by several spreads appears once; e.g. spreads A-B
            // and B-C yield legs A, B and C.
            Dictionary<string, Market> markets = new Dictionary<string, Market>();
            foreach (var strat in strategyTypes)
            {
                List<Market> lstMarket = null;
                if (mSpreadMarkets.TryGetValue(strat, out lstMarket))
                {
                    foreach (Market mkt in lstMarket)
                    {
                        for (Int32 i = 0; i < mkt.Legs.Count; i++)
                        {
                            Market m = mkt.Legs[i].Market;
                            if (!markets.ContainsKey(m.MarketID)) markets[m.MarketID] = m;
                        }
                    }
                }
            }
            List<Market> retval = new List<Market>(markets.Values);
            // The result is a new list ordered by MarketComparer.
            retval.Sort(new MarketComparer());
            return retval;
        }
        /// <summary>
        /// Get all non-spread markets for the contract.
        /// </summary>
        /// <returns></returns>
        public IList<Market> GetLegMarkets()
        {
            // Same walk as the typed overload, but over every loaded group; a call before
            // completion is traced with Trace rather than ErrorTrace.
            if (IsComplete == false)
            {
                if (mContract != null)
                {
                    Tracing.Trace("MarketManager.GetLegMarkets(), [{0}], Market load is not complete.", mContract.ContractID);
                }
                else
                {
                    Tracing.Trace("MarketManager.GetLegMarkets(), Market load is not complete.");
                }

                return new List<Market>().AsReadOnly();
            }
            Dictionary<string, Market> markets = new Dictionary<string, Market>();
            foreach (var pair in mSpreadMarkets)
            {
                foreach (Market mkt in pair.Value)
                {
                    for (Int32 i = 0; i < mkt.Legs.Count; i++)
                    {
                        Market m = mkt.Legs[i].Market;
                        if (!markets.ContainsKey(m.MarketID)) markets[m.MarketID] = m;
                    }
                }
            }

            List<Market> retval = new List<Market>(markets.Values);
            retval.Sort(new MarketComparer());
            return retval;
        }
        /// <summary>
        /// Get market for the specified strategy type.
        /// </summary>
        /// <param name="typ"></param>
        /// <returns></returns>
        public List<Market> GetSpreadMarkets(StrategyType typ)
        {
            lock (mSyncLock)
            {
                List<Market> retval = new List<Market>();
                // On a hit, the stored group list itself is sorted in place and returned, so a
                // caller's changes reach the manager's grouping; on a miss, a new empty list is
                // returned.
                if (!mSpreadMarkets.TryGetValue(typ, out retval))
                    return new List<Market>();

                retval.Sort(new MarketComparer());
                return retval;
            }
        }
        /// <summary>
        /// Get markets for the specified strategy types.
        /// </summary>
        /// <param name="types"></param>
        /// <returns></returns>
        public List<Market> GetSpreadMarkets(params StrategyType[] types)
        {
            lock (mSyncLock)
            {
                List<Market> retval = new List<Market>();
                for (Int32 i = 0; i < types.Length; i++)
                {
                    List<Market> lstMarket = new List<Market>();
                    if (mSpreadMarkets.TryGetValue(types[i], out lstMarket))
                    {
                        // All groups are merged into one list and sorted as a whole; a type passed
                        // twice adds its markets twice.
                        retval.AddRange(lstMarket);
                    }
                }
                retval.Sort(new MarketComparer());
                return retval;
            }
        }
        /// <summary>
        /// Get all spread markets for the contract.
        /// </summary>
        /// <returns></returns>
        public List<Market> GetSpreadMarkets()
        {
            lock (mSyncLock)
            {
                List<Market> retval = new List<Market>();
                // Every group goes into a new list, so the stored lists keep their order.
                foreach (List<Market> lst in mSpreadMarkets.Values)
                {
                    foreach (Market mkt in lst)
                    {
                        retval.Add(mkt);
                    }
                }
                retval.Sort(new MarketComparer());
                return retval;
            }
        }
        /// <summary>
        /// Get outright markets.
        /// </summary>
        /// <returns></returns>
        public List<Market> GetoutrightMarkets()
        {
            lock (mSyncLock)
            {
                List<Market> lstMarket = new List<Market>();
                // Unlike the single-type GetSpreadMarkets, this copies the group before sorting
                // and leaves the stored list untouched.
                if (!mSpreadMarkets.TryGetValue(StrategyType.Outright, out lstMarket))
                    return new List<Market>();
                List<Market> retval = new List<Market>(lstMarket);
                retval.Sort(new MarketComparer());
                return retval;
            }
        }

        #region Internal event handlers.
        private void OnMarketLoadComplete()
        {
            // Subscriber exceptions are traced and swallowed, so the handler still goes on to
            // subscribe the contract; subscribers run while mSyncLock is held.
            if (MarketLoadComplete != null)
            {
                try { MarketLoadComplete(this, EventArgs.Empty); }
                catch (Exception ex) { Tracing.ErrorTrace("MarketManager.OnMarketLoadComplete(), Event handler raised an unhandled exception: {0}", ex); }
            }
        }
        private void mContractMarkets_MarketListComplete(MarketList poMarketList)
        {
            lock (mSyncLock)
            {
                // Detached first, so this attachment fires once; the check below then ignores a
                // list that belongs to a contract no longer managed.
                poMarketList.MarketListComplete -= new MarketList.MarketListCompleteEventHandler(mContractMarkets_MarketListComplete);
                if (mContract == null || mContract.ContractID != poMarketList.ContractID) return;
                try
                {
                    // Groups are rebuilt from scratch, so a later load of the same contract
                    // regroups under the combined strategy filter.
                    mSpreadMarkets.Clear();
                    foreach (Market mkt in poMarketList)
                    {
                        // Skips disabled markets and markets whose last trading date is before the
                        // current local time.
                        if ((!mkt.Enabled) || mkt.LastTradingDate < DateTime.Now)
                            continue;
                        // Outrights come with StrategyType None; they are kept as Outright.
                        StrategyType strat = mkt.StrategyType == StrategyType.None ? StrategyType.Outright : mkt.StrategyType;
                        // A market is kept when AllStrategy was requested or when its mapped type
                        // was requested.
                        if (!mSupportedStrategyTypes.ContainsKey(StrategyType.AllStrategy)
                            && !mSupportedStrategyTypes.ContainsKey(strat))
                            continue;
                        List<Market> lstMarket = null;
                        if (mSpreadMarkets.TryGetValue(strat, out lstMarket))
                        {
                            lstMarket.Add(mkt);
                        }
                        else
                        {
                            lstMarket = new List<Market>();
                            lstMarket.Add(mkt);
                            mSpreadMarkets[strat] = lstMarket;
                        }
                    }
                    Tracing.InfoTrace("MarketManager.mContractMarkets_MarketListComplete(), [{0}], Completed loading markets.", poMarketList.ContractID);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("MarketManager.mContractMarkets_MarketListComplete(), Error: {0}", ex);
                }

                // Set even if grouping threw, so queries then see whatever groups were built
                // before the error.
                mIsComplete = true;
                OnMarketLoadComplete();

                // The contract is subscribed only here, after completion; the handler below
                // answers each subscription request by asking for both quotes and trades.
                mContract.ContractSubscriptionNeeded += new Contract.ContractSubscriptionNeededEventHandler(mContract_ContractSubscriptionNeeded);
                mContract.Subscribe(true, true);
            }
        }
        /// <summary>
        /// Forces both flags on, whatever the contract passes in.
        /// </summary>
        private void mContract_ContractSubscriptionNeeded(Contract poContract, ref Boolean pbQuotes, ref Boolean pbTrades)
        {
            pbQuotes = true;
            pbTrades = true;
        }
        #endregion
    }
}
